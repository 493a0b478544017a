' Holds a query result as a two-dimensional grid of cell descriptions (pGrids) and display values
' (pData), both indexed row first, and answers lookups of values, input flags, levels and header
' positions against it. CreateFromDeSerAbap is the entry point: it resets the state, allocates
' both arrays, fills them from server grid lines, then finds the first data cell and builds the
' member-key tables. CreateFromDeSer and ConvertFromDeSerAbapS only turn other record shapes into
' the same grid-line table. The key tables map a ';'-joined string of member keys read from the
' header rows to a data column, and one read from the header columns to a data row, with reverse
' tables from index to key. GetData and SetData resolve external member keys per dimension, join
' them the same way and pass them to GetCellData or SetCellData, which build the tables on demand
' when pSetXxRow is Nothing.
Option Explicit On


Imports System.Collections
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports com.sap.bi.et.Communication.RSR_XLS_RFC
Imports Microsoft.Win32


Partial Public Class BExGrid
    Implements IEnumerable

#Region "Structures"

    ''' <summary>
    ''' Describes one grid column for the Column property: either a characteristic, with Dimension
    ''' set, or a key figure, with Cell set.
    ''' </summary>
    Public Structure BExColumnContext

        Public Type As BExColumnType

        Public Dimension As BExDimension

        Public Cell As BExCell

    End Structure

    ''' <summary>
    ''' Kind of column reported in BExColumnContext; None covers every cell type the Column property
    ''' does not map.
    ''' </summary>
    Public Enum BExColumnType
        Chararcteristic
        KeyFigure
        None
    End Enum

    ''' <summary>
    ''' One header entry built by BuildSetXxColumn or BuildSetXxRow: the dimension found in a header
    ''' column or row, its position, the presentation used for matching, the member name when the
    ''' header cell is a structure member, and whether it repeats the dimension of the entry before
    ''' it.
    ''' </summary>
    Public Structure BExAxisIndexDimension
        Public Dimension As BExDimension
        Public Index As Integer
        Public Presentation As BExPresentation
        Public Member As String
        Public IsRepetition As Boolean
    End Structure

    ''' <summary>
    ''' Presentation chosen by the key-table builders: Key when the dimension is shown as any key
    ''' variant, otherwise Text.
    ''' </summary>
    Public Enum BExPresentation

        ''' <summary>
        ''' Item presentation is Key
        ''' </summary>
        Key

        ''' <summary>
        ''' Item presentation is Text
        ''' </summary>
        Text

    End Enum

    ''' <summary>
    ''' Extra indent recorded for a cell in pAdditionalIndents; ModifyGridIcons stores SortIcon with
    ''' an indent of 1.
    ''' </summary>
    Public Structure BExIndentDescription
        Public Reason As BExIndentReason
        Public Indent As Integer
    End Structure

    Public Enum BExIndentReason
        NoIndent = 0
        HiarcharyIcon = 1
        SortIcon = 2
    End Enum

    ''' <summary>
    ''' Dimension and member value read from one header cell while a lookup key is assembled; a
    ''' structure member is swapped for its member name before use.
    ''' </summary>
    Private Structure KeyTupel
        Public Iobjnm As BExDimension
        Public Chavl As String
    End Structure

#End Region

#Region "Enums"

    ''' <summary>
    ''' Cell kinds decoded from the server's data-cell-type codes in ConvertToDeSerGridLine.
    ''' Attribute has the value 0, so a grid line that was never filled also reads as Attribute,
    ''' which is why the key-table builders test CInt(CellType) &lt;&gt; 0.
    ''' </summary>
    Public Enum BExCellType
        Attribute
        CaptionAttributeKey
        CaptionAttributeText
        CaptionCaracteristicKey
        CaptionCaracteristicText
        CharacteristicKey
        CharacteristicText
        Data
        Empty
        [Error]
        Format
        StructureMember
    End Enum

#End Region

#Region "Private Mebers"

#Region "Members for Cell Access"

    ''' <summary>
    ''' Grid width in cells; set to 0 when CreateFromDeSerAbap does not fill the grid.
    ''' </summary>
    Private pColumns As Integer
    ''' <summary>
    ''' Decoded cell descriptions indexed (row, column) with zero-based positions, while the
    ''' server's X and Y on each line are one-based.
    ''' </summary>
    Private pGrids As BExDeSer_GridS(,)
    Private pGrid As RRX_XLS_GRID(,)
    ''' <summary>
    ''' Display values, same shape and indexing as pGrids, written by ModifyGridDataCell,
    ''' SetValueToGridList and AppendRows.
    ''' </summary>
    Private pData As Object(,)
    ''' <summary>
    ''' One-based row and column of the topmost and leftmost data cells whose Content is 'NNNN';
    ''' they start at the grid size and are only lowered while filling. AppendRows copies the grid
    ''' line of row pRefRow - 1.
    ''' </summary>
    Private pRefRow As Integer
    Private pRefColumn As Integer
    Private pRows As Integer
    Private pDataProvider As BExDataProvider
    ''' <summary>
    ''' Key string to zero-based data column; keys come from the header rows, and the first column
    ''' with a given key keeps it.
    ''' </summary>
    Private pSetXxColumn As IDictionary
    ''' <summary>
    ''' Key string to zero-based data row; keys come from the header columns, and the first row with
    ''' a given key keeps it.
    ''' </summary>
    Private pSetXxRow As IDictionary
    ''' <summary>
    ''' Reverse tables from zero-based data column or row to its key string, read by MemberX,
    ''' MemberY and the SetXx...Position properties.
    ''' </summary>
    Private pXxSetColumn As IDictionary
    Private pXxSetRow As IDictionary
    ''' <summary>
    ''' Zero-based position of the first data cell, which equals the number of header columns (X)
    ''' and header rows (Y); both are -1 when there is no data cell.
    ''' </summary>
    Private pFirstDataCell As Drawing.Point
    ''' <summary>
    ''' Header entries: BuildSetXxColumn adds one per header column, BuildSetXxRow one per newly
    ''' seen dimension in the header rows.
    ''' </summary>
    Private pColumnDimensionIndices As BExAxisIndexDimension()
    Private pRowDimensionIndices As BExAxisIndexDimension()
    ''' <summary>
    ''' One-based point to BExIndentDescription for cells that received a sort icon.
    ''' </summary>
    Private pAdditionalIndents As IDictionary

    ''' <summary>
    ''' Count of header entries not flagged as repetitions; their sum is the number of keys GetData
    ''' and SetData require.
    ''' </summary>
    Private pColumnDimensionIndicesLength As Integer
    Private pRowDimensionIndicesLength As Integer


#End Region

