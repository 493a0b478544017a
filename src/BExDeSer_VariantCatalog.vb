' Maps a VARIANTS document that lists variants as T_CATALOG/RSR_S_PARA_CATALOG entries. On
' writing, a Nothing name is left out, while a Nothing text or personal value becomes a nil
' element.
Imports System.Xml.Serialization

<XmlRoot("VARIANTS")> Public Structure VariantCatalog
    <XmlArray("T_CATALOG"), XmlArrayItem("RSR_S_PARA_CATALOG")> _
    Public Variants() As [Variant]
End Structure

Public Structure [Variant]
    <XmlElement(ElementName:="PARAMNM", IsNullable:=False)> Public Paramnm As String
    <XmlElement(ElementName:="TXTLG", IsNullable:=True)> Public TxtLg As String
    <XmlElement(ElementName:="PERSONAL", IsNullable:=True)> Public Personal As String

End Structure
