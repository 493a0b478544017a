' Maps a CONTAINER reply holding variable definitions, value ranges, messages, runtime handle info
' and object texts. Each of these is a wrapped array whose items are the structures in this
' namespace.
Imports System.Xml.Serialization

Namespace variables
<XmlRoot("CONTAINER")> Public Structure BExDeSer_VariableContainer
    Public NECESSARY As String
    Public POSSIBLE As String

    <XmlArray("T_DEFINITION"), XmlArrayItem("RSR_S_VARIABLE_DEFINITION")> _
    Public Definitions() As BExDeSer_VariableDefinition
    <XmlArray("T_VALUE"), XmlArrayItem("RSR_S_VARIABLE_VALUES")> _
    Public Values() As BExDeSer_VariableValues
    <XmlArray("T_MESSAGE"), XmlArrayItem("RSR_XLS_SX_MESSAGE")> _
    Public Messages() As BExDeSer_Message
    <XmlElement(IsNullable:=False)> Public SUBMITTED As String
    <XmlArray("T_RUNTIME_INFO", IsNullable:=False), XmlArrayItem("RSR_XLS_S_RUNTIME_INFO")> _
    Public RUNTIME_INFO() As BExDeSer_VarRuntimeInfo
    ''' <summary>
    ''' On writing, a Nothing handle becomes a nil element, while a Nothing SUBMITTED is left out.
    ''' </summary>
    <XmlElement(IsNullable:=True)> Public CONTAINER_HANDLE As String
    <XmlArray("TX_OBJECT_VAR_VALUES", IsNullable:=True), XmlArrayItem("RSR_EXCEL_SX_VAR_OBJECT_VALUES")> _
    Public ObjectValues() As BExDeSer_VariableObjectValues
End Structure
End Namespace