#End Region

    ''' <summary>
    ''' Symbol type codes written into BExDeSer_Symbols.TYPE by ModifyGridIcons, one per kind of
    ''' sortable header cell.
    ''' </summary>
    Private Class SymbolType


        Public Const SortKey As String = "SK"

        Public Const SortText As String = "ST"

        Public Const SortAttributeKey As String = "SAK"

        Public Const SortAttributeText As String = "SAT"

        Public Const SortValue As String = "SV"

    End Class

    ''' <summary>
    ''' Builds the column tables before the row tables, both anchored at the first data cell; the
    ''' lookup methods call it when pSetXxRow is Nothing.
    ''' </summary>
    Private Sub BuildSetXx()
        BuildSetXxColumn(pFirstDataCell)
        BuildSetXxRow(pFirstDataCell)
    End Sub

    ''' <summary>
    ''' Builds the header entries of the columns left of the data and the key tables for the data
    ''' columns. Part one walks header columns 0 to iPoint.X - 1 at the first data row (or at row 0
    ''' when there is no data cell); part two builds, for every data column, a key from header rows
    ''' 0 to iPoint.Y - 1. A NullReferenceException anywhere ends the build with whatever was filled
    ''' up to that point.
    ''' </summary>
    Private Sub BuildSetXxColumn(ByVal iPoint As Drawing.Point)
        Dim cKeyTupel As KeyTupel
        Dim intColumn As Integer
        Dim blnFoundInputReadyKey As Boolean
        Dim lastiobjnm As String
        Dim lookupDimensions As ArrayList

        Dim firstInputColumn As Boolean
        Dim cPoint As Drawing.Point


        Dim cBExAxisIndexDimension As BExAxisIndexDimension

        lookupDimensions = New ArrayList()

        Dim allDimensions As ArrayList

        allDimensions = New ArrayList()

        'JIRA 9989
        pSetXxColumn = New Hashtable(pColumns)
        ' Both tables are recreated on every build, so keys of an earlier grid never remain.
        pXxSetColumn = New Hashtable(pColumns)

        pColumnDimensionIndicesLength = 0

        Dim dimensionHash As Hashtable

        dimensionHash = New Hashtable


        cPoint.Y = iPoint.Y

        Dim cRowKey As New StringBuilder


        Dim previousDimension As BExDimension

        Try

            ' iPoint.Y is -1 only when CalculateFirstDataCell found no data cell.
            If iPoint.Y <> -1 Then

                previousDimension = Nothing

                ' cPoint.Y is not reset between columns, so once a 'SUMME' row has been skipped
                ' every later header column is read from that lower row.
                For intColumn = 0 To iPoint.X - 1

                    ' Moves down past rows whose characteristic value is 'SUMME' so the dimension
                    ' is read from a non-sum row; the walk stops at the last row.
                    While pGrids(cPoint.Y, intColumn).CHAVL_EXT IsNot Nothing AndAlso pGrids(cPoint.Y, intColumn).CHAVL_EXT = "SUMME"

                        System.Diagnostics.Trace.WriteLine("Skipping sum column") ' * Not a column dimension
                        If cPoint.Y + 1 < Rows Then
                            cPoint.Y += 1
                        Else
                            Exit While
                        End If

                    End While

                    cPoint.X = intColumn

                    cBExAxisIndexDimension = Nothing

                    cBExAxisIndexDimension.IsRepetition = False

                    cBExAxisIndexDimension.Dimension = pGrids(cPoint.Y, intColumn).IOBJNM
                    ' An empty dimension in the very first header column means there are no
                    ' dimensions on this side, and the walk ends.
                    If cPoint.X = 0 Then

                        If cBExAxisIndexDimension.Dimension Is Nothing Then
                            System.Diagnostics.Trace.WriteLine("column dimensions probable ends here (after invalid ia dimension)")
                            Exit For
                        End If

                    End If

                    ' A column whose dimension is the same object as the previous column's, such
                    ' as key and text columns of one characteristic, is a repetition: it still
                    ' gets an entry in allDimensions but is left out of lookupDimensions and of
                    ' the length count. A column without a dimension counts as new.
                    If pGrids(cPoint.Y, intColumn).IOBJNM IsNot Nothing AndAlso CType(pGrids(cPoint.Y, intColumn).IOBJNM, BExDimension) Is previousDimension Then

                        cBExAxisIndexDimension.IsRepetition = True

                    Else

                        pColumnDimensionIndicesLength += 1

                        cBExAxisIndexDimension.IsRepetition = False

                    End If

                    previousDimension = CType(pGrids(cPoint.Y, intColumn).IOBJNM, BExDimension)

                    cBExAxisIndexDimension.Index = intColumn

                    ' Skips Attribute (value 0, also an unfilled grid line) and Empty cells;
                    ' member and presentation are filled in only once per dimension, guarded by
                    ' dimensionHash.
                    If CInt(Me.CellType(cPoint)) <> 0 And Not Me.CellType(cPoint) = BExCellType.Empty Then

                        If pGrids(cPoint.Y, intColumn).IOBJNM IsNot Nothing AndAlso Not dimensionHash.Contains(pGrids(cPoint.Y, intColumn).IOBJNM) Then

                            cBExAxisIndexDimension.Dimension = pGrids(cPoint.Y, intColumn).IOBJNM

                            cBExAxisIndexDimension.Index = intColumn

                            Dim member As BExMember

                            ' For a structure member the cell value is replaced by the structure's
                            ' member name when the structure knows the value; otherwise the raw
                            ' value stays.
                            If Me.CellType(cPoint) = BExCellType.StructureMember Then
                                cBExAxisIndexDimension.Member = Me.CellValue(cPoint)

                                If cBExAxisIndexDimension.Dimension IsNot Nothing AndAlso cBExAxisIndexDimension.Dimension.IsStructure Then

                                    member = cBExAxisIndexDimension.Dimension.Members(cBExAxisIndexDimension.Member)
                                    If member IsNot Nothing Then
                                        cBExAxisIndexDimension.Member = member.Member
                                    Else
                                        cBExAxisIndexDimension.Member = cBExAxisIndexDimension.Member
                                    End If

                                End If
                            End If

                            ' Presentation is set only for text-like header cells; other cells
                            ' keep the default Key. A text cell still gets Key when the dimension
                            ' is shown as key or key-and-text, so lookups match on the key.
                            If Me.CellType(cPoint) = BExCellType.CaptionCaracteristicText Or _
                            Me.CellType(cPoint) = BExCellType.StructureMember Or _
                            Me.CellType(cPoint) = BExCellType.CharacteristicText Then
                                If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                                    If cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.Key Or cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyText Or _
                                        cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextLong Or cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextMiddle Or _
                                        cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextshort Then
                                        cBExAxisIndexDimension.Presentation = BExPresentation.Key
                                    Else
                                        cBExAxisIndexDimension.Presentation = BExPresentation.Text
                                    End If
                                Else
                                    cBExAxisIndexDimension.Presentation = BExPresentation.Key
                                End If
                            End If
                            If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                                dimensionHash.Add(pGrids(cPoint.Y, intColumn).IOBJNM, cBExAxisIndexDimension)
                            End If

                        End If

                    End If

                    ' Every header column adds an entry here, so pColumnDimensionIndices stays
                    ' aligned with the column positions.
                    allDimensions.Add(cBExAxisIndexDimension)

                    If Not cBExAxisIndexDimension.IsRepetition Then
                        lookupDimensions.Add(cBExAxisIndexDimension)
                    End If

                Next

            Else
                ' Without a data cell, header columns are only looked for when the request state
                ' supports new lines. The first column in row 0 that is not a characteristic
                ' caption (nor an attribute, when that flag is active) ends the header columns; if
                ' none is found cPoint.X stays 0 and no entries are made.
                If pDataProvider.Request.State.SupportsNewLines Then
                    Dim cPoint1 As Point
                    For i As Integer = 0 To Columns - 1
                        cPoint1.X = i
                        If BExUtil.isActiveANA_ATTR_NEW_LINES Then
                            If Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicKey And Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicText And Me.CellType(cPoint1) <> BExCellType.Attribute Then
                                cPoint.X = cPoint1.X

                                Exit For
                            End If
                        Else
                            If Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicKey And Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicText Then
                                cPoint.X = cPoint1.X

                                Exit For
                            End If
                        End If
                    Next


                    ' The For upper bound is evaluated once, so reassigning cPoint.X inside the
                    ' loop does not change the number of passes.
                    For intColumn = 0 To cPoint.X - 1

                        cBExAxisIndexDimension = Nothing

                        cPoint.Y = 0
                        cPoint.X = intColumn
                        'JIRA 9989
                        cBExAxisIndexDimension.Dimension = pGrids(0, cPoint.X).IOBJNM

                        If Me.CellType(cPoint) = BExCellType.StructureMember Then
                            cBExAxisIndexDimension.Member = Me.CellValue(cPoint)

                            If cBExAxisIndexDimension.Dimension IsNot Nothing AndAlso cBExAxisIndexDimension.Dimension.IsStructure Then
                                Dim member As BExMember
                                member = cBExAxisIndexDimension.Dimension.Members(cBExAxisIndexDimension.Member)
                                If member IsNot Nothing Then cBExAxisIndexDimension.Member = member.Member
                            End If

                        End If
                        ' In this branch presentation follows only the cell type: Text for text
                        ' and structure cells, Key otherwise.
                        If Me.CellType(cPoint) = BExCellType.CaptionCaracteristicText Or _
                        Me.CellType(cPoint) = BExCellType.StructureMember Or _
                        Me.CellType(cPoint) = BExCellType.CharacteristicText Then
                            cBExAxisIndexDimension.Presentation = BExPresentation.Text
                        Else
                            cBExAxisIndexDimension.Presentation = BExPresentation.Key
                        End If
                        cBExAxisIndexDimension.Index = intColumn

                        If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                            allDimensions.Add(cBExAxisIndexDimension)
                        End If

                    Next


                End If

            End If

            ' ArrayList.ToArray with the element type yields a typed array that can be cast to
            ' BExAxisIndexDimension().
            pColumnDimensionIndices = CType(allDimensions.ToArray(GetType(BExAxisIndexDimension)), BExAxisIndexDimension())
            pLookUpColumnDimensionIndices = CType(lookupDimensions.ToArray(GetType(BExAxisIndexDimension)), BExAxisIndexDimension())

            ' Part two: one key per data column. With iPoint.Y = -1 the inner loop runs no pass
            ' and no key is stored.
            For intColumn = iPoint.X To Me.Columns - 1

                firstInputColumn = False

                Dim intDimensionCount As Integer = 0


                ' lastiobjnm holds the InfoObject name last appended, so consecutive header rows
                ' of one characteristic, such as its key and text rows, add its value only once.
                lastiobjnm = ""

                cPoint.X = intColumn

                cRowKey = New StringBuilder

                blnFoundInputReadyKey = True

                For intRow As Integer = 0 To iPoint.Y - 1

                    cPoint.Y = intRow
                    ' CellValue reports an empty characteristic value as 'SUMME', so total columns
                    ' get a key part too.
                    cKeyTupel.Iobjnm = Me.CellDimension(cPoint)
                    cKeyTupel.Chavl = Me.CellValue(cPoint)

                    If cKeyTupel.Iobjnm IsNot Nothing AndAlso cKeyTupel.Iobjnm.IsStructure Then
                        If cKeyTupel.Iobjnm.Members(cKeyTupel.Chavl) IsNot Nothing Then
                            cKeyTupel.Chavl = cKeyTupel.Iobjnm.Members(cKeyTupel.Chavl).Member
                        End If
                    End If
                    ' Example: header rows with dimensions A, A, B and values '10', '10', 'X' give
                    ' the key '10;X'; firstInputColumn records that at least one part was found.
                    If Not cKeyTupel.Iobjnm Is Nothing AndAlso lastiobjnm <> cKeyTupel.Iobjnm.InfoObject Then

                        firstInputColumn = True
                        intDimensionCount += 1

                        lastiobjnm = cKeyTupel.Iobjnm.InfoObject
                        If blnFoundInputReadyKey = True Then
                            cRowKey.Append(cKeyTupel.Chavl)
                            blnFoundInputReadyKey = False
                        Else
                            cRowKey.Append(";" + cKeyTupel.Chavl)
                        End If

                    End If

                Next

                Try

                    ' A key already in pSetXxColumn makes Add throw; the handler traces it, so the
                    ' first column with a given key keeps it.
                    If firstInputColumn AndAlso Not pXxSetColumn.Contains(cRowKey.ToString()) Then

                        Try
                            pSetXxColumn.Add(cRowKey.ToString, intColumn)
                        Catch ex As Exception

                            Trace.WriteLine("BExGrid.BuildSetXxColumn: " & ex.Message)
                            Trace.Flush()

                        End Try

                    End If


                    If firstInputColumn Then

                        ' The reverse entry is stored for every data column that has a key,
                        ' duplicate keys included.
                        pXxSetColumn.Add(intColumn, cRowKey.ToString)

                    End If

                Catch argex As ArgumentException

                    Trace.WriteLine("ArgumentException in BExGrid -> BuildSetXxColumn -> " & argex.Message)

                End Try

            Next

        Catch nullEx As NullReferenceException

            Trace.WriteLine("NullRferenceException in BExGrid -> BuildSetXxColumn -> " & nullEx.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Counterpart of BuildSetXxColumn for the other axis. Part one reads the header rows at the
    ''' first data column and adds an entry only for each dimension not seen before; part two
    ''' builds, for every data row, a key from the values in header columns 0 to iPoint.X - 1.
    ''' </summary>
    Private Sub BuildSetXxRow(ByVal iPoint As Drawing.Point)

        Dim cKeyTupel As KeyTupel
        Dim intRow As Integer
        Dim firstInputaleRow As Boolean

        Dim rowDimensions As New ArrayList
        Dim lastiobjnm As String
        Dim cRowKey As New StringBuilder
        Dim blnFirstKey As Boolean = True

        Dim cPoint As Drawing.Point
        Dim currentDimension As BExDimension
        Dim lookupRowDimensions As ArrayList

        lookupRowDimensions = New ArrayList

        'JIRA 9989
        pSetXxRow = New Hashtable(pRows)
        ' Both tables are recreated on every build.
        pXxSetRow = New Hashtable(pRows)

        pRowDimensionIndicesLength = 0

        Dim dimensionHash As Hashtable
        dimensionHash = New Hashtable

        ' Header rows are read at the first data column; the loop below may move it right past sum
        ' columns.
        cPoint.X = pFirstDataCell.X

        Try

            If iPoint.Y <> -1 Then


                currentDimension = Nothing

                Dim lines As Integer

                ' With the scaling factor displayed the last header row is left out of the walk,
                ' because lines = 2 stops the loop at iPoint.Y - 2.
                If Me.DataProvider.Request.Properties.DisplayScalingFactor Then
                    lines = 2
                Else
                    lines = 1
                End If


                For intRow = 0 To iPoint.Y - lines

                    ' Moves right past columns whose value in this row is 'SUMME'; cPoint.X keeps
                    ' its new position for the following rows.
                    While pGrids(intRow, cPoint.X).CHAVL_EXT IsNot Nothing AndAlso pGrids(intRow, cPoint.X).CHAVL_EXT = "SUMME"

                        System.Diagnostics.Trace.WriteLine("Skipping sum row") ' * Not a column dimension
                        If cPoint.X + 1 < Columns Then
                            cPoint.X = cPoint.X + 1
                        Else
                            Exit While
                        End If

                    End While

                    Dim cBExAxisIndexDimension As New BExAxisIndexDimension

                    cBExAxisIndexDimension.IsRepetition = False

                    cPoint.Y = intRow
                    If CInt(Me.CellType(cPoint)) <> 0 And Not Me.CellType(cPoint) = BExCellType.Empty Then

                        ' Only the first occurrence of a dimension creates an entry, so a
                        ' dimension spanning several header rows appears once in rowDimensions.
                        If pGrids(intRow, cPoint.X).IOBJNM IsNot Nothing AndAlso Not dimensionHash.Contains(pGrids(intRow, cPoint.X).IOBJNM) Then

                            cBExAxisIndexDimension.Dimension = pGrids(intRow, cPoint.X).IOBJNM

                            If pGrids(intRow, cPoint.X).IOBJNM IsNot Nothing AndAlso CType(pGrids(intRow, cPoint.X).IOBJNM, BExDimension).InfoObject Is currentDimension Then

                                cBExAxisIndexDimension.IsRepetition = True

                            Else

                                pRowDimensionIndicesLength += 1

                                cBExAxisIndexDimension.IsRepetition = False

                            End If

                            currentDimension = CType(pGrids(intRow, cPoint.X).IOBJNM, BExDimension)

                            cBExAxisIndexDimension.Index = intRow

                            If Me.CellType(cPoint) = BExCellType.StructureMember Then
                                cBExAxisIndexDimension.Member = Me.CellValue(cPoint)
                                Dim member As BExMember

                                If cBExAxisIndexDimension.Dimension IsNot Nothing AndAlso cBExAxisIndexDimension.Dimension.IsStructure Then

                                    member = cBExAxisIndexDimension.Dimension.Members(cBExAxisIndexDimension.Member)
                                    If member IsNot Nothing Then
                                        cBExAxisIndexDimension.Member = member.Member
                                    End If

                                End If

                            End If

                            ' Same presentation rule as for columns, except that non-text cells
                            ' are set to Key explicitly.
                            If Me.CellType(cPoint) = BExCellType.CaptionCaracteristicText Or _
                            Me.CellType(cPoint) = BExCellType.StructureMember Or _
                            Me.CellType(cPoint) = BExCellType.CharacteristicText Then

                                If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                                    If cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.Key Or cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyText Or _
                                        cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextLong Or cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextMiddle Or _
                                        cBExAxisIndexDimension.Dimension.Presentation = BExDimension.BExDimensionPresentation.KeyAndTextshort Then
                                        cBExAxisIndexDimension.Presentation = BExPresentation.Key
                                    Else
                                        cBExAxisIndexDimension.Presentation = BExPresentation.Text
                                    End If
                                End If
                            Else
                                cBExAxisIndexDimension.Presentation = BExPresentation.Key
                            End If

                            ' rowDimensions and lookupRowDimensions receive the same entries
                            ' unless an entry is flagged as repetition.
                            If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                                dimensionHash.Add(pGrids(intRow, cPoint.X).IOBJNM, cBExAxisIndexDimension)
                                rowDimensions.Add(cBExAxisIndexDimension)

                                If Not cBExAxisIndexDimension.IsRepetition Then
                                    lookupRowDimensions.Add(cBExAxisIndexDimension)
                                End If

                            End If

                        End If

                    End If

                Next

            Else

                ' Without a data cell, one entry is taken from row 0 at the first column that is
                ' not a characteristic caption (nor an attribute, with the flag active).
                If pDataProvider.Request.State.SupportsNewLines Then

                    Dim cPoint1 As Point

                    For i As Integer = 0 To Columns - 1
                        cPoint1.X = i
                        If BExUtil.isActiveANA_ATTR_NEW_LINES Then
                            If Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicKey And Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicText And Me.CellType(cPoint1) <> BExCellType.Attribute Then
                                cPoint.X = cPoint1.X

                                Exit For
                            End If
                        Else
                            If Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicKey And Me.CellType(cPoint1) <> BExCellType.CaptionCaracteristicText Then
                                cPoint.X = cPoint1.X

                                Exit For
                            End If
                        End If
                    Next

                    Dim cBExAxisIndexDimension As BExAxisIndexDimension = Nothing

                    cPoint.Y = 0

                    ' An IndexOutOfRangeException here is traced and leaves rowDimensions empty.
                    Try

                        'JIRA 9989
                        cBExAxisIndexDimension.Dimension = pGrids(0, cPoint.X).IOBJNM

                        If Me.CellType(cPoint) = BExCellType.StructureMember Then
                            cBExAxisIndexDimension.Member = Me.CellValue(cPoint)

                            If cBExAxisIndexDimension.Dimension IsNot Nothing AndAlso cBExAxisIndexDimension.Dimension.IsStructure Then
                                cBExAxisIndexDimension.Member = cBExAxisIndexDimension.Dimension.Members(cBExAxisIndexDimension.Member).Member
                            End If

                        End If

                        If Me.CellType(cPoint) = BExCellType.CaptionCaracteristicText Or _
                        Me.CellType(cPoint) = BExCellType.StructureMember Or _
                        Me.CellType(cPoint) = BExCellType.CharacteristicText Then
                            cBExAxisIndexDimension.Presentation = BExPresentation.Text
                        Else
                            cBExAxisIndexDimension.Presentation = BExPresentation.Key
                        End If

                        If cBExAxisIndexDimension.Dimension IsNot Nothing Then
                            rowDimensions.Add(cBExAxisIndexDimension)
                        End If

                    Catch e As IndexOutOfRangeException
                        Trace.WriteLine("BExGrid.BuildSetXxRow-01: " & e.Message)
                    End Try

                End If

            End If

            pRowDimensionIndices = CType(rowDimensions.ToArray(GetType(BExAxisIndexDimension)), BExAxisIndexDimension())
            pLookUpRowDimensionIndices = CType(lookupRowDimensions.ToArray(GetType(BExAxisIndexDimension)), BExAxisIndexDimension())


            ' Part two: one key per row from the header columns. With iPoint.Y = -1 the loop
            ' starts at -1, but iPoint.X is then -1 as well, so the inner loop runs no pass and
            ' nothing is stored.
            For intRow = iPoint.Y To Rows - 1
                Dim dimensionCount As Integer = 0
                firstInputaleRow = False
                lastiobjnm = ""
                cPoint.Y = intRow
                cRowKey = New StringBuilder
                blnFirstKey = True

                For intColumn As Integer = 0 To iPoint.X - 1
                    cPoint.X = intColumn
                    cKeyTupel.Iobjnm = Me.CellDimension(cPoint)
                    cKeyTupel.Chavl = Me.CellValue(cPoint)

                    If Not cKeyTupel.Iobjnm Is Nothing Then
                        If cKeyTupel.Iobjnm.IsStructure Then
                            If cKeyTupel.Iobjnm.Members(cKeyTupel.Chavl) IsNot Nothing Then
                                cKeyTupel.Chavl = cKeyTupel.Iobjnm.Members(cKeyTupel.Chavl).Member
                            End If
                        End If
                    End If


                    ' Same key rule as for columns: a part is appended only when the InfoObject
                    ' name changes, parts joined by ';'.
                    If Not cKeyTupel.Iobjnm Is Nothing AndAlso lastiobjnm <> cKeyTupel.Iobjnm.InfoObject Then
                        firstInputaleRow = True 'first dimension for input line
                        dimensionCount += 1
                        lastiobjnm = cKeyTupel.Iobjnm.InfoObject
                        If blnFirstKey = True Then
                            cRowKey.Append(cKeyTupel.Chavl)
                            blnFirstKey = False
                        Else
                            cRowKey.Append(";" + cKeyTupel.Chavl)
                        End If
                    End If
                Next

                Dim rKey As String = cRowKey.ToString
                ' The Contains guard keeps the first row for a given key, so Add does not meet a
                ' duplicate here.
                If firstInputaleRow Then
                    'JIRA 9989
                    If Not pXxSetRow.Contains(rKey) Then

                        Try

                            If Not pSetXxRow.Contains(rKey) Then
                                pSetXxRow.Add(rKey, intRow)
                            End If

                        Catch ex As Exception

                            Trace.WriteLine("BExGrid.BuildSetXxrow: " & ex.Message)
                            Trace.Flush()

                        End Try

                    End If

                End If

                ' The reverse entry from row to key is stored for each row that produced a key.
                If firstInputaleRow Then
                    'JIRA 9989
                    If Not pXxSetRow.Contains(rKey) Then
                        pXxSetRow.Add(intRow, rKey)
                    End If
                End If
            Next

        Catch nullEx As NullReferenceException
            Trace.WriteLine("NullRferenceException in BExGrid -> BuildSetXxRow -> " & nullEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Derives the first data cell from the one-based X and Y of data grid lines: each coordinate
    ''' is set to one less than the line's value when it is still -1 or larger than that value.
    ''' Example: data lines at X = 4 and then X = 2 give 3, then 1. Both stay -1 when pGrids is
    ''' Nothing or holds no data line, which the builders and CellColumn/CellRow treat as having no
    ''' data cell.
    ''' </summary>
    Private Sub CalculateFirstDataCell()

        pFirstDataCell.X = -1
        pFirstDataCell.Y = -1

        If pGrids Is Nothing Then
            Exit Sub
        End If

        Dim cGrid As BExDeSer_GridS

        ' For Each over a two-dimensional array visits every element, row by row.
        For Each cGrid In pGrids

            If cGrid.DATACELLTYPE = BExCellType.Data Then

                If pFirstDataCell.X > cGrid.X Or pFirstDataCell.X = -1 Then
                    pFirstDataCell.X = cGrid.X - 1
                End If

                If pFirstDataCell.Y > cGrid.Y Or pFirstDataCell.Y = -1 Then
                    pFirstDataCell.Y = cGrid.Y - 1
                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Copies one server grid line into a BExDeSer_GridS, decoding the text codes into BExCellType,
    ''' parsing numeric fields and resolving dimension names through the request. Data lines get
    ''' their BExCell instead of dimension information.
    ''' </summary>
    Private Overloads Sub ConvertToDeSerGridLine(ByVal iGrid As RRX_XLS_GRID, ByRef cGrid As BExDeSer_GridS)

        cGrid.COLUMN = iGrid.Column
        cGrid.TLEVEL = CShort(iGrid.Tlevel)
        ' 'D' and 'T' both become Data; an unknown code leaves DATACELLTYPE as it was.
        Select Case iGrid.Datacelltype
            Case "A"
                cGrid.DATACELLTYPE = BExCellType.Attribute
            Case "ACK"
                cGrid.DATACELLTYPE = BExCellType.CaptionAttributeKey
            Case "ACT"
                cGrid.DATACELLTYPE = BExCellType.CaptionAttributeText
            Case "HK"
                cGrid.DATACELLTYPE = BExCellType.CaptionCaracteristicKey
            Case "HT"
                cGrid.DATACELLTYPE = BExCellType.CaptionCaracteristicText
            Case "CK"
                cGrid.DATACELLTYPE = BExCellType.CharacteristicKey
            Case "CT"
                cGrid.DATACELLTYPE = BExCellType.CharacteristicText
            Case "D"
                cGrid.DATACELLTYPE = BExCellType.Data
            Case "EMT"
                cGrid.DATACELLTYPE = BExCellType.Empty
            Case "E"
                cGrid.DATACELLTYPE = BExCellType.Error
            Case "F"
                cGrid.DATACELLTYPE = BExCellType.Format
            Case "S"
                cGrid.DATACELLTYPE = BExCellType.StructureMember
            Case "T"
                cGrid.DATACELLTYPE = BExCellType.Data
        End Select

        ' Only the first character of the drill state is kept.
        If iGrid.Drillstate IsNot Nothing AndAlso iGrid.Drillstate.Length > 0 Then
            cGrid.DRILLSTATE = iGrid.Drillstate(0)
        End If

        ' Short.Parse throws FormatException for a non-numeric shift value.
        If iGrid.Icon_Shift IsNot Nothing AndAlso iGrid.Icon_Shift.Length > 0 Then
            cGrid.ICON_SHIFT = Short.Parse(iGrid.Icon_Shift)
        End If

        ' Non-data lines carry characteristic information: dimension names are resolved through
        ' the request's dimensions, and INPUT is True only for 'X'.
        If Not cGrid.DATACELLTYPE = BExCellType.Data Then

            cGrid.CHAVL_EXT = iGrid.Chavl_Ext
            cGrid.IOBJNM = DataProvider.Request.Dimensions.Item(iGrid.Iobjnm)
            cGrid.IOBJNM_COLUMN = DataProvider.Request.Dimensions.Item(iGrid.Iobjnm_Column)
            cGrid.IOBJNM_ROW = DataProvider.Request.Dimensions.Item(iGrid.Iobjnm_Row)
            cGrid.NODE_IOBJNM = iGrid.Node_Iobjnm
            cGrid.INPUT = IIf(iGrid.Input = "X", True, False)

            If Not iGrid.Tlevel Is Nothing AndAlso iGrid.Tlevel.Length > 0 Then
                cGrid.TLEVEL = Short.Parse(iGrid.Tlevel)
            End If

        Else

            ' Data lines are linked to their request cell through the two element ids.
            cGrid.CELL = DataProvider.Request.Cells(iGrid.Eltuid1, iGrid.Eltuid2)
            cGrid.INPUT = IIf(iGrid.Input = "X", True, False)

        End If

        cGrid.ROW = iGrid.Row
        If Not iGrid.Valtype Is Nothing AndAlso iGrid.Valtype.Length > 0 Then

            cGrid.VALTYPE = iGrid.Valtype(0)

        End If

        ' Date-typed values get a leading apostrophe in DATA, which Value returns unchanged.
        If cGrid.VALTYPE = "D"c Then

            cGrid.DATA = "'" + iGrid.Data

        Else

            cGrid.DATA = iGrid.Data

        End If

        cGrid.X = iGrid.X
        cGrid.Y = iGrid.Y

    End Sub


    ''' <summary>
    ''' pAdditionalIndents has to exist before CreateFromAbapClear clears it, so it is created here.
    ''' </summary>
    Friend Sub New(ByVal iDataProvider As BExDataProvider)

        pDataProvider = iDataProvider
        pAdditionalIndents = New Hashtable

    End Sub

    Friend Sub CreateFromDeSer(ByVal iMaxX As Integer, ByVal iMaxY As Integer, ByVal iGridOffline() As BExDeSer_GridOffline)

        Dim cRRX_XLS_GRID As RRX_XLS_GRID
        Dim cKeyTextTuple As New BExCharacteristicMembers.KeyTextTuple
        Dim cGrid As New RRX_XLS_GRIDTable

        For Each cDeSerGrid As BExDeSer_GridOffline In iGridOffline

            cRRX_XLS_GRID = New RRX_XLS_GRID
            cRRX_XLS_GRID.X = cDeSerGrid.X
            cRRX_XLS_GRID.Y = cDeSerGrid.Y
            cRRX_XLS_GRID.Data = cDeSerGrid.D
            cRRX_XLS_GRID.Iobjnm = cDeSerGrid.I
            cRRX_XLS_GRID.Chavl_Ext = cDeSerGrid.C
            cRRX_XLS_GRID.Datacelltype = cDeSerGrid.T

            If cRRX_XLS_GRID.Datacelltype = "D" AndAlso cRRX_XLS_GRID.Data = "" Then
                cRRX_XLS_GRID.Data = "0"
            End If

            cGrid.Add(cRRX_XLS_GRID)

        Next

        CreateFromDeSerAbap(cGrid, iMaxX, iMaxY)

    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid. The arrays are filled only when both sizes are positive, a table is
    ''' given, and the variables were submitted or no server state exists; otherwise the size is set
    ''' to 0 x 0. The first data cell and the key tables are recalculated in either case, so lookups
    ''' never see tables of an earlier grid.
    ''' </summary>
    Friend Sub CreateFromDeSerAbap(ByVal iGrid As RRX_XLS_GRIDTable, ByVal iMaxX As Integer, ByVal iMaxY As Integer)


        CreateFromAbapClear(iMaxX, iMaxY)

        If iMaxY > 0 And iMaxX > 0 AndAlso Not iGrid Is Nothing AndAlso (DataProvider.Application.VariableContainer.Submitted OrElse Not DataProvider.Application.ServerStateExists) Then

            ' Array.CreateInstance with (iMaxY, iMaxX) gives a row-first array matching the
            ' indexing of pGrids.
            pData = CType(Array.CreateInstance(GetType(Object), iMaxY, iMaxX), Object(,))

            pGrids = CType(Array.CreateInstance(GetType(BExDeSer_GridS), iMaxY, iMaxX), BExDeSer_GridS(,))

            Dim sortSymbols As Boolean
            Dim cNumberFormatInfo As NumberFormatInfo


            ' Both are computed once here and handed to the fill loop instead of being read per
            ' cell.
            sortSymbols = HasSortSymbols()
            cNumberFormatInfo = GetNumberFormatInfo()

            CreateFromDeSerAbapLoop(iGrid, sortSymbols, cNumberFormatInfo)

        Else

            pRows = 0
            pColumns = 0


        End If

        CalculateFirstDataCell()

        BuildSetXx()


    End Sub

    ''' <summary>
    ''' Resets everything that belongs to the previous grid. pRefRow and pRefColumn start at the
    ''' grid size so that CreateFromDeSerAbapLoopAddMember can only lower them.
    ''' </summary>
    Private Sub CreateFromAbapClear(ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        pRefRow = iMaxY
        pRefColumn = iMaxX
        pColumns = iMaxX
        pRows = iMaxY
        pSetXxRow = Nothing
        pSetXxColumn = Nothing
        pData = Nothing
        pGrids = Nothing
        pGrid = Nothing
        pAdditionalIndents.Clear()
    End Sub

    ''' <summary>
    ''' Merges the five typed result tables into one list of grid lines: characteristic captions,
    ''' characteristic values, data, errors and formats, in that order. Fields ending in _S hold
    ''' buffer indexes resolved with BExBuffer.GetValue. Each input table is cleared once it has
    ''' been read, so the same tables cannot be converted twice.
    ''' </summary>
    Private Function ConvertFromDeSerAbapS(ByVal iGridCha As RSR_NET_GRID_CHA_STable, ByVal iGridChaVL As RSR_NET_GRID_CHAVL_STable, ByVal iGridData As RSR_NET_GRID_DATA_STable, ByVal iGridError As RSR_NET_GRID_ERROR_STable, ByVal iGridFormat As RSR_NET_GRID_FORMAT_STable) As RRX_XLS_GRIDTable

        Dim cRRX_XLS_GRIDTable As New RRX_XLS_GRIDTable
        Dim cRRX_XLS_GRID As RRX_XLS_GRID

        For Each cRSR_NET_GRID_CHA_S As RSR_NET_GRID_CHA_S In iGridCha

            cRRX_XLS_GRID = New RRX_XLS_GRID
            cRRX_XLS_GRID.Chavl_Ext = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Attrinm_S)
            ' Captions carry no result column or row, so both are 0 and CellColumn/CellRow derive
            ' them from the first data cell.
            cRRX_XLS_GRID.Column = 0
            cRRX_XLS_GRID.Row = 0
            cRRX_XLS_GRID.X = cRSR_NET_GRID_CHA_S.X
            cRRX_XLS_GRID.Y = cRSR_NET_GRID_CHA_S.Y
            cRRX_XLS_GRID.Iobjnm = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Iobjnm_S)
            cRRX_XLS_GRID.Iobjnm_Column = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Iobjnm_Column_S)
            cRRX_XLS_GRID.Iobjnm_Row = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Iobjnm_Row_S)
            cRRX_XLS_GRID.Iobjnm_Column = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Iobjnm_Column_S)
            cRRX_XLS_GRID.Tlevel = cRSR_NET_GRID_CHA_S.Tlevel
            cRRX_XLS_GRID.Content = cRSR_NET_GRID_CHA_S.Content

            cRRX_XLS_GRID.Datacelltype = cRSR_NET_GRID_CHA_S.Datacelltype
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_CHA_S.Valtype
            cRRX_XLS_GRID.Data = BExBuffer.GetValue(cRSR_NET_GRID_CHA_S.Data_S)

            cRRX_XLS_GRIDTable.Add(cRRX_XLS_GRID)

        Next

        iGridCha.Clear()

        For Each cRSR_NET_GRID_CHAVL_S As RSR_NET_GRID_CHAVL_S In iGridChaVL


            cRRX_XLS_GRID = New RRX_XLS_GRID
            cRRX_XLS_GRID.Datacelltype = cRSR_NET_GRID_CHAVL_S.Datacelltype
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_CHAVL_S.Valtype
            cRRX_XLS_GRID.Chavl_Ext = BExBuffer.GetValue(cRSR_NET_GRID_CHAVL_S.Chavl_Ext_S)
            ' Column and Row are taken crosswise from the record's Row and Column;
            ' CellColumnStruct and CellRowStruct read them back crosswise as well.
            cRRX_XLS_GRID.Column = cRSR_NET_GRID_CHAVL_S.Row
            cRRX_XLS_GRID.Row = cRSR_NET_GRID_CHAVL_S.Column
            cRRX_XLS_GRID.X = cRSR_NET_GRID_CHAVL_S.X
            cRRX_XLS_GRID.Y = cRSR_NET_GRID_CHAVL_S.Y
            cRRX_XLS_GRID.Iobjnm = BExBuffer.GetValue(cRSR_NET_GRID_CHAVL_S.Iobjnm_S)
            cRRX_XLS_GRID.Data = BExBuffer.GetValue(cRSR_NET_GRID_CHAVL_S.Data_S)
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_CHAVL_S.Valtype
            cRRX_XLS_GRID.Node_Iobjnm = BExBuffer.GetValue(cRSR_NET_GRID_CHAVL_S.Node_Iobjnm_S)
            cRRX_XLS_GRID.Datacelltype = cRSR_NET_GRID_CHAVL_S.Datacelltype
            cRRX_XLS_GRID.Drillstate = cRSR_NET_GRID_CHAVL_S.Drillstate
            cRRX_XLS_GRID.Content = cRSR_NET_GRID_CHAVL_S.Content
            cRRX_XLS_GRID.Tlevel = cRSR_NET_GRID_CHAVL_S.Tlevel
            cRRX_XLS_GRIDTable.Add(cRRX_XLS_GRID)

        Next

        iGridChaVL.Clear()

        Dim cCell As BExCell

        For Each cRSR_NET_GRID_DATA_S As RSR_NET_GRID_DATA_S In iGridData


            cRRX_XLS_GRID = New RRX_XLS_GRID

            cRRX_XLS_GRID.Column = cRSR_NET_GRID_DATA_S.Column
            cRRX_XLS_GRID.Row = cRSR_NET_GRID_DATA_S.Row
            cRRX_XLS_GRID.X = cRSR_NET_GRID_DATA_S.X
            cRRX_XLS_GRID.Y = cRSR_NET_GRID_DATA_S.Y
            ' The data record is matched to a request cell by Kid; when nothing matches, the
            ' element ids stay unset and ConvertToDeSerGridLine looks up the cell with them
            ' anyway.
            cCell = DataProvider.Request.Cells.CellByKid(cRSR_NET_GRID_DATA_S.Kid)

            If cCell IsNot Nothing Then
                cRRX_XLS_GRID.Eltuid1 = cCell.Eltuid1
                cRRX_XLS_GRID.Eltuid2 = cCell.Eltuid2
            End If

            ' For string values the Data field holds a buffer index instead of a number.
            If cRSR_NET_GRID_DATA_S.Isstring <> "" Then
                'JIRA 8604
                cRRX_XLS_GRID.Data = BExBuffer.GetValue(CInt(cRSR_NET_GRID_DATA_S.Data))

            Else
                cRRX_XLS_GRID.Data = cRSR_NET_GRID_DATA_S.Data.ToString()
            End If

            cRRX_XLS_GRID.Input = cRSR_NET_GRID_DATA_S.Input
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_DATA_S.Valtype
            cRRX_XLS_GRID.Datacelltype = "D"
            cRRX_XLS_GRID.Content = cRSR_NET_GRID_DATA_S.Content
            cRRX_XLS_GRIDTable.Add(cRRX_XLS_GRID)


        Next

        iGridData.Clear()

        Dim cRSR_NET_GRID_ERROR_S As RSR_NET_GRID_ERROR_S
        For Each cRSR_NET_GRID_ERROR_S In iGridError

            cRRX_XLS_GRID = New RRX_XLS_GRID
            cRRX_XLS_GRID.Column = 0
            cRRX_XLS_GRID.Row = 0
            cRRX_XLS_GRID.X = cRSR_NET_GRID_ERROR_S.X
            cRRX_XLS_GRID.Y = cRSR_NET_GRID_ERROR_S.Y
            ' Errors and formats copy Content into Valtype as well as into Content.
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_ERROR_S.Content
            cRRX_XLS_GRID.Datacelltype = cRSR_NET_GRID_ERROR_S.Datacelltype
            cRRX_XLS_GRID.Data = BExBuffer.GetValue(cRSR_NET_GRID_ERROR_S.Data_S)
            cRRX_XLS_GRID.Content = cRSR_NET_GRID_ERROR_S.Content
            cRRX_XLS_GRIDTable.Add(cRRX_XLS_GRID)


        Next

        iGridError.Clear()


        For Each cRSR_NET_GRID_FORMAT_S As RSR_NET_GRID_FORMAT_S In iGridFormat

            cRRX_XLS_GRID = New RRX_XLS_GRID
            cRRX_XLS_GRID.Column = 0
            cRRX_XLS_GRID.Row = 0
            cRRX_XLS_GRID.X = cRSR_NET_GRID_FORMAT_S.X
            cRRX_XLS_GRID.Y = cRSR_NET_GRID_FORMAT_S.Y
            cRRX_XLS_GRID.Valtype = cRSR_NET_GRID_FORMAT_S.Content
            cRRX_XLS_GRID.Datacelltype = cRSR_NET_GRID_FORMAT_S.Datacelltype
            cRRX_XLS_GRID.Data = BExBuffer.GetValue(cRSR_NET_GRID_FORMAT_S.Data_S)
            cRRX_XLS_GRID.Content = cRSR_NET_GRID_FORMAT_S.Content

            cRRX_XLS_GRIDTable.Add(cRRX_XLS_GRID)


        Next

        iGridFormat.Clear()

        Return cRRX_XLS_GRIDTable

    End Function

    ''' <summary>
    ''' Applied per grid line while the grid is filled. Characteristic key, text and structure cells
    ''' register their value and text with the dimension's members, an empty value being registered
    ''' as 'SUMME' just as CellValue reports it; a missing dimension is ignored. Data cells with
    ''' Content 'NNNN' lower pRefRow and pRefColumn: with 10 rows and such cells at Y = 4 and Y = 6,
    ''' pRefRow ends at 4.
    ''' </summary>
    Private Sub CreateFromDeSerAbapLoopAddMember(ByRef iGrid As RRX_XLS_GRID)
        'Add Member
        If iGrid.Datacelltype = "CT" Or iGrid.Datacelltype = "CK" Or iGrid.Datacelltype = "S" Then

            Dim cKeyTextTuple As New BExCharacteristicMembers.KeyTextTuple


            cKeyTextTuple.ChavlInt = CStr(IIf(iGrid.Chavl_Ext = "", "SUMME", iGrid.Chavl_Ext))


            cKeyTextTuple.Text = iGrid.Data

            Try
                DataProvider.Request.Dimensions.Item(iGrid.Iobjnm).CharacteristicMembers.AddCharacteristicMember(cKeyTextTuple)

            Catch ex As NullReferenceException
            End Try

        ElseIf (iGrid.Datacelltype = "D" AndAlso iGrid.Content = "NNNN") Then

            If iGrid.Y < pRefRow Then pRefRow = iGrid.Y
            If iGrid.X < pRefColumn Then pRefColumn = iGrid.X

        End If
    End Sub

    ''' <summary>
    ''' Adds iNumber input rows at the bottom. Array.Copy treats rectangular arrays as flat
    ''' row-major sequences, so copying pRows * pColumns elements into an array with the same column
    ''' count keeps every cell at its position.
    ''' </summary>
    Friend Sub AppendRows(ByVal iNumber As Integer)
        Dim intRow As Integer
        Dim intColumn As Integer
        Dim newGridsTable As Object(,) = Nothing
        newGridsTable = CType(Array.CreateInstance(GetType(Object), pRows + iNumber, pColumns), Object(,))

        Dim newGridS As BExDeSer_GridS(,) = Nothing
        newGridS = CType(Array.CreateInstance(GetType(BExDeSer_GridS), pRows + iNumber, pColumns), BExDeSer_GridS(,))

        Array.Copy(pData, newGridsTable, pRows * pColumns)
        Array.Copy(pGrids, newGridS, pRows * pColumns)

        For intRow = 0 To iNumber - 1

            For intColumn = 0 To pColumns - 1

                newGridsTable(pRows + intRow, intColumn) = Nothing
                ' Each appended row copies the grid line of the reference row (pRefRow counts
                ' from 1). X and Y are then set to the new position, and INPUT is forced to
                ' True, so every appended cell takes input.
                newGridS(pRows + intRow, intColumn) = Me.pGrids(pRefRow - 1, intColumn)
                newGridS(pRows + intRow, intColumn).X = intColumn
                newGridS(pRows + intRow, intColumn).Y = pRows + intRow
                newGridS(pRows + intRow, intColumn).INPUT = True

            Next

        Next

        pData = newGridsTable
        pGrids = newGridS
        ' The key tables are left as they are, so the appended rows have no entries in pSetXxRow.
        pRows = pRows + iNumber
    End Sub

    ''' <summary>
    ''' Returns the display value of the cell addressed by two key strings: iMemberX is matched
    ''' against the data-column keys and iMemberY against the data-row keys. On an axis without
    ''' header lines only the empty string is accepted, standing for the first data column or row;
    ''' any other unknown key gives NotExistsValue.
    ''' </summary>
    Friend Function GetCellData(ByVal iMemberX As String, ByVal iMemberY As String) As Object

        Dim intColumn As Integer
        Dim intRow As Integer
        Dim strSplits() As String

        If pSetXxRow Is Nothing Then
            BuildSetXx()
        End If

        strSplits = iMemberX.Split(";"c)

        ' Keys are only used when header rows exist and header entries were found in them.
        If pFirstDataCell.Y > 0 And pRowDimensionIndices.Length > 0 Then

            If pSetXxColumn.Contains(iMemberX) Then
                intColumn = CInt(pSetXxColumn(iMemberX))
            Else
                Return DataProvider.Application.Properties.NotExistsValue
            End If

        ElseIf (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
            intColumn = pFirstDataCell.X
        Else
            Return DataProvider.Application.Properties.NotExistsValue
        End If


        intRow = 0

        strSplits = iMemberY.Split(";"c)

        If pFirstDataCell.X > 0 And pColumnDimensionIndices.Length > 0 Then

            If pSetXxRow.Contains(iMemberY) Then
                intRow = CInt(pSetXxRow(iMemberY))
            Else
                Return DataProvider.Application.Properties.NotExistsValue
            End If

        ElseIf (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
            intRow = pFirstDataCell.Y
        Else
            Return DataProvider.Application.Properties.NotExistsValue
        End If

        Try

            ' Data(x, y) reads pData(y, x). Example: iMemberX '10;X' mapped to column 5 and
            ' iMemberY 'R1' mapped to row 7 returns pData(7, 5).
            Return Data(intColumn, intRow)

        Catch ex As IndexOutOfRangeException

            Return DataProvider.Application.Properties.NotExistsValue

        End Try

    End Function

    ''' <summary>
    ''' Same addressing as GetCellData, but returns the cell's input flag; any key that cannot be
    ''' placed gives False.
    ''' </summary>
    Friend Function GetCellDataPlanning(ByVal iMemberX As String, ByVal iMemberY As String) As Boolean

        Dim intColumn As Integer
        Dim intRow As Integer
        Dim strSplits() As String

        ' The key tables are built on first use, when pSetXxRow is still Nothing.
        If pSetXxRow Is Nothing Then
            BuildSetXx()
        End If

        'SetColumn
        strSplits = iMemberX.Split(";"c)

        If pFirstDataCell.Y > 0 And pRowDimensionIndices.Length > 0 Then

            If pSetXxColumn.Contains(iMemberX) Then
                intColumn = CInt(pSetXxColumn(iMemberX))
            Else
                Return False
            End If

        ElseIf (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
            intColumn = pFirstDataCell.X
        Else
            Return False
        End If

        'SetRow
        intRow = 0

        strSplits = iMemberY.Split(";"c)

        If pFirstDataCell.X > 0 And pColumnDimensionIndices.Length > 0 Then

            If pSetXxRow.Contains(iMemberY) Then
                intRow = CInt(pSetXxRow(iMemberY))
            Else
                Return False
            End If

        ElseIf (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
            intRow = pFirstDataCell.Y
        Else
            Return False
        End If

        Try
            Return Inputable(intColumn, intRow)
        Catch ex As IndexOutOfRangeException
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up a value by external member keys, one per header entry: first the header-row
    ''' dimensions, which identify the column, then the header-column dimensions, which identify the
    ''' row. Each key is resolved to the internal member through the dimension's characteristic
    ''' members; a missing or ambiguous member returns NotExistsValue or NotUniqueValue at once.
    ''' </summary>
    Public Function GetData(ByVal iArray As String()) As Object

        Dim rowMemberX As String = ""
        Dim columnMemberX As String = ""
        Dim strResultMember As String = ""


        If pSetXxRow Is Nothing Then
            BuildSetXx()
        End If
        'check length

        If iArray.Length <> pColumnDimensionIndicesLength + pRowDimensionIndicesLength Then
            Return DataProvider.Application.Properties.NotExistsValue
        End If


        ' Example: two header-row dimensions and one header-column dimension need three keys; keys
        ' 0 and 1 resolving to 'a' and 'b' form 'a;b', key 2 resolving to 'r' forms 'r'.
        For index As Integer = 0 To pLookUpRowDimensionIndices.Length - 1
            If Not pLookUpRowDimensionIndices(index).IsRepetition Then


                Select Case pLookUpRowDimensionIndices(index).Dimension.CharacteristicMembers.ResolveKey(iArray(index), strResultMember)
                    Case BExCharacteristicMembers.BExLookUp.NotExists
                        Return DataProvider.Application.Properties.NotExistsValue
                    Case BExCharacteristicMembers.BExLookUp.NotUnique
                        Return DataProvider.Application.Properties.NotUniqueValue
                End Select
                If rowMemberX.Length > 0 Then
                    rowMemberX += ";"
                End If
                rowMemberX += strResultMember
            End If
        Next

        For index As Integer = 0 To pLookUpColumnDimensionIndices.Length - 1
            If Not pLookUpColumnDimensionIndices(index).IsRepetition Then


                ' Column-side keys follow the header-row keys in iArray, hence the offset
                ' pRowDimensionIndices.Length.
                Select Case pLookUpColumnDimensionIndices(index).Dimension.CharacteristicMembers.ResolveKey(iArray(index + pRowDimensionIndices.Length), strResultMember)
                    Case BExCharacteristicMembers.BExLookUp.NotExists
                        Return DataProvider.Application.Properties.NotExistsValue
                    Case BExCharacteristicMembers.BExLookUp.NotUnique
                        Return DataProvider.Application.Properties.NotUniqueValue
                End Select
                If columnMemberX.Length > 0 Then
                    columnMemberX += ";"
                End If
                columnMemberX += strResultMember
            End If
        Next

        ' The string from the header rows addresses the data column, so it is passed as iMemberX.
        Return GetCellData(rowMemberX, columnMemberX)

    End Function

    ''' <summary>
    ''' Callers get the stored array itself, so changes to its elements show in later reads.
    ''' </summary>
    Public Function GetColumnDimensionIndices() As BExAxisIndexDimension()
        Return pColumnDimensionIndices
    End Function

    ''' <summary>
    ''' Returns a number format using the current culture's decimal and group separators;
    ''' ModifyGridDataCell parses numbers with it.
    ''' </summary>
    Private Function GetNumberFormatInfo() As NumberFormatInfo

        Dim cDateTimeFormatInfo As New DateTimeFormatInfo
        Dim cNumberFormatInfo As New NumberFormatInfo

        cDateTimeFormatInfo.ShortDatePattern = DataProvider.Application.DateMask.Replace("D"c, "d"c).Replace("Y"c, "y"c)

        cNumberFormatInfo.NumberDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        cNumberFormatInfo.NumberGroupSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator

        Return cNumberFormatInfo
    End Function

    ''' <summary>
    ''' Enumerates the BExDeSer_GridS elements of pGrids row by row.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pGrids.GetEnumerator()
    End Function

    ''' <summary>
    ''' True only when exactly one structure exists, it lies on the columns axis, no other dimension
    ''' lies on the columns axis, and at least one dimension lies on the rows axis.
    ''' </summary>
    Public Function HasSortSymbols() As Boolean


        Dim intCount As Integer
        Dim cStructureDimension As BExDimension = Nothing
        Dim cBExDimension As BExDimension
        Dim cColumnDimensionsHasKyfDimensons As Boolean

        If DataProvider.Result.DataProvider.Request.Dimensions.Structure1 IsNot Nothing Then
            cStructureDimension = DataProvider.Request.Dimensions.Structure1
            intCount += 1
        End If
        If DataProvider.Result.DataProvider.Request.Dimensions.Structure2 IsNot Nothing Then
            cStructureDimension = DataProvider.Result.DataProvider.Request.Dimensions.Structure2
            intCount += 1
        End If

        ' No structure or two structures: no sort symbols.
        If intCount <> 1 Then
            Return False
        End If

        If cStructureDimension.Axis <> BExDimension.BExAxis.Columns Then
            Return False
        End If

        For Each cBExDimension In DataProvider.Request.Dimensions

            If cBExDimension.Axis = BExDimension.BExAxis.Columns AndAlso cBExDimension.InfoObject <> cStructureDimension.InfoObject Then
                Return False
            End If

            If cBExDimension.Axis = BExDimension.BExAxis.Rows Then
                cColumnDimensionsHasKyfDimensons = True
            End If
        Next

        Return cColumnDimensionsHasKyfDimensons


    End Function

    ''' <summary>
    ''' Key string of data column iIndex; empty when the grid has no header rows above the first
    ''' data cell.
    ''' </summary>
    Public Function MemberX(ByVal iIndex As Integer) As String
        If pFirstDataCell.Y = 0 Then
            Return ""
        End If

        Return CStr(pXxSetColumn(iIndex))


    End Function

    ''' <summary>
    ''' Key string of data row iIndex; empty when the grid has no header columns.
    ''' </summary>
    Public Function MemberY(ByVal iIndex As Integer) As String
        If pFirstDataCell.X = 0 Then
            Return ""
        End If
        Return CStr(pXxSetRow(iIndex))
    End Function

    ''' <summary>
    ''' Adds a sort symbol to key and text caption cells (HK, HT), attribute caption cells (ACK,
    ''' ACT) of a characteristic without an active hierarchy and structure cells (S) when sort
    ''' symbols apply, and raises the cell's level by one to make room for it.
    ''' </summary>
    Private Sub ModifyGridIcons(ByVal iHasSortSymbols As Boolean, ByRef cGrid As RRX_XLS_GRID)

        Dim type As String
        Dim cBExIndentDescription As BExIndentDescription
        Dim cPoint As Drawing.Point

        type = ""

        If iHasSortSymbols Then

            Dim cBExDeSerSYMBOL As New BExDeSer_Symbols

            Select Case cGrid.Datacelltype

                Case "HK"
                    type = SymbolType.SortKey

                Case "HT"
                    type = SymbolType.SortText

                Case "ACK"
                    type = IIf(Me.DataProvider.Request.Dimensions.Item(cGrid.Iobjnm).HierarchyActive, "", SymbolType.SortAttributeKey)

                Case "ACT"
                    type = IIf(Me.DataProvider.Request.Dimensions.Item(cGrid.Iobjnm).HierarchyActive, "", SymbolType.SortAttributeText)

                Case "S"
                    type = SymbolType.SortValue

            End Select

            ' Only the caption and structure types above set a type; every other cell, and
            ' attribute captions of a dimension with an active hierarchy, pass unchanged.
            If type <> "" Then

                cBExDeSerSYMBOL.TYPE = type

                ' Tlevel is held as text, so it is converted, raised by one and written back.
                cGrid.Tlevel = CStr(CInt(cGrid.Tlevel) + 1)

                cBExIndentDescription.Reason = BExIndentReason.SortIcon
                cBExIndentDescription.Indent = 1

                ' The indent is keyed by the server's one-based position; TLevel adds 1 to its
                ' zero-based arguments to find it.
                cPoint.X = cGrid.X
                cPoint.Y = cGrid.Y

                If Not pAdditionalIndents.Contains(cPoint) Then
                    pAdditionalIndents.Add(cPoint, cBExIndentDescription)
                End If

                cBExDeSerSYMBOL.X = cGrid.X
                cBExDeSerSYMBOL.Y = cGrid.Y
                cBExDeSerSYMBOL.TXTID = cGrid.Iobjnm
                cBExDeSerSYMBOL.TXTINDEX = cGrid.Chavl_Ext

                Dim cDimension As BExDimension = Me.DataProvider.Request.Dimensions.Item(cGrid.Iobjnm)

                ' A structure holding key figures gets the indent but no symbol on a cell whose
                ' Content is 'CHTX'.
                If Not cDimension Is Nothing AndAlso cDimension.IsStructure AndAlso cDimension.ContainsKeyfigure AndAlso cGrid.Content = "CHTX" Then
                    'nothing
                Else
                    DataProvider.Result.Symbols.AddSymbol(cBExDeSerSYMBOL)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Stores the display value of one grid line at the zero-based position (Y - 1, X - 1). Data
    ''' cells become a Double where possible, dates become DateTime or apostrophe-prefixed text, and
    ''' other text is kept or apostrophe-prefixed; non-data cells keep their text, an empty one
    ''' becoming a single apostrophe. A FormatException during conversion stores the raw text.
    ''' </summary>
    Private Sub ModifyGridDataCell(ByRef iGrid As RRX_XLS_GRID, ByVal iFormatInfo As NumberFormatInfo)

        If iGrid.Datacelltype = "D" Then
            Try

                If iGrid.Data = "" Then
                    pData(iGrid.Y - 1, iGrid.X - 1) = ""
                Else
                    If iGrid.Data.ToString = "X" Then
                        pData(iGrid.Y - 1, iGrid.X - 1) = "X"
                    Else

                        Dim doubleValue As Double
                        Dim result As Boolean

                        ' The server sends '.' as decimal point; it is replaced by the separator
                        ' of iFormatInfo before parsing. Example: with ',' as separator, '1234.5'
                        ' becomes '1234,5' and parses to 1234.5.
                        result = Double.TryParse(iGrid.Data.Replace(".", iFormatInfo.NumberDecimalSeparator), Globalization.NumberStyles.Float, iFormatInfo, doubleValue)

                        If result Then

                            pData(iGrid.Y - 1, iGrid.X - 1) = CObj(doubleValue)

                        Else

                            ' Date value type: parsed with the original culture. Dates before
                            ' 1900-01-01 are kept as prefixed text, dates from 1900-01-01 up to
                            ' but not including 1900-03-01 are stored one day earlier, and later
                            ' dates are stored as DateTime.
                            If iGrid.Valtype = "D" Then
                                Try

                                    Dim cValueDateTime As DateTime
                                    Dim minVal As New DateTime(1900, 1, 1)
                                    Dim maxVal As New DateTime(1900, 3, 1)

                                    cValueDateTime = Convert.ToDateTime(iGrid.Data, BExApiSession.OriginalCultureInfo)

                                    If cValueDateTime < minVal Then

                                        cValueDateTime = New DateTime(cValueDateTime.Year, _
                                            cValueDateTime.Month, _
                                            cValueDateTime.Day)

                                        pData(iGrid.Y - 1, iGrid.X - 1) = "'" + iGrid.Data

                                    ElseIf cValueDateTime >= minVal And cValueDateTime < maxVal Then

                                        cValueDateTime = New DateTime(cValueDateTime.Year, _
                                        cValueDateTime.Month, _
                                        cValueDateTime.Day).AddDays(-1)

                                        pData(iGrid.Y - 1, iGrid.X - 1) = cValueDateTime

                                    Else

                                        cValueDateTime.ToOADate()

                                        pData(iGrid.Y - 1, iGrid.X - 1) = cValueDateTime

                                    End If

                                Catch convertEx As Exception

                                    ' If the original culture cannot read the text, a date the
                                    ' current culture can parse is kept as raw text; anything else
                                    ' is prefixed.
                                    Try

                                        Dim cValueDateTime As DateTime = CDate(iGrid.Data)
                                        pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data

                                    Catch convertEException As Exception

                                        pData(iGrid.Y - 1, iGrid.X - 1) = "'" + iGrid.Data

                                    End Try

                                End Try
                            ElseIf iGrid.Valtype = "T" Then
                                ' Time value type: prefixed only when the user's regional settings
                                ' use an apostrophe as thousands separator and a comma as monetary
                                ' decimal separator; any error while reading the settings keeps
                                ' the raw text.
                                Try
                                    Dim regkey As Microsoft.Win32.RegistryKey
                                    regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\International")

                                    If regkey.GetValue("sThousand").ToString = "'" And regkey.GetValue("sMonDecimalSep").ToString = "," Then
                                        pData(iGrid.Y - 1, iGrid.X - 1) = "'" + iGrid.Data
                                    Else
                                        pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data
                                    End If
                                Catch ex As Exception
                                    pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data
                                End Try

                            Else

                                ' Other text that failed to parse: while isActiveANA_USE_SIDGRID
                                ' is off, text containing '.' or ',' is kept as it is; everything
                                ' else gets an apostrophe unless it already starts with one.
                                If CStr(iGrid.Data.Chars(0)) <> "'" Then

                                    If (Not BExUtil.isActiveANA_USE_SIDGRID And (iGrid.Data.Contains(".") Or iGrid.Data.Contains(","))) Then

                                        pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data

                                    Else

                                        pData(iGrid.Y - 1, iGrid.X - 1) = "'" + iGrid.Data

                                    End If


                                Else

                                    pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data

                                End If

                            End If

                        End If

                    End If

                End If


            Catch ex As FormatException

                pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data
            End Try

        Else

            ' VB compares Nothing as equal to an empty string, so both cases store a single
            ' apostrophe.
            If iGrid.Data Is Nothing Or iGrid.Data = "" Then
                pData(iGrid.Y - 1, iGrid.X - 1) = "'"
            Else
                pData(iGrid.Y - 1, iGrid.X - 1) = iGrid.Data
            End If

        End If

    End Sub

    ''' <summary>
    ''' Records a new value for the cell addressed by two key strings, with the same addressing
    ''' rules as GetCellData. The change log receives the value, its current entry for the cell, the
    ''' displayed value and the result column and row; the method returns the updated change-log
    ''' entry, '#NI' when the value's syntax is rejected, and NotExistsValue when the cell cannot be
    ''' placed.
    ''' </summary>
    Friend Function SetCellData(ByVal iValue As Double, ByVal iMemberX As String, ByVal iMemberY As String) As Object

        Dim intColumn As Integer
        Dim intRow As Integer
        Dim strSplits() As String

        If pSetXxRow Is Nothing Then
            BuildSetXx()
        End If

        strSplits = iMemberX.Split(";"c)

        If pFirstDataCell.Y > 0 And pRowDimensionIndices.Length > 0 Then

            If Not pSetXxColumn.Contains(iMemberX) Then
                Return DataProvider.Application.Properties.NotExistsValue
            End If

            intColumn = CInt(pSetXxColumn(iMemberX))

        Else

            If (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
                intColumn = pFirstDataCell.X
            Else
                Return DataProvider.Application.Properties.NotExistsValue
            End If

        End If

        intRow = 0

        strSplits = iMemberY.Split(";"c)

        If pFirstDataCell.X > 0 And pColumnDimensionIndices.Length > 0 Then

            If Not pSetXxRow.Contains(iMemberY) Then
                Return DataProvider.Application.Properties.NotExistsValue
            End If

            intRow = CInt(pSetXxRow(iMemberY))

        Else

            If (strSplits.Length = 1 AndAlso strSplits(0) = "") Or strSplits.Length = 0 Then
                intRow = pFirstDataCell.Y
            Else
                Return DataProvider.Application.Properties.NotExistsValue
            End If

        End If

        Dim cBExAddChangeResult As BExChangeLog.AddChangeResult

        Try

            cBExAddChangeResult = DataProvider.ChangeLog.AddChange(iValue, DataProvider.ChangeLog(intColumn, intRow), Data(intColumn, intRow), Me.CellColumn(intColumn, intRow), Me.CellRow(intColumn, intRow), "F"c)
            If cBExAddChangeResult.nValueSyntaxCorrect Then
                Return DataProvider.ChangeLog(intColumn, intRow)
            Else
                Return "#NI"
            End If

        Catch ex As IndexOutOfRangeException

            Return DataProvider.Application.Properties.NotExistsValue

        End Try

    End Function

    ''' <summary>
    ''' Counterpart of GetData for writing: resolves the external keys in the same order and with
    ''' the same offset, then calls SetCellData. It expects the key tables to be built already and,
    ''' unlike GetData, resolves every lookup entry without testing IsRepetition.
    ''' </summary>
    Public Function SetData(ByVal iValue As Double, ByVal iArray As String()) As Object

        Dim rowMemberX As New StringBuilder
        Dim columnMemberX As New StringBuilder
        Dim strResultMember As String = ""

        'check length
        If iArray.Length <> pColumnDimensionIndicesLength + pRowDimensionIndicesLength Then
            Return DataProvider.Application.Properties.NotExistsValue
        End If

        For index As Integer = 0 To pLookUpRowDimensionIndices.Length - 1

            Select Case pLookUpRowDimensionIndices(index).Dimension.CharacteristicMembers.ResolveKey(iArray(index), strResultMember)
                Case BExCharacteristicMembers.BExLookUp.NotExists
                    Return DataProvider.Application.Properties.NotExistsValue
                Case BExCharacteristicMembers.BExLookUp.NotUnique
                    Return DataProvider.Application.Properties.NotUniqueValue
            End Select

            If rowMemberX.Length = 0 Then
                rowMemberX.Append(strResultMember)
            Else
                rowMemberX.Append(";")
                rowMemberX.Append(strResultMember)
            End If

        Next

        For index As Integer = 0 To pLookUpColumnDimensionIndices.Length - 1

            Select Case pLookUpColumnDimensionIndices(index).Dimension.CharacteristicMembers.ResolveKey(iArray(index + pRowDimensionIndices.Length), strResultMember)
                Case BExCharacteristicMembers.BExLookUp.NotExists
                    Return DataProvider.Application.Properties.NotExistsValue
                Case BExCharacteristicMembers.BExLookUp.NotUnique
                    Return DataProvider.Application.Properties.NotUniqueValue
            End Select

            If columnMemberX.Length = 0 Then
                columnMemberX.Append(strResultMember)
            Else
                columnMemberX.Append(";")
                columnMemberX.Append(strResultMember)
            End If

        Next

        Return SetCellData(iValue, rowMemberX.ToString(), columnMemberX.ToString())

    End Function

    ''' <summary>
    ''' Overwrites one display value; iX and iY are zero-based and must lie inside pData.
    ''' </summary>
    Public Sub SetValueToGridList(ByVal iValue As Object, ByVal iX As Integer, ByVal iY As Integer)

        pData(iY, iX) = iValue


    End Sub

#Region "Interface"

    ''' <summary>
    ''' Grid Cell:That means, a cell in result grid which covered by result item frame and will be defined in attribute IA-DA
    ''' </summary>
    ''' <param name="iCoordinate">Grid Cell Coordinate</param>
    ''' <value>Grid Cell</value>
    ''' <returns>Grid Cell</returns>
    Default Public ReadOnly Property [Cell](ByVal iCoordinate As Point) As BExCell
        Get
            ' CELL is only set on data grid lines; other lines return whatever the field holds by
            ' default.
            Return pGrids(iCoordinate.Y, iCoordinate.X).CELL
        End Get
    End Property

    ''' <summary>
    ''' Number of a cell's column related to the first cell of DataCell
    ''' </summary>
    ''' <param name="iX">XCoordinate of any cell in result gird</param>
    ''' <param name="iY">YCoordinate of any cell in result grid</param>
    ''' <value>number of cell's column related to the first cell of DataCell in result grid</value>
    ''' <returns>number of cell's column related to the first cell of DataCell in result grid</returns>
    Public ReadOnly Property CellColumn(ByVal iX As Integer, ByVal iY As Integer) As Integer
        Get


            Try

                Dim gridColumn As Integer

                ' COLUMN comes from the server; 0 means none was delivered, and the number is
                ' derived instead.
                gridColumn = pGrids(iY, iX).COLUMN
                'If during convert Column from a deserialized grid line not available
                If gridColumn > 0 Then
                    Return gridColumn
                Else

                    ' No data cell at all: 0 when the request has no column dimensions, otherwise
                    ' the grid X itself.
                    If FirstDataCell.X = -1 And FirstDataCell.Y = -1 Then
                        If (CType(Me.DataProvider.Request.Dimensions.ColumnDimensions, ICollection).Count = 0) Then
                            Return 0
                        Else
                            Return iX
                        End If

                    End If

                    Return CalculateCellColumn(iX, iY)

                End If

            Catch e As NullReferenceException

                Trace.WriteLine("BExGrid.CellColumn: Invalid coordinates: " & iX.ToString() & "/" & iY.ToString())
                Return 0

            End Try


        End Get
    End Property

    ''' <summary>
    ''' One-based column relative to the first data cell, 0 for cells left of it. Example:
    ''' FirstDataCell.X = 2 and iX = 4 give 3; iX = 1 gives 0.
    ''' </summary>
    Private Function CalculateCellColumn(ByVal iX As Integer, ByVal iY As Integer) As Integer
        Dim columnNumber As Integer = iX - FirstDataCell.X + 1

        If columnNumber > 0 Then
            Return columnNumber
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    '''  Number of a cell's column in grid cell
    ''' </summary>
    ''' <param name="iX">XCoordinate of any cell in result gird</param>
    ''' <param name="iY">YCoordinate of any cell in result grid</param>
    ''' <value>number of cell's column in result grid cell</value>
    ''' <returns>number of cell's column in result grid cell</returns>
    Public ReadOnly Property CellColumnStruct(ByVal iX As Integer, ByVal iY As Integer) As Integer
        Get
            Try

                ' Returns the ROW field, which ConvertFromDeSerAbapS fills crosswise from the
                ' source record's column.
                Return pGrids(iY, iX).ROW
            Catch e As NullReferenceException

                Trace.WriteLine("BExGrid.CellColumnStruct: Invalid coordinates: " & iX.ToString() & "/" & iY.ToString())
                Return 0

            End Try
        End Get
    End Property

    ''' <summary>
    ''' IOBJNM is Unique Info Object (used by some elements)
    ''' </summary>
    ''' <param name="iCoordinate">Grid Cell Coordinate</param>
    ''' <value>.IOBJNM name</value>
    ''' <returns>IObjnm (Dimension) name</returns>
    Public ReadOnly Property CellDimension(ByVal iCoordinate As Point) As BExDimension
        Get
            Return pGrids(iCoordinate.Y, iCoordinate.X).IOBJNM
        End Get
    End Property

    ''' <summary>
    ''' IOBJNM is Unique Info Object (used by some elements)
    ''' </summary>
    ''' <param name="iX">X coordinate of any cell in result grid</param>
    ''' <param name="iY">Y coordinate of any cell in result grid</param>
    ''' <value>.IOBJNM name</value>
    ''' <returns>IObjnm (Dimension) name</returns>
    Public ReadOnly Property CellDimensionByCoords(ByVal iX As Integer, ByVal iY As Integer) As BExDimension
        Get
            Return pGrids(iY, iX).IOBJNM
        End Get
    End Property

    Public ReadOnly Property CellNodeIObjnm(ByVal iX As Integer, ByVal iY As Integer) As String
        Get
            Return pGrids(iY, iX).NODE_IOBJNM
        End Get
    End Property

    ''' <summary>
    ''' Calculate cell row
    ''' </summary>
    ''' <param name="iX">X coordinate of any cell in result grid</param>
    ''' <param name="iY">Y coordinate of any cell in result grid</param>
    ''' <value>Result cell's row</value>
    ''' <returns>Result cell's row</returns>
    Public ReadOnly Property CellRow(ByVal iX As Integer, ByVal iY As Integer) As Integer
        Get

            ' Same scheme as CellColumn on the other axis, but no exception is caught here.
            Dim cGridRow As Integer = pGrids(iY, iX).ROW
            If cGridRow > 0 Then
                Return cGridRow

            Else

                If FirstDataCell.X = -1 And FirstDataCell.Y = -1 Then

                    If (CType(DataProvider.Request.Dimensions.RowDimensions, ICollection).Count = 0) Then
                        Return 0
                    Else
                        Return iY
                    End If
                End If

                Return CalculateCellRow(iX, iY)

            End If

        End Get

    End Property

    ''' <summary>
    ''' Example: FirstDataCell.Y = 3 and iY = 5 give 3; iY = 2 gives 0.
    ''' </summary>
    Private Function CalculateCellRow(ByVal iX As Integer, ByVal iY As Integer) As Integer
        'JIRA 9903
        Dim rowNumber As Integer = iY - FirstDataCell.Y + 1

        If rowNumber > 0 Then
            Return rowNumber
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property CellRowStruct(ByVal iX As Integer, ByVal iY As Integer) As Integer
        Get

            Try
                ' Returns COLUMN, filled crosswise from the source record's row.
                Return pGrids(iY, iX).COLUMN

            Catch e As NullReferenceException

                Trace.WriteLine("BExGrid.CellRowStruct: Invalid coordinates: " & iX.ToString() & "/" & iY.ToString())

                Return 0

            End Try

        End Get
    End Property

    Public ReadOnly Property CellType(ByVal iCoordinate As Point) As BExCellType
        Get
            ' Unfilled grid lines report Attribute, the enum's zero value.
            Return pGrids(iCoordinate.Y, iCoordinate.X).DATACELLTYPE
        End Get
    End Property

    ''' <summary>
    ''' Characteristic value of a cell; an empty or missing value and a position outside the grid
    ''' all read as 'SUMME', which the key builders then use as a key part.
    ''' </summary>
    Public ReadOnly Property CellValue(ByVal icoordinate As Point) As String
        Get
            Try
                Dim chavlExt As String
                chavlExt = pGrids(icoordinate.Y, icoordinate.X).CHAVL_EXT

                If chavlExt = "" Then
                    chavlExt = "SUMME"
                End If

                Return chavlExt
            Catch ex As IndexOutOfRangeException
                Return "SUMME"
            End Try


        End Get
    End Property

    Public ReadOnly Property ColumnDimensionIndices() As BExAxisIndexDimension()
        Get
            Return pColumnDimensionIndices
        End Get

    End Property


    Private pLookUpRowDimensionIndices As BExAxisIndexDimension()
    Private pLookUpColumnDimensionIndices As BExAxisIndexDimension()

    ''' <summary>
    ''' Classifies grid column iIndex by its cell in the first data row. Without a data cell and
    ''' with new-line support, row 0 is used instead: caption key or text and characteristic key
    ''' cells give Chararcteristic with their dimension, structure members give KeyFigure with their
    ''' cell. Otherwise caption text and characteristic key or text cells give Chararcteristic, data
    ''' cells give KeyFigure, and every other case gives None.
    ''' </summary>
    Public ReadOnly Property [Column](ByVal iIndex As Integer) As BExColumnContext
        Get

            Dim columnContext As BExColumnContext = New BExColumnContext
            Dim cCoordinate As Point

            cCoordinate.X = iIndex
            cCoordinate.Y = FirstDataCell.Y

            'JIRA 9903
            'ACE 3.5 Client Features
            If cCoordinate.Y = -1 And pDataProvider.Request.State.SupportsNewLines Then
                cCoordinate.Y = 0
                Select Case Me.CellType(cCoordinate)

                    Case BExCellType.CaptionCaracteristicKey, BExCellType.CaptionCaracteristicText, BExCellType.CharacteristicKey
                        columnContext.Type = BExColumnType.Chararcteristic
                        columnContext.Dimension = Me.CellDimension(cCoordinate)
                    Case BExCellType.StructureMember
                        columnContext.Type = BExColumnType.KeyFigure
                        columnContext.Cell = Me.Cell(cCoordinate)
                    Case Else
                        columnContext.Type = BExColumnType.None
                End Select

            Else

                Select Case Me.CellType(cCoordinate)

                    Case BExCellType.CaptionCaracteristicText, BExCellType.CharacteristicKey, BExCellType.CharacteristicText
                        columnContext.Type = BExColumnType.Chararcteristic
                        columnContext.Dimension = Me.CellDimension(cCoordinate)
                    Case BExCellType.Data
                        columnContext.Type = BExColumnType.KeyFigure
                        columnContext.Cell = Me.Cell(cCoordinate)
                    Case Else
                        columnContext.Type = BExColumnType.None

                End Select

            End If

            Return columnContext

        End Get
    End Property

    ''' <summary>
    ''' Number of result grid columns
    ''' </summary>
    ''' <value>Number of result grid columns</value>
    ''' <returns>Number of result grid columns</returns>
    Public ReadOnly Property Columns() As Integer
        Get
            Return pColumns
        End Get
    End Property

    Public ReadOnly Property Data() As Object(,)
        Get
            Return pData
        End Get
    End Property

    ''' <summary>
    ''' Data cells' values
    ''' </summary>
    ''' <value>Data cells' values</value>
    ''' <returns>Data cells' values</returns>
    Public ReadOnly Property [Data](ByVal iY1 As Integer, ByVal iX1 As Integer, ByVal iY2 As Integer, ByVal iX2 As Integer) As Object(,)
        Get

            Dim intRow As Integer
            Dim intColumn As Integer
            ' Bounds are inclusive, so the result has (iY2 - iY1 + 1) x (iX2 - iX1 + 1) elements,
            ' and positions beyond the grid are filled with ''. Example: a 2 x 3 grid read with
            ' (0, 0, 2, 3) returns a 3 x 4 array whose last row and last column are ''.
            Dim listValues(iY2 - iY1, iX2 - iX1) As Object

            For intRow = iY1 To iY2
                For intColumn = iX1 To iX2
                    If intRow < pRows And intColumn < pColumns Then
                        listValues(intRow - iY1, intColumn - iX1) = pData(intRow, intColumn)
                    Else
                        listValues(intRow - iY1, intColumn - iX1) = ""
                    End If
                Next
            Next

            Return listValues

        End Get
    End Property

    ''' <summary>
    ''' Single value, column first: doubles and dates are returned as they are, everything else as
    ''' text and Nothing as ''; a missing pData gives '' and a position outside it NotExistsValue.
    ''' </summary>
    Public ReadOnly Property [Data](ByVal iX As Integer, ByVal iY As Integer) As Object
        Get
            Try

                If pData Is Nothing Then

                    Data = ""

                Else

                    If Not TypeOf pData(iY, iX) Is Double AndAlso Not TypeOf pData(iY, iX) Is Date Then

                        If pData(iY, iX) Is Nothing Then

                            Data = ""

                        Else

                            Data = pData(iY, iX).ToString()

                        End If

                    Else
                        Data = pData(iY, iX)
                    End If

                End If


            Catch e As IndexOutOfRangeException

                Data = DataProvider.Application.Properties.NotExistsValue

            End Try
        End Get
    End Property

    ''' <summary>
    ''' link to BEx Data Provider (example BEXDP1)
    ''' </summary>
    ''' <value>Link to BEx Data Provider (example BEXDP1)</value>
    ''' <returns>Link to BEx Data Provider (example BEXDP1)</returns>
    Public ReadOnly Property DataProvider() As BExDataProvider
        Get
            Return pDataProvider
        End Get
    End Property

    ''' <summary>
    ''' Cursot to first data frame cell( If first result grid cell which is DataCELLTYPE=Data-Value)
    ''' </summary>
    ''' <value>Cursot to first data frame cell(If first result grid cell which is DataCELLTYPE=Data-Value)</value>
    ''' <returns>Cursot to first data frame cell(If first result grid cell which is DataCELLTYPE=Data-Value)</returns>
    Public ReadOnly Property FirstDataCell() As Point
        Get
            Return pFirstDataCell
        End Get
    End Property

    ''' <summary>
    ''' Cell input status; cell allows changes regardless of planning folder or query variable
    ''' </summary>
    ''' <param name="iX">Cell xCoordinate in result grid</param>
    ''' <param name="iY">Cell yCoordinate in result grid</param>
    ''' <value>Cell allows changes regardless of planning folder or query variable(Boolean Value)</value>
    ''' <returns>Cell allows changes regardless of planning folder or query variable(Boolean Value)</returns>
    Public ReadOnly Property Inputable(ByVal iX As Integer, ByVal iY As Integer) As Boolean
        Get
            ' False when there is no grid or the position lies outside it.
            Try

                If pGrids Is Nothing Then
                    Return False
                End If

                Return pGrids(iY, iX).INPUT

            Catch e As IndexOutOfRangeException

                Return False

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Header cell input status; cell allows changes regardless of planning folder or query variable
    ''' </summary>
    ''' <param name="iX">Cell xCoordinate in result grid</param>
    ''' <value>Cell allows changes regardless of planning folder or query variable(Boolean Value)</value>
    ''' <returns>Cell allows changes regardless of planning folder or query variable(Boolean Value)</returns>
    Public ReadOnly Property Inputable(ByVal iX As Integer) As Boolean
        Get

            Dim cInputable As Boolean

            cInputable = False

            ' Only a structure member in row 0 can be inputable; the request cell found through
            ' its ChavlInt decides, and any exception counts as False.
            If pGrids(0, iX).DATACELLTYPE = BExCellType.StructureMember Then

                Try
                    cInputable = DataProvider.Request.Cells(pGrids(0, iX).ChavlInt, "0000000000000000000000000").Inputable

                Catch ex As Exception
                    cInputable = False
                End Try

            End If

            Return cInputable

        End Get
    End Property

    ''' <summary>
    ''' Is Cell in Bounds (Exist)
    ''' </summary>
    ''' <param name="iCoordinate">Cell Coordinate</param>
    ''' <value>Is Cell in Bounds (Exist)</value>
    ''' <returns>Is Cell in Bounds (Exist)</returns>
    Public ReadOnly Property isCellInBounds(ByVal icoordinate As Point) As Boolean
        Get

            If (0 <= icoordinate.Y AndAlso icoordinate.Y < Rows) AndAlso (0 <= icoordinate.X AndAlso icoordinate.X < Columns) Then
                isCellInBounds = True
            Else
                isCellInBounds = False
            End If

        End Get
    End Property

    ''' <summary>
    ''' NUmber of result grid rows
    ''' </summary>
    ''' <value>Number of result grid rows</value>
    ''' <returns>Number of result grid rows</returns>
    Public ReadOnly Property Rows() As Integer
        Get
            Return pRows
        End Get
    End Property

    ''' <summary>
    ''' One-based position of the leftmost or topmost 'NNNN' data cell, or the grid size when there
    ''' is none.
    ''' </summary>
    Public ReadOnly Property RefColumn() As Integer
        Get
            Return pRefColumn
        End Get
    End Property

    Public ReadOnly Property RefRow() As Integer
        Get
            Return pRefRow
        End Get
    End Property

    Public ReadOnly Property RowDimensionIndices() As BExAxisIndexDimension()
        Get
            Return pRowDimensionIndices
        End Get
    End Property

    ''' <summary>
    ''' Hierarchy level at position(Protection for)
    ''' </summary>
    ''' <param name="iX">XCoordinate of cell in result grid</param>
    ''' <param name="iY">YCoordinate of cell in result grid</param>
    ''' <value>Hierarchy level at position(Protection for)</value>
    ''' <returns>Hierarchy level at position(Protection for)</returns>
    Public ReadOnly Property TLevel(ByVal iX As Integer, ByVal iY As Integer, Optional ByVal iWithSortIcons As Boolean = True) As Integer
        Get
            Try
                Dim level As Integer
                Dim cIndentDescription As BExIndentDescription
                Dim coordinate As Point


                ' With iWithSortIcons False, a cell that received a sort icon reports 0 instead of
                ' its raised level; pAdditionalIndents uses one-based points, hence iX + 1 and iY
                ' + 1. Any of the exceptions listed below yields 0.
                level = pGrids(iY, iX).TLEVEL

                If iWithSortIcons Then
                    Return level
                Else

                    coordinate.X = iX + 1
                    coordinate.Y = iY + 1

                    If pAdditionalIndents.Contains(coordinate) Then
                        Return 0
                    Else
                        Return level
                    End If
                End If

            Catch e As IndexOutOfRangeException

            Catch e As ArgumentNullException

            Catch e As ArgumentException

            Catch e As FormatException

            Catch e As OverflowException

            End Try

            Return 0

        End Get
    End Property

    ''' <summary>
    ''' Value type of a cell (first character of the value type, blank if there is none)
    ''' </summary>
    ''' <param name="iX">Cell xCoordinate in grid result</param>
    ''' <param name="iY">Cell yCoordinate in grid result</param>
    ''' <value>First character of the cell's value type</value>
    ''' <returns>First character of the cell's value type</returns>
    Public ReadOnly Property ValueType(ByVal iX As Integer, ByVal iY As Integer) As Char
        Get


            Dim cValueType As String
            ' An empty value type is reported as a blank character.
            cValueType = pGrids(iY, iX).VALTYPE

            If cValueType = "" Then
                Return " "c
            Else
                Return cValueType.Chars(0)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Key or Text presentation for one cell in DataProvider.RequestResult.GridS.DATA(iX,YiY)
    ''' </summary>
    ''' <param name="iX">Cell x-Coordinate in Grid (starts with 0)</param>
    ''' <param name="iY">Cell y-Coordinate in Grid (starts with 0)</param>
    ''' <value>Value download in Category A or B for an Info object</value>
    ''' <returns>One value in category A or B</returns>
    Public ReadOnly Property Value(ByVal iX As Integer, ByVal iY As Integer) As String
        Get
            ' Raw server text of the cell, including the apostrophe added to date-typed values.
            Return pGrids(iY, iX).DATA
        End Get
    End Property

    ''' <summary>
    ''' Finds the column reached by replacing iSourceA with iTargetA in the key of column iX and
    ''' returns it one-based; Replace changes every occurrence in the key. Example: column 4 with
    ''' key '2020;A', iSourceA 'A' and iTargetA 'B' looks up '2020;B'; if that maps to column 6 the
    ''' result is 7.
    ''' </summary>
    Public ReadOnly Property SetXxColumnPosition(ByVal iSourceA As String, ByVal iTargetA As String, ByVal iX As Integer) As Integer
        Get

            Dim keyCoordinateX As String = CStr(pXxSetColumn(iX))

            keyCoordinateX = keyCoordinateX.Replace(iSourceA, iTargetA)

            Return CInt(Me.pSetXxColumn(keyCoordinateX)) + 1

        End Get
    End Property

    ''' <summary>
    ''' Same lookup on the row key tables.
    ''' </summary>
    Public ReadOnly Property SetXxRowPosition(ByVal iSourceA As String, ByVal iTargetA As String, ByVal iY As Integer) As Integer
        Get

            Dim keyCoordinateY As String = CStr(pXxSetRow(iY))

            keyCoordinateY = keyCoordinateY.Replace(iSourceA, iTargetA)

            Return CInt(Me.pSetXxRow(keyCoordinateY)) + 1


        End Get
    End Property

    ''' <summary>
    ''' Like SetXxColumnPosition with two replacements applied in sequence, so the second pair works
    ''' on the result of the first.
    ''' </summary>
    Public ReadOnly Property SetXxColumnStructPosition(ByVal iSourceA As String, ByVal iSourceB As String, ByVal iTargetA As String, ByVal iTargetB As String, ByVal iX As Integer) As Integer
        Get

            Dim keyCoordinateX As String = CStr(Me.pXxSetColumn(iX))

            keyCoordinateX = keyCoordinateX.Replace(iSourceA, iTargetA).Replace(iSourceB, iTargetB)

            Return CInt(Me.pSetXxColumn(keyCoordinateX)) + 1

        End Get
    End Property

    ''' <summary>
    ''' Row version of the two-replacement lookup.
    ''' </summary>
    Public ReadOnly Property SetXxRowStructPosition(ByVal iSourceA As String, ByVal iSourceB As String, ByVal iTargetA As String, ByVal iTargetB As String, ByVal iY As Integer) As Integer
        Get

            Dim keyCoordinateY As String = CStr(pXxSetRow(iY))

            keyCoordinateY = keyCoordinateY.Replace(iSourceA, iTargetA).Replace(iSourceB, iTargetB)

            Return CInt(Me.pSetXxRow(keyCoordinateY)) + 1

        End Get
    End Property

    ''' <summary>
    ''' True when column iX holds a non-data cell with value 'SUMME' in any row, or row iY holds one
    ''' in any column; the column check returns at its first hit.
    ''' </summary>
    Public ReadOnly Property SetXXSumPosition(ByVal iX As Integer, ByVal iY As Integer) As Boolean
        Get
            Dim intColumn As Integer
            Dim intRow As Integer
            Dim foundSumOnYAxis As Boolean

            For intRow = 0 To Rows - 1

                If Not (pGrids(intRow, iX).DATACELLTYPE = BExCellType.Data) And pGrids(intRow, iX).CHAVL_EXT = "SUMME" Then

                    Return True

                End If

            Next

            For intColumn = 0 To Columns - 1

                If Not (pGrids(iY, intColumn).DATACELLTYPE = BExCellType.Data) And pGrids(iY, intColumn).CHAVL_EXT = "SUMME" Then

                    foundSumOnYAxis = True
                    Exit For

                End If

            Next

            Return foundSumOnYAxis

        End Get
    End Property

#End Region

End Class
