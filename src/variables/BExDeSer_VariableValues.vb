' Pairs a variable identifier with its range rows, read from VALUES/RSRRANGEEXT elements.
Imports System.Xml.Serialization

Namespace variables
Public Structure BExDeSer_VariableValues
    <XmlElement("VAR_ID")> Public VAR_ID As BExDeSer_VarId
    <XmlArray("VALUES"), XmlArrayItem("RSRRANGEEXT")> _
    Public Values() As BExDeSer_Value
End Structure
End Namespace
