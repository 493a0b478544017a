Option Explicit On

Imports System.Globalization
Imports com.sap.bi.et.Communication.RSR_XLS_RFC

''' <summary>
''' The part of BExGrid that fills the grid from the server's result tables and grows it for new
''' planning lines.
''' </summary>
Partial Public Class BExGrid

    ''' <summary>
    ''' The SID and mass routes: the five tables are flattened into grid lines, with their ids
    ''' resolved through BExBuffer, and loaded as on the classic route.
    ''' </summary>
    Friend Sub CreateFromDeSerAbapS(ByVal iGridCha As RSR_NET_GRID_CHA_STable, ByVal iGridChaVL As RSR_NET_GRID_CHAVL_STable, ByVal iGridData As RSR_NET_GRID_DATA_STable, ByVal iGridError As RSR_NET_GRID_ERROR_STable, ByVal iGridFormat As RSR_NET_GRID_FORMAT_STable, ByVal iMaxX As Integer, ByVal iMaxY As Integer)

        CreateFromDeSerAbap(ConvertFromDeSerAbapS(iGridCha, iGridChaVL, iGridData, iGridError, iGridFormat), iMaxX, iMaxY)

    End Sub

    ''' <summary>
    ''' Stores each server line at its 1-based X and Y: the raw line in pGrid, the typed line in
    ''' pGrids and the cell value in pData. Members are registered and the sort icons added
    ''' before the line is converted, so the converted level includes the icon's indent.
    ''' </summary>
    Private Sub CreateFromDeSerAbapLoop(ByVal iGrid As RRX_XLS_GRIDTable, ByVal iSortSymbols As Boolean, ByVal iNumberFormatInfo As NumberFormatInfo)

        Dim cGridS As BExDeSer_GridS

        pGrid = CType(Array.CreateInstance(GetType(RRX_XLS_GRID), pRows, pColumns), RRX_XLS_GRID(,))

        For Each cGrid As RRX_XLS_GRID In iGrid

            ' Lines outside the announced size are dropped.
            If cGrid.X < 1 OrElse cGrid.Y < 1 OrElse cGrid.X > pColumns OrElse cGrid.Y > pRows Then
                Continue For
            End If

            CreateFromDeSerAbapLoopAddMember(cGrid)
            ModifyGridIcons(iSortSymbols, cGrid)

            cGridS = pGrids(cGrid.Y - 1, cGrid.X - 1)
            ConvertToDeSerGridLine(cGrid, cGridS)
            pGrids(cGrid.Y - 1, cGrid.X - 1) = cGridS

            ModifyGridDataCell(cGrid, iNumberFormatInfo)
            pGrid(cGrid.Y - 1, cGrid.X - 1) = cGrid

        Next

    End Sub

    ''' <summary>
    ''' Inserts iNumber rows before the 0-based row iPos. The new rows copy the grid line of the
    ''' reference row (counted from 1) and take input, as appended rows do; the rows below move
    ''' down, the reference row with them.
    ''' </summary>
    Friend Sub InsertRows(ByVal iPos As Integer, ByVal iNumber As Integer)

        Dim newData As Object(,) = CType(Array.CreateInstance(GetType(Object), pRows + iNumber, pColumns), Object(,))
        Dim newGridS As BExDeSer_GridS(,) = CType(Array.CreateInstance(GetType(BExDeSer_GridS), pRows + iNumber, pColumns), BExDeSer_GridS(,))
        Dim lSource As Integer

        For intRow As Integer = 0 To pRows + iNumber - 1
            For intColumn As Integer = 0 To pColumns - 1
                If intRow >= iPos AndAlso intRow < iPos + iNumber Then
                    newData(intRow, intColumn) = Nothing
                    newGridS(intRow, intColumn) = pGrids(pRefRow - 1, intColumn)
                    newGridS(intRow, intColumn).X = intColumn
                    newGridS(intRow, intColumn).Y = intRow
                    newGridS(intRow, intColumn).INPUT = True
                Else
                    lSource = If(intRow < iPos, intRow, intRow - iNumber)
                    newData(intRow, intColumn) = pData(lSource, intColumn)
                    newGridS(intRow, intColumn) = pGrids(lSource, intColumn)
                End If
            Next
        Next

        pData = newData
        pGrids = newGridS
        pRows = pRows + iNumber
        If iPos < pRefRow Then pRefRow = pRefRow + iNumber
        ShiftKeys(pSetXxRow, pXxSetRow, iPos, iNumber)

    End Sub

    ''' <summary>
    ''' Grows the grid by iNumber columns at the right. Each new column copies the grid line of
    ''' the reference column and takes input.
    ''' </summary>
    Friend Sub AppendColumns(ByVal iNumber As Integer)

        InsertColumns(pColumns, iNumber)

    End Sub

    ''' <summary>
    ''' Inserts iNumber columns before the 0-based column iPos, copied from the reference column
    ''' (counted from 1) like AppendRows copies the reference row; the columns to the right move
    ''' over, the reference column with them.
    ''' </summary>
    Friend Sub InsertColumns(ByVal iPos As Integer, ByVal iNumber As Integer)

        Dim newData As Object(,) = CType(Array.CreateInstance(GetType(Object), pRows, pColumns + iNumber), Object(,))
        Dim newGridS As BExDeSer_GridS(,) = CType(Array.CreateInstance(GetType(BExDeSer_GridS), pRows, pColumns + iNumber), BExDeSer_GridS(,))
        Dim lSource As Integer

        For intRow As Integer = 0 To pRows - 1
            For intColumn As Integer = 0 To pColumns + iNumber - 1
                If intColumn >= iPos AndAlso intColumn < iPos + iNumber Then
                    newData(intRow, intColumn) = Nothing
                    newGridS(intRow, intColumn) = pGrids(intRow, pRefColumn - 1)
                    newGridS(intRow, intColumn).X = intColumn
                    newGridS(intRow, intColumn).Y = intRow
                    newGridS(intRow, intColumn).INPUT = True
                Else
                    lSource = If(intColumn < iPos, intColumn, intColumn - iNumber)
                    newData(intRow, intColumn) = pData(intRow, lSource)
                    newGridS(intRow, intColumn) = pGrids(intRow, lSource)
                End If
            Next
        Next

        pData = newData
        pGrids = newGridS
        pColumns = pColumns + iNumber
        If iPos < pRefColumn Then pRefColumn = pRefColumn + iNumber
        ShiftKeys(pSetXxColumn, pXxSetColumn, iPos, iNumber)

    End Sub

    ''' <summary>
    ''' Moves the entries of a pair of member key tables (key to index, index to key) whose
    ''' index is at or after iPos by iNumber, as lines are inserted there. Tables not built yet
    ''' are left to BuildSetXx.
    ''' </summary>
    Private Shared Sub ShiftKeys(ByVal iSetXx As IDictionary, ByRef cXxSet As IDictionary, ByVal iPos As Integer, ByVal iNumber As Integer)

        If iSetXx Is Nothing Then Return
        For Each lKey As Object In New ArrayList(iSetXx.Keys)
            If CInt(iSetXx(lKey)) >= iPos Then iSetXx(lKey) = CInt(iSetXx(lKey)) + iNumber
        Next
        Dim lXxSet As New Hashtable(cXxSet.Count)
        For Each lIndex As Integer In cXxSet.Keys
            lXxSet.Add(If(lIndex >= iPos, lIndex + iNumber, lIndex), cXxSet(lIndex))
        Next
        cXxSet = lXxSet

    End Sub

End Class
