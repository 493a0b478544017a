' Pairs a variable name with a handle, and a handle with a log name.
Namespace variables
Public Structure BExDeSer_VarId
    Public VNAM As String
    Public HANDLE As String
End Structure

Public Structure BExDeSer_VarRuntimeInfo
    Public HANDLE As String
    Public LOG_NAME As String
End Structure
End Namespace
