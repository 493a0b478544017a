''' <summary>
''' Short string codes for grid cell types. BExDeSer_GridS.CellTypeString maps its enum values onto
''' these and falls back to Empty for unlisted types.
''' </summary>
Friend Class CellTypeServConstants
    Public Const Attr As String = "A"
	Public Const CaptAttrKey As String = "ACK"
	Public Const CaptAttrText As String = "ACT"
    Public Const CaptText As String = "HT"
    Public Const CaptKey As String = "HK"
    Public Const CharKey  As String = "CK"
	Public Const CharText As String = "CT"
    Public Const Data As String = "D"
    Public Const Erro As String = "E"
    Public Const Form As String = "F"
    Public Const Stru As String = "S"
	Public Const Empty As String = "EMT"
	Public Const time As String = "T"
End Class
