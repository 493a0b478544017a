' Holds one range row of sign, option, low and high values with their texts, all kept as text. It
' also holds a name-text pair used for object values.
Namespace variables
Public Structure BExDeSer_Value
    Public SIGN As String
    Public OPT As String
    Public LOW As String
    Public LOW_EXT As String
    Public HIGH As String
    Public HIGH_EXT As String
    Public LOWTXT As String
    Public LOWTXT_LEN As String
    Public LOWTXT_TP As String
    Public HIGHTXT As String
    Public HIGHTXT_LEN As String
    Public HIGHTXT_TP As String
End Structure

Public Structure BExDeSer_ObjectValue
    Public NAME As String
    Public TEXT As String
End Structure
End Namespace
