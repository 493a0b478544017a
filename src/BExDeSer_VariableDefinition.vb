' Maps one variable definition from XML, each field an element of the same name. The identifier
' comes from a nested VAR_ID element, and all other values stay text.
Imports System.Xml.Serialization

Public Structure BExDeSer_VariableDefinition
    <XmlElement("VAR_ID")> Public VAR_ID As variables.BExDeSer_VarId
    Public HANDLE As String
    Public VARTYP As String
    Public VPARSEL As String
    Public ENTRYTP As String
    Public VNAM As String
    Public VTXT As String
    Public HELP_AVAIL As String
    Public IOBJNM As String
    Public IOBJTXT As String
    Public QTITLE As String
    Public OUTPUTLEN As String
    Public DATATP As String
    Public PERSONALIZED As String
    Public DYNCHANGE As String
    Public PRSNT1 As String
End Structure
