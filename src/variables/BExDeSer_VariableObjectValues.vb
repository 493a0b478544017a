' Pairs a variable identifier with the name-text pairs listed under T_OBJECT_TEXT.
Imports System.Xml.Serialization

Namespace variables
Public Structure BExDeSer_VariableObjectValues
    <XmlElement("VAR_ID")> Public VAR_ID As BExDeSer_VarId
    <XmlArray("T_OBJECT_TEXT"), XmlArrayItem("RSR_EXCEL_S_OBJECT_TEXT")> _
    Public Values() As BExDeSer_ObjectValue
End Structure
End Namespace
