' Receives an OUTPUT reply giving edit authorisation and existence as text.
Imports System.Xml.Serialization

<XmlRoot("OUTPUT")> Public Structure BExDeSer_VariantCheckEditAuthReturnType
    Public EDIT_AUTHORISATION As String
    Public EXISTS As String
End Structure
