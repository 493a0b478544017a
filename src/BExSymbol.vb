' Wraps one deserialised symbol record and exposes its fields read-only. The record holds a grid
' position, an axis code, a type code, texts, a level and a URL. It is loaded once, either taken
' whole by CreateFromDeSer or copied field by field from an ABAP table row by CreateFromDeSerAbap,
' and Serialize hands the stored record back. The axis and type codes are translated to enums on
' every read. SetTLevel is the only member that changes the record after loading.
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC

''' <summary>
''' businesss object for symbols
''' </summary>
Public Class BExSymbol

#Region "Types"
    Public Enum SymbolType
        ExpandedNode
        CollapsedNode
        UniversalHierarchyNode
        DocumentLink
        BorLink
        SortKey
        SortText
        SortAttributeKey
        SortAttributeText
        SortByValue
    End Enum
#End Region

    Private pSymbol As BExDeSer_Symbols

#Region "Properties"

    Public ReadOnly Property Axis() As BExDimension.BExAxis
        Get
            ' "X" maps to Columns and "Y" to Rows; any other code, including an empty one, falls
            ' through to Slicer.
            Select Case pSymbol.AXIS
                Case "X"
                    Return BExDimension.BExAxis.Columns
                Case "Y"
                    Return BExDimension.BExAxis.Rows
                Case Else
                    Return BExDimension.BExAxis.Slicer
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Converts the stored one-based cell position to zero-based. For example, X=3 and Y=1 give the
    ''' point (2, 0), while the X and Y properties below return the unconverted values.
    ''' </summary>
    Public ReadOnly Property Coordinate() As Drawing.Point
        Get
            Dim myRet As Drawing.Point
            myRet.X = pSymbol.X - 1
            myRet.Y = pSymbol.Y - 1

            Return myRet
        End Get
    End Property

    Public ReadOnly Property IconShift() As String
        Get
            Return pSymbol.ICON_SHIFT
        End Get
    End Property

    Public ReadOnly Property Position() As Integer
        Get
            Return pSymbol.POSITION
        End Get
    End Property

    Public ReadOnly Property SubText() As String
        Get
            Return pSymbol.TXTINDEX
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pSymbol.TXTID
        End Get
    End Property

    Public ReadOnly Property TLevel() As String
        Get
            Return pSymbol.TLEVEL
        End Get
    End Property

    Public ReadOnly Property Type() As SymbolType
        Get
            ' Codes are matched exactly and case-sensitively. The sort codes use two or three
            ' letters, for example "SAK" for SortAttributeKey.
            Select Case pSymbol.TYPE
                Case "E"
                    Return SymbolType.ExpandedNode
                Case "C"
                    Return SymbolType.CollapsedNode
                Case "U"
                    Return SymbolType.UniversalHierarchyNode
                Case "D"
                    Return SymbolType.DocumentLink
                Case "B"
                    Return SymbolType.BorLink
                Case "SK"
                    Return SymbolType.SortKey
                Case "ST"
                    Return SymbolType.SortText
                Case "SV"
                    Return SymbolType.SortByValue
                Case "SAK"
                    Return SymbolType.SortAttributeKey
                Case "SAT"
                    Return SymbolType.SortAttributeText
            End Select
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return pSymbol.URL
        End Get
    End Property

    Public ReadOnly Property X() As Integer
        Get
            Return pSymbol.X
        End Get
    End Property

    Public ReadOnly Property Y() As Integer
        Get
            Return pSymbol.Y
        End Get
    End Property

#End Region

#Region "Methods"

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' inits an Symbol from a BexDeserSymbols
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iSymbRow As BExDeSer_Symbols)
        pSymbol = iSymbRow
    End Sub

    ''' <summary>
    ''' Copies all eleven fields from the ABAP row. This includes NODE_POSIT, which no property
    ''' exposes but which Serialize returns with the rest of the record.
    ''' </summary>
    Friend Sub CreateFromDeSerAbap(ByVal iSymbolRow As RSR_XLS_SYMBOLS)
        pSymbol.AXIS = iSymbolRow.Axis
        pSymbol.ICON_SHIFT = iSymbolRow.Icon_Shift
        pSymbol.NODE_POSIT = iSymbolRow.Node_Posit
        pSymbol.POSITION = iSymbolRow.Position
        pSymbol.TLEVEL = iSymbolRow.Tlevel
        pSymbol.TXTID = iSymbolRow.Txtid
        pSymbol.TXTINDEX = iSymbolRow.Txtindex
        pSymbol.TYPE = iSymbolRow.Type
        pSymbol.URL = iSymbolRow.Url
        pSymbol.X = iSymbolRow.X
        pSymbol.Y = iSymbolRow.Y
    End Sub

    Friend Function Serialize() As BExDeSer_Symbols
        Return pSymbol
    End Function

    ''' <summary>
    ''' TLevel is stored as text, so the level is written with ToString; BExSymbols reads it back
    ''' with CInt to raise it by one.
    ''' </summary>
    Friend Sub SetTLevel(ByVal iLevel As Integer)
        pSymbol.TLEVEL = iLevel.ToString
    End Sub
#End Region

End Class
