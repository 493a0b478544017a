''' <replaceable>
''' Represents the formatting informations for the Bex output cells.
''' </replaceable>
Public Class BExDataCell

#Region "Private members"
    Private pData As String
    Private pDataCellType As BExDataCellType
    Private pResultType As BExResultType

    Private pAlertLevel As BExAlertLevel

    Private pEmphasized As Boolean

    Private pTLevel As Integer

    Private pDrillState As BExDrillState
    Private pMwkz As String
    Private pNumPrec As String
    ''' <summary>
    ''' Precision and scale are stored as text. Their properties parse on read, so reading one
    ''' before it is set throws.
    ''' </summary>
    Private pNumScale As String

    ''' <summary>
    ''' Der Name für die KeyFigure-Einheit(Currency Characteristic) 
    ''' </summary>
    Private pCurrency As String

    ''' <summary>
    ''' Der Name für die KeyFigure-Einheit(Unit Characteristic) 
    ''' </summary>
    Private pUnit As String

    ''' <summary>
    ''' Offset used to realign cell content that has the one-character emphasis marker.
    ''' </summary>
    Private pIconShift As Integer

#End Region

#Region "Properties"


    ''' <summary>
    ''' Gets or sets data of the cell. 
    ''' <example>
    ''' [Visual Basic]:
    '''         Application.ActiveWorkbook.ActiveWorkSheet.GridRange("KYF").Cell(CInt(rowIndex * 4 + 3), CInt(rowIndex * 7 + columnIndex)).Data = iMemberList.Item(rowIndex)(columnIndex);
    ''' 
    ''' [C#]:
    '''         Application.ActiveWorkbook.ActiveWorkSheet.GridRange("KYF").Cell((int)(rowIndex * 4 + 3), (int)(rowIndex * 7 + columnIndex)).Data = iMemberList[rowIndex][columnIndex];
    ''' </example>
    ''' </summary>
    Property Data() As String
        Get
            Return pData
        End Get
        Set(ByVal Value As String)
            pData = Value
        End Set
    End Property

    ''' <replaceable>
    ''' Gets the cell type which is a value of the <see cref="BExDataCellType"/>. 
    ''' <example>
    ''' [Visual Basic]
    '''         rowDataCellType = rowGridRange.Cell(0, 0).DataCellType
    ''' 
    ''' [C#]
    '''         rowDataCellType = rowGridRange.Cell(0, 0).DataCellType;
    ''' </example>
    ''' </replaceable>
    Property DataCellType() As BExDataCellType
        Get
            Return pDataCellType
        End Get
        Set(ByVal Value As BExDataCellType)
            pDataCellType = Value
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents a factor, this values indicates its result type.
    ''' <example>
    ''' [Visual Basic]
    '''         rowResultType = rowGridRange.Cell(0, 2 + 2 * columnCount).ResultType
    '''         columnResultType = columnGridRange.Cell(columnGridRange.Rows - 1, 2 + 2 * rowCount).ResultType
    ''' 
    ''' [C#]
    '''         rowResultType = (BExResultType)rowGridRange.Cell(0, 2 + 2 * columnCount).ResultType;
    '''         columnResultType = (BExResultType)columnGridRange.Cell(columnGridRange.Rows - 1, 2 + 2 * rowCount).ResultType;
    ''' </example>
    ''' </replaceable>
    Property ResultType() As BExResultType
        Get
            Return pResultType
        End Get
        Set(ByVal Value As BExResultType)
            pResultType = Value
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents a result values, then it can set the cell to display in one of several 
    ''' traffic light colors (a value of the  <see cref="BExAlertLevel"/>) by
    ''' <example>
    ''' [Visual Basic]
    '''         Application.ActiveWorkbook.ActiveWorkSheet.GridRange("KYF") _
    '''             .Cell(CInt(rowIndex * 4 + 3), CInt(rowIndex * 7 + columnIndex).AlertLevel = BExAlertLevel.Bad_1
    ''' 
    ''' [C#]
    '''         Application.ActiveWorkbook.ActiveWorkSheet.GridRange("KYF") 
    '''             .Cell((int)(rowIndex * 4 + 3), (int)(rowIndex * 7 + columnIndex).AlertLevel = BExAlertLevel.Bad_1;
    ''' </example>
    ''' </replaceable>
    Property AlertLevel() As BExAlertLevel
        Get
            Return pAlertLevel
        End Get
        Set(ByVal Value As BExAlertLevel)
            pAlertLevel = Value
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents a result value, this value indicats whether 
    ''' it is emphasized by a condition.
    ''' </replaceable>
    Property Emphasized() As Boolean
        Get
            Return pEmphasized
        End Get
        Set(ByVal Value As Boolean)
            pEmphasized = Value
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents a tabstrip, this value indicats its level.
    ''' </replaceable>
    Property TLevel() As Integer

        Get
            Return pTLevel
        End Get
        Set(ByVal Value As Integer)
            pTLevel = Value
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents an header with hierarchy drilling, it indicates the drilling state.
    ''' For a value of the <see cref="BExDrillState"/>.
    ''' </replaceable>
    Property DrillState() As BExDrillState
        Get
            Return pDrillState
        End Get
        Set(ByVal Value As BExDrillState)
            pDrillState = Value
        End Set
    End Property


    Property MwKz() As String
        Get
            Return pMwkz
        End Get
        Set(ByVal Value As String)
            pMwkz = Value
        End Set
    End Property


    ''' <replaceable>
    ''' If the cell represents result values then indictaes the number of displayed used
    ''' decimal places.
    ''' </replaceable>
    Property Precision() As Integer
        Get
            ' Integer.Parse uses the current culture and throws on Nothing or non-numeric text.
            Return Integer.Parse(pNumPrec)
        End Get
        Set(ByVal Value As Integer)
            ' A value of 3 is stored as "3" and parsed back on read.
            pNumPrec = Value.ToString()
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents result values then indictaes the number of displayed used
    ''' factor.
    ''' </replaceable>
    Property ScalingFactor() As Integer
        Get
            Return Integer.Parse(pNumScale)
        End Get
        Set(ByVal Value As Integer)
            pNumScale = Value.ToString()
        End Set
    End Property

    ''' <replaceable>
    ''' If the cell represents result values then indictaes the currency name.
    ''' </replaceable>
    Property CurrencyName() As String
        Get
            Return pCurrency
        End Get
        Set(ByVal Value As String)
            pCurrency = Value
        End Set
    End Property

    ''' <summary>
    ''' Der Name der Measure-Einheit (Non-Currency) 
    ''' </summary>
    Property Unit() As String
        Get
            Return pUnit
        End Get
        Set(ByVal Value As String)
            pUnit = Value
        End Set
    End Property


    ''' <replaceable>
    ''' Cells that are emphesized by a condition (<see cref="BExDataCell.Emphasized"/>) have
    ''' additionaly a one-char description, which is displayed left to the cell content. 
    ''' Because the appearance of this one-char description skewed the alignment of the cell 
    ''' content of different cells, <c>iconShift</c> try to recalibrate the 
    ''' cell content depending on whether its data cells have emphasized one-char descriptions.
    ''' </replaceable>
    Property IconShift() As Integer
        Get
            Return pIconShift
        End Get
        Set(ByVal Value As Integer)
            pIconShift = Value
        End Set
    End Property


#End Region

#Region "Friend Methods"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only code inside BExDataCell can create instances.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region


#Region "Public Enum"

    ''' <replaceable>
    ''' Defines the type of the cell. Used for <see cref="BExDataCell.DataCellType"/>.
    ''' </replaceable>
    Public Enum BExDataCellType
        ''' <summary>
        ''' Numbering starts at 1, so a cell whose type was never set holds 0, which matches no
        ''' member.
        ''' </summary>
        AttributeCell = 1
        CaptionCell = 2
        CharacteristicCell = 3
        DataCell = 4
        ErrorCell = 5
        FormatCell = 6
        StrucutreCell = 7
    End Enum


    ''' <replaceable>
    ''' Result types of data cells. Result types are calculated locally and possess no documentation. This means, the totals, subtotals, hierarchy totals and rests first arise during ranking in the JavaScripts. For this reason no evaluation is possible.
    ''' </replaceable>
    Public Enum BExResultType
        ''' <summary>
        ''' Starts at 1, so an unset result type is 0 and matches no member.
        ''' </summary>
        Total = 1
        Subtotal = 2
        Rest = 3
        HierarchyRest = 4
        Normal = 5
    End Enum

    ''' <replaceable>
    ''' Status on the cells. The status exists when a condition is shown with a traffic light.
    ''' </replaceable>
    Public Enum BExAlertLevel

        ''' <summary>
        ''' 1 to 3 are good, 4 to 6 critical and 7 to 9 bad. An unset level is 0, which matches no
        ''' member.
        ''' </summary>
        Good_1 = 1
        Good_2 = 2
        Good_3 = 3
        Critical_1 = 4
        Critacal_2 = 5
        Critical_3 = 6
        Bad_1 = 7
        Bad_2 = 8
        Bad_3 = 9

    End Enum

    ''' <replaceable>
    ''' Represents the drill state the data cell has in the result area or in the header. 
    ''' In the result area the drill state is only for the formatting available at the end of the result. 
    ''' In the header the drill state displays the state of the heaarchy. The drill status is also only accessible for axis, containing characteristic.
    ''' </replaceable>
    Public Enum BExDrillState
        ''' <summary>
        ''' No explicit values, so an unset drill state reads as Expanded rather than Undefined.
        ''' </summary>
        Expanded
        Collapsed
        Leaf
        Undefined
    End Enum
#End Region
End Class
