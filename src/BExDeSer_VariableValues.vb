' Pairs a variable identifier with its value ranges, read from VALUES/RSRRANGEEXT elements.
Imports System.Xml.Serialization

Public Structure BExDeSer_VariableValues
    <XmlElement("VAR_ID")> Public VAR_ID As variables.BExDeSer_VarId
    <XmlArray("VALUES"), XmlArrayItem("RSRRANGEEXT")> _
    Public Values() As variables.BExDeSer_Value
End Structure
