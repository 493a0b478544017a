' Maps one variable definition, each field an XML element of the same name with VAR_ID nested.
' Inside this namespace the unqualified name resolves to this structure, not the root-level one.
Imports System.Xml.Serialization

Namespace variables
Public Structure BExDeSer_VariableDefinition
    <XmlElement("VAR_ID")> Public VAR_ID As BExDeSer_VarId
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
End Namespace
