' Receives an OUTPUT reply carrying the name of a saved variant.
Imports System.Xml.Serialization

<XmlRoot("OUTPUT")> Public Structure BExDeSer_VariantSaveReturnType
    Public PARAMNM As String
End Structure
