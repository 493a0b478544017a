' Receives a PAGE reply carrying a workbook GUID as text.
Imports System.Xml.Serialization

<XmlRoot("PAGE")> Public Structure BExDeSer_Workbook
    Public WORKBOOK_GUID As String
End Structure
