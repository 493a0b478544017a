''' <summary>
''' Two value types describe one grid cell. BExDeSer_GridS holds typed fields: Short levels, a Char
''' drill state, an enum cell type, and dimension and cell objects. BExDeSer_Grid keeps most of the
''' same values as strings and adds currency, unit, precision, scale and element ids.
''' </summary>
Public Structure BExDeSer_GridS
	Public X, Y As Integer
	Public DATA As String
	Public TLEVEL As Short
	Public DRILLSTATE As Char
	Public ICON_SHIFT As Short
	Public DATACELLTYPE As BExGrid.BExCellType
	Public CHAVL_EXT As String
	''' <summary>
	''' Returns CHAVL_EXT unchanged, since no separate internal value is stored.
	''' </summary>
	Public ReadOnly Property ChavlInt() As String
		Get
			Return CHAVL_EXT
		End Get
	End Property
	''' <summary>
	''' Maps the cell-type enum to the short codes in CellTypeServConstants, e.g. CharacteristicKey
	''' gives "CK" and StructureMember gives "S".
	''' </summary>
	Public ReadOnly Property CellTypeString() As String
		Get
			Select Case DATACELLTYPE
                Case BExGrid.BExCellType.Attribute
                    Return CellTypeServConstants.Attr
				Case BExGrid.BExCellType.CaptionAttributeKey
					Return CellTypeServConstants.CaptAttrKey
				Case BExGrid.BExCellType.CaptionAttributeText
					Return CellTypeServConstants.CaptAttrText
                Case BExGrid.BExCellType.CaptionCaracteristicKey
                    Return CellTypeServConstants.CaptKey
                Case BExGrid.BExCellType.CaptionCaracteristicText
                    Return CellTypeServConstants.CaptText
                Case BExGrid.BExCellType.CharacteristicKey
                    Return CellTypeServConstants.CharKey
                Case BExGrid.BExCellType.CharacteristicText
                    Return CellTypeServConstants.CharText
                Case BExGrid.BExCellType.Data
                    Return CellTypeServConstants.Data
                Case BExGrid.BExCellType.Empty
                    Return CellTypeServConstants.Empty
                Case BExGrid.BExCellType.Error
                    Return CellTypeServConstants.Erro
                Case BExGrid.BExCellType.Format
                    Return CellTypeServConstants.Form
                Case BExGrid.BExCellType.StructureMember
                    Return CellTypeServConstants.Stru
				' Any enum value not listed above, including one outside the named members, yields
				' the Empty code "EMT", the same as Empty itself.
				Case Else
					Return CellTypeServConstants.Empty
			End Select
		End Get
	End Property
	Public IOBJNM As BExDimension
	Public IOBJNM_COLUMN As BExDimension
	Public IOBJNM_ROW As BExDimension
    Public CELL As BExCell
    Public ROW As Integer
    Public COLUMN As Integer
	Public NODE_IOBJNM As String
	Public INPUT As Boolean
	Public VALTYPE As Char
End Structure
''' <summary>
''' Same cell layout as BExDeSer_GridS, but values such as TLEVEL, DRILLSTATE, DATACELLTYPE and
''' INPUT stay as raw strings. No conversion between the two is defined here.
''' </summary>
Public Structure BExDeSer_Grid
	Public X, Y As Integer
	Public DATA As String
	Public CONTENT As String
	Public TLEVEL As String
	Public DRILLSTATE As String
	Public MWKZ As String
	Public NUM_PREC As String
	Public NUM_SCALE As String
	Public CURR As String
	Public UNIT As String
	Public ICON_SHIFT As String
	Public DATACELLTYPE As String
	Public CHAVL_EXT As String
	''' <summary>
	''' Returns CHAVL_EXT as is, like ChavlInt in the typed structure.
	''' </summary>
	Public ReadOnly Property ChavlInt() As String
		Get
			Return Me.CHAVL_EXT
		End Get
	End Property
	Public IOBJNM As String
	Public IOBJNM_COLUMN As String
	Public IOBJNM_ROW As String
	Public ELTUID1 As String
	Public ELTUID2 As String
    Public ROW As Integer
    Public COLUMN As Integer
	Public NODE_IOBJNM As String
	Public INPUT As String
	Public VALTYPE As String
End Structure
