''' <summary>
''' This class represents the result of the current dataprovider.
''' </summary>
''' <remarks></remarks>
Public Class BExResult

    Private pGrid As BExGrid
    Private pText As BExTexts
    Private pTextElement As BExTextElements
    Private pFormats As BExFormats
    Private pSymbols As BExSymbols
    Private pDataProvider As BExDataProvider

    ''' <summary>
    ''' Gets the provider this result belongs to.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property DataProvider() As BExDataProvider
        Get
            Return pDataProvider
        End Get
    End Property


    ''' <summary>
    ''' Gets the values and formats of the current data area.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Formats() As BExFormats
        Get
            Return pFormats
        End Get
    End Property

    ''' <summary>
    ''' Gets the grid of the current result.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Grid() As BExGrid
        Get
            Return pGrid
        End Get
    End Property

    ''' <summary>
    ''' Gets the list of symbols.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Symbols() As BExSymbols
        Get
            Return pSymbols
        End Get
    End Property
    ''' <summary>
    ''' Gets the list of textelements.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property TextElements() As BExTextElements
        Get
            Return pTextElement
        End Get
    End Property

    ''' <summary>
    ''' Creates a brand new result object.
    ''' </summary>
    ''' <param name="iDataProvider"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal iDataProvider As BExDataProvider)
        ' Every part is created here so that CreateFromDeSer, which fills the existing objects
        ' without replacing them, always has targets. Symbols receive this result, while the grid
        ' receives the provider.
        pDataProvider = iDataProvider
        pSymbols = New BExSymbols(Me)
        pGrid = New BExGrid(pDataProvider)
        pFormats = New BExFormats
        pText = New BExTexts
        pTextElement = New BExTextElements
    End Sub

    ''' <summary>
    ''' Fills the resultobject with data.
    ''' </summary>
    ''' <param name="iResult"></param>
    ''' <remarks></remarks>
    Friend Sub CreateFromDeSerAbap(ByRef iResult As BExDeSer_ResultABAP)
        ' Ticks are 100-nanosecond units, so the later division by 10,000,000 turns the difference
        ' into seconds.
        Dim lStart As Double = DateTime.Now.Ticks

        ' Grid, formats, texts and text elements are replaced by new empty objects, while the
        ' symbols object is kept and only cleared. Callers that hold an earlier Grid or Formats
        ' reference keep the old contents.
        pGrid = New BExGrid(pDataProvider)
        pSymbols.ClearSymbols()

        pFormats = New BExFormats
        pText = New BExTexts
        pTextElement = New BExTextElements

        ' Data is read in only after the variable container has been submitted. Otherwise every
        ' part stays empty, but the timing statistic below is still recorded.
        If DataProvider.Application.VariableContainer.Submitted = True Then

            ' Each part is filled only when its table is present and has entries. A Nothing or
            ' empty table leaves the fresh empty object in place.
            If Not iResult.Grid Is Nothing Then
                If iResult.Grid.Count > 0 Then
                    pGrid.CreateFromDeSerAbap(iResult.Grid, iResult.MaxX, iResult.MaxY)
                End If
            End If
            If Not iResult.Symbols Is Nothing Then
                If iResult.Symbols.Count > 0 Then
                    pSymbols.CreateFromDeSerAbap(iResult.Symbols, iResult.MaxX, iResult.MaxY)
                End If
            End If
            If Not iResult.Ranges Is Nothing Then
                If iResult.Ranges.Count > 0 Then
                    pFormats.CreateFromDeSerAbap(iResult.Ranges, iResult.MaxX, iResult.MaxY)
                End If
            End If
            If Not iResult.Text Is Nothing Then
                If iResult.Text.Count > 0 Then
                    pText.CreateFromDeSerAbap(iResult.Text)
                End If
            End If
            If Not iResult.TextElements Is Nothing Then
                If iResult.TextElements.Count > 0 Then
                    pTextElement.CreateFromDeSerAbap(iResult.TextElements)
                End If
            End If
        End If

        ' For example, a difference of 25,000,000 ticks becomes 2.5 seconds.
        Dim lDiff As Double = DateTime.Now.Ticks - lStart
        lDiff = lDiff / 10000000

        ' One statistic entry for result deserialization is recorded per call, tagged with the
        ' provider's name and handle.
        BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.DeserializingResult, BExApplication.BExStatisticHandleType.DataProvider, lDiff, DataProvider.Name, DataProvider.HandleId, 0)
    End Sub
    ''' <summary>
    ''' Fills the resultobject with data.
    ''' </summary>
    ''' <param name="iResult"></param>
    ''' <remarks></remarks>
    Friend Sub CreateFromDeSerAbapS(ByRef iResult As BExDeSer_ResultABAPS)
        Dim lStart As Double = DateTime.Now.Ticks

        ' When BExUtil.isActiveANA_USE_SIDGRIDDELTA is true, the existing grid object is reused
        ' and created only if it is Nothing. Otherwise a new grid is built, as in
        ' CreateFromDeSerAbap.
        If BExUtil.isActiveANA_USE_SIDGRIDDELTA Then
            If pGrid Is Nothing Then
                pGrid = New BExGrid(pDataProvider)
            End If
        Else
            pGrid = New BExGrid(pDataProvider)
        End If
        ' Formats, texts and text elements are always replaced, whatever the flag above is.
        pSymbols.ClearSymbols()

        pFormats = New BExFormats
        pText = New BExTexts
        pTextElement = New BExTextElements

        If DataProvider.Application.VariableContainer.Submitted = True Then
            ' A 1-by-1 result with no grid errors always gets a fresh grid, even when the flag
            ' kept the old one. For example, MaxX = 1, MaxY = 1 and an empty GridError table give
            ' a new empty grid.
            If (iResult.MaxX = 1 And iResult.MaxY = 1 And iResult.GridError.Count = 0) Then
                pGrid = New BExGrid(pDataProvider)
            End If
            ' The grid is filled when any of the five grid tables has entries. These tables are
            ' read without a Nothing check, so the caller has to supply all five.
            If iResult.Griddata.Count > 0 Or iResult.GridCHA.Count > 0 Or iResult.GridCHAVL.Count > 0 Or iResult.GridError.Count > 0 Or iResult.GridFormat.Count > 0 Then
                pGrid.CreateFromDeSerAbapS(iResult.GridCHA, iResult.GridCHAVL, iResult.Griddata, iResult.GridError, iResult.GridFormat, iResult.MaxX, iResult.MaxY)
            End If
        End If
        ' Unlike CreateFromDeSerAbap, symbols, ranges, texts and text elements here are filled
        ' whether or not the variable container was submitted.
        If Not iResult.Symbols Is Nothing Then
            If iResult.Symbols.Count > 0 Then
                pSymbols.CreateFromDeSerAbap(iResult.Symbols, iResult.MaxX, iResult.MaxY)
            End If
        End If
        If Not iResult.Ranges Is Nothing Then
            If iResult.Ranges.Count > 0 Then
                pFormats.CreateFromDeSerAbap(iResult.Ranges, iResult.MaxX, iResult.MaxY)
            End If
        End If
        If Not iResult.Text Is Nothing Then
            If iResult.Text.Count > 0 Then
                pText.CreateFromDeSerAbap(iResult.Text)
            End If
        End If
        If Not iResult.TextElements Is Nothing Then
            If iResult.TextElements.Count > 0 Then
                pTextElement.CreateFromDeSerAbap(iResult.TextElements)
            End If
        End If

        Dim lDiff As Double = DateTime.Now.Ticks - lStart
        lDiff = lDiff / 10000000

        BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.DeserializingResult, BExApplication.BExStatisticHandleType.DataProvider, lDiff, DataProvider.Name, DataProvider.HandleId, 0)
    End Sub

    ''' <summary>
    ''' Fills the resultobject with data.
    ''' </summary>
    ''' <param name="iDeSer"></param>
    ''' <remarks></remarks>
    Friend Sub CreateFromDeSer(ByVal iDeSer As BExDeSer_Result)
        ' This variant works on arrays, so it tests Length. It fills the objects that already
        ' exist rather than recreating them, and it does not check whether variables were
        ' submitted.
        If Not iDeSer.Symbols Is Nothing Then
            If iDeSer.Symbols.Length > 0 Then
                pSymbols.CreateFromDeSer(iDeSer.Symbols, iDeSer.MAX_X, iDeSer.MAX_Y)
            End If
        End If
        ' Both branches build the grid from GridOffline: once when Grid has entries, and once when
        ' Grid is Nothing but GridOffline exists. A present but empty Grid array leaves the grid
        ' untouched.
        If Not iDeSer.Grid Is Nothing Then
            If iDeSer.Grid.Length > 0 Then
                pGrid.CreateFromDeSer(iDeSer.MAX_X, iDeSer.MAX_Y, iDeSer.GridOffline)
            End If
        ElseIf Not iDeSer.GridOffline Is Nothing Then
            pGrid.CreateFromDeSer(iDeSer.MAX_X, iDeSer.MAX_Y, iDeSer.GridOffline)
        End If


        If Not iDeSer.Ranges Is Nothing Then
            If iDeSer.Ranges.Length > 0 Then
                pFormats.CreateFromDeSer(iDeSer.Ranges, iDeSer.MAX_X, iDeSer.MAX_Y)
            End If
        End If
        If Not iDeSer.Text Is Nothing Then
            If iDeSer.Text.Length > 0 Then
                pText.CreateFromDeSer(iDeSer.Text)
            End If
        End If
        If Not iDeSer.TextElements Is Nothing Then
            If iDeSer.TextElements.Length > 0 Then
                pTextElement.CreateFromDeSer(iDeSer.TextElements)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills result object with data.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Serialize() As BExDeSer_Result
        ' Only the dimensions and the offline grid cells are written. MAX_X comes from the grid's
        ' column count and MAX_Y from its row count.
        Dim lResult As New BExDeSer_Result

        lResult.MAX_X = Me.pGrid.Columns
        lResult.MAX_Y = Me.pGrid.Rows

        lResult.GridOffline = Me.SerializeGrid()
        Return lResult
    End Function


    Private Function SerializeGrid() As BExDeSer_GridOffline()
        ' The array gets one slot per grid cell. For example, 3 rows and 4 columns give 12 slots,
        ' filled in the order the grid enumerates its entries.
        Dim lGrid(0) As BExDeSer_GridOffline
        Dim lValue As BExDeSer_GridS
        Dim lCnt As Integer
        Dim lGridOffline As BExDeSer_GridOffline
        Dim lListGridOffline As ArrayList

        Try
            lGrid = Array.CreateInstance(GetType(BExDeSer_GridOffline), Me.Grid.Rows * Me.Grid.Columns)
            lListGridOffline = New ArrayList(lGrid.Length)
            If Me.Grid.Rows > 0 Then
                For Each lOject In Me.Grid

                    ' An entry that is Nothing is written as a default BExDeSer_GridS, so its slot
                    ' still receives a value.
                    lValue = If(lOject Is Nothing, New BExDeSer_GridS, CType(lOject, BExDeSer_GridS))

                    lGridOffline.X = lValue.X
                    lGridOffline.Y = lValue.Y
                    lGridOffline.D = lValue.DATA
                    ' The short fields carry the coordinates, the data, the InfoObject name, the
                    ' external characteristic value and the cell type. The name becomes "" when
                    ' IOBJNM is Nothing.
                    lGridOffline.I = If(lValue.IOBJNM Is Nothing, "", lValue.IOBJNM.InfoObject)
                    lGridOffline.C = lValue.CHAVL_EXT
                    lGridOffline.T = lValue.CellTypeString

                    lGrid(lCnt) = lGridOffline
                    lCnt += 1
                Next
            End If
        Catch ex As Exception
            ' Any failure is rethrown with a fixed message, and the original exception is kept as
            ' the inner exception.
            Throw New Exception("CriticlaProgramError", ex)
        End Try

        Return lGrid
    End Function

    Private Function SerializeRanges() As BExDeSer_Ranges()
        Dim lRanges(0) As BExDeSer_Ranges
        Dim lCnt As Integer
        Dim lRange As BExFormat

        Try
            ' The array is sized by the number of formats, and each entry is produced by that
            ' format's own Serialize.
            lRanges = Array.CreateInstance(GetType(BExDeSer_Ranges), Me.pFormats.Count)

            For Each lRange In Me.Formats
                lRanges(lCnt) = lRange.Serialize
                lCnt += 1
            Next
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try

        Return lRanges
    End Function
    Private Function SerializeSymbols() As BExDeSer_Symbols()
        Dim lSymbols(0) As BExDeSer_Symbols
        Dim lCnt As Integer
        Dim lSymbol As BExSymbol

        Try
            ' Same pattern as the ranges, with one slot per symbol, each filled by
            ' BExSymbol.Serialize.
            lSymbols = Array.CreateInstance(GetType(BExDeSer_Symbols), Me.pSymbols.Count)

            For Each lSymbol In Me.Symbols
                lSymbols(lCnt) = lSymbol.Serialize
                lCnt += 1
            Next
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try

        Return lSymbols
    End Function
    Private Function SerializeText() As BExDeSer_Text()
        Dim lTexts(0) As BExDeSer_Text
        Dim lCnt As Integer
        Dim lText As BExDeSer_Text
        Dim lValue As BExDeSer_Text

        Try
            ' The array is sized by the grid's cell count, Rows * Columns, and not by the number
            ' of text entries. An entry that is Nothing becomes a default BExDeSer_Text.
            lTexts = Array.CreateInstance(GetType(BExDeSer_Text), Me.Grid.Rows * Me.Grid.Columns)
            For Each lOject In Me.pText
                lValue = If(lOject Is Nothing, New BExDeSer_Text, CType(lOject, BExDeSer_Text))

                lText = lValue
                lTexts(lCnt) = lText
                lCnt += 1
            Next

        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try

        Return lTexts
    End Function
    Private Function SerializeTextElements() As BExDeSer_TextElements()
        Dim lTextElements(0) As BExDeSer_TextElements
        Dim lCnt As Integer
        Dim lTextElement As BExTextElement

        Try
            ' Same pattern as the ranges, with one slot per text element, each filled by its own
            ' Serialize.
            lTextElements = Array.CreateInstance(GetType(BExDeSer_TextElements), Me.pTextElement.Count)
            For Each lTextElement In Me.TextElements
                lTextElements(lCnt) = lTextElement.Serialize
                lCnt += 1
            Next
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try

        Return lTextElements
    End Function

    ''' <summary>
    ''' An Event Handler for Grid Events should call this function. But be sure you know why.
    ''' </summary>
    ''' <param name="iNumber"></param>
    ''' <remarks></remarks>
    Friend Sub AppendRows(ByVal iNumber As Integer)
        ' The formats are shifted before the grid grows, so pFormats receives the column count,
        ' row count and RefRow from before the change.
        pFormats.AppendRows(iNumber, pGrid.Columns, pGrid.Rows, Me.pGrid.RefRow)
        pGrid.AppendRows(iNumber)
    End Sub

    ''' <summary>
    ''' An Event Handler for Grid Events should call this function. But be sure you know why.
    ''' </summary>
    ''' <param name="iPos"></param>
    ''' <param name="iNumber"></param>
    ''' <remarks></remarks>
    Friend Sub InsertRows(ByVal iPos As Integer, ByVal iNumber As Integer)
        ' As in AppendRows, the formats are updated first with the pre-insert dimensions and
        ' RefRow, and then the grid inserts iNumber rows at iPos.
        pFormats.InsertRows(iPos, iNumber, pGrid.Columns, pGrid.Rows, Me.pGrid.RefRow)
        pGrid.InsertRows(iPos, iNumber)
    End Sub

    ''' <summary>
    ''' An Event Handler for Grid Events should call this function. But be sure you know why.
    ''' </summary>
    ''' <param name="iNumber"></param>
    ''' <remarks></remarks>
    Friend Sub AppendColumns(ByVal iNumber As Integer)
        ' The formats are updated first with the current dimensions and RefColumn, and then the
        ' grid appends the columns.
        pFormats.AppendColumns(iNumber, pGrid.Columns, pGrid.Rows, Me.pGrid.RefColumn)
        pGrid.AppendColumns(iNumber)
    End Sub

    ''' <summary>
    ''' An Event Handler for Grid Events should call this function. But be sure you know why.
    ''' </summary>
    ''' <param name="iPos"></param>
    ''' <param name="iNumber"></param>
    ''' <remarks></remarks>
    Friend Sub InsertColumns(ByVal iPos As Integer, ByVal iNumber As Integer)
        ' The formats are shifted first, using the pre-insert dimensions and RefColumn, and then
        ' the grid inserts iNumber columns at iPos.
        pFormats.InsertColumns(iPos, iNumber, pGrid.Columns, pGrid.Rows, Me.pGrid.RefColumn)
        pGrid.InsertColumns(iPos, iNumber)
    End Sub


End Class
