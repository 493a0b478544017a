' Maps an F4_PARAMETERS document for one variable: its identifier and its object, type and mode
' texts. It also holds RRX_XLS_DIM and RSDD_SX_SELDR entries as wrapped arrays, which stay Nothing
' when absent.
Imports System.Xml.Serialization

Namespace variables
<XmlRoot("F4_PARAMETERS")> Public Structure BExDeSer_VariableF4Parameters
    <XmlElement("VAR_ID")> Public VAR_ID As BExDeSer_VarId
    Public IOBJNM As String
    Public F4_TYPE As String
    Public F4_MODE As String
    Public PRSNT1 As String
    Public INFOPROV As String
    Public KEY_DATE As String
    <XmlArray("VAR_TX_HIERARCHY"), XmlArrayItem("RRX_XLS_DIM")> _
    Public Hierarchies() As BExDeSer_Dim
    <XmlArray("VAR_TX_SELDR"), XmlArrayItem("RSDD_SX_SELDR")> _
    Public SelDr() As BExDeSer_SelDr
End Structure
End Namespace
