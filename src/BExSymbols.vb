' Holds the symbols of one result grid together with the grid's row and column counts. The list is
' filled from either a deserialised array or an ABAP table. The ABAP path asks the owning result's
' grid whether it has sort symbols, to decide whether to raise each symbol's level. Callers find a
' symbol by its stored X and Y or enumerate the list in insertion order.
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC


''' <summary>
''' represents the symbols of an BExResultgrid
''' </summary>
''' <remarks>
''' this class can not be created by the developer
''' Symbols will be created in the context of BExResult
''' 
''' </remarks>
Public Class BExSymbols
    Implements IEnumerable

#Region "Members"

    Private pList As IList
    Private pRows As Integer
    Private pColumns As Integer
    Private pResult As BExResult 'reference to Result - needed for creating

#End Region

#Region "Properties"

    Public ReadOnly Property Columns() As Integer
        Get
            Return pColumns
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return pList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iX As Integer, ByVal iY As Integer) As BExSymbol
        Get
            Dim mySymbol As BExSymbol

            ' Linear scan that returns the first symbol whose stored one-based X and Y both match,
            ' or Nothing when no symbol sits at that cell.
            For Each mySymbol In pList
                If (mySymbol.X = iX And mySymbol.Y = iY) Then
                    Return mySymbol
                End If
            Next


            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Rows() As Integer
        Get
            Return pRows
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' creates an BexDeserSymbol from the Object
    ''' </summary>
    Friend Sub AddSymbol(ByVal iSymbol As BExDeSer_Symbols)
        Dim mySymbol As New BExSymbol

        mySymbol.CreateFromDeSer(iSymbol)
        pList.Add(mySymbol)
    End Sub

    ''' <summary>
    ''' removes alle symbols from the Object
    ''' </summary>
    Friend Sub ClearSymbols()
        ' Empties the list but leaves Rows and Columns as they were.
        pList.Clear()
    End Sub

    Friend Sub New(ByVal iResult As BExResult)

        pList = New ArrayList
        pResult = iResult
    End Sub

    ''' <summary>
    ''' fill the symbol array from an array "BExDeserializedSymbols"
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iSymbols() As BExDeSer_Symbols, ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        Dim mySymbol As BExSymbol
        Dim mySymbolDeSer As BExDeSer_Symbols

        ' The list is replaced by a new one only when both maxima are positive. Otherwise Rows and
        ' Columns become 0 and the symbols already held stay in the list.
        If (iMaxY > 0 And iMaxX > 0) Then
            pColumns = iMaxX
            pRows = iMaxY
            pList = New ArrayList
            For Each mySymbolDeSer In iSymbols
                mySymbol = New BExSymbol
                mySymbol.CreateFromDeSer(mySymbolDeSer)
                pList.Add(mySymbol)
            Next
        Else
            pRows = 0
            pColumns = 0
        End If
    End Sub
    Friend Sub CreateFromDeSerAbap(ByRef iSymbols As RSR_XLS_SYMBOLSTable, ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        Dim mySymbol As BExSymbol
        Dim mySymbAbap As RSR_XLS_SYMBOLS

        Dim mySortSymbols As Boolean

        ' This is read before the size check, so pResult and its Grid must exist even for an empty
        ' grid.
        mySortSymbols = pResult.Grid.HasSortSymbols

        ' Unlike CreateFromDeSer, this path appends to the existing list instead of replacing it,
        ' so calling it twice doubles the symbols.
        If (iMaxY > 0 And iMaxX > 0) Then
            pColumns = iMaxX
            pRows = iMaxY

            For Each mySymbAbap In iSymbols
                mySymbol = New BExSymbol
                mySymbol.CreateFromDeSerAbap(mySymbAbap)
                If (mySortSymbols) Then
                    ' When the grid has sort symbols, each level is raised by one, so a TLevel of
                    ' "2" becomes "3". TLevel must hold integer text, or CInt throws.
                    mySymbol.SetTLevel(CInt(mySymbol.TLevel) + 1)
                End If
                pList.Add(mySymbol)
            Next
        Else
            pRows = 0
            pColumns = 0
        End If
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pList.GetEnumerator
    End Function
#End Region

End Class
