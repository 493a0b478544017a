' The stand-in back-end server's planning commands: VALUE_CHECK (entered values written into
' the session's plan buffer), SAVE_AREA, RESET_AREA and REFRESH_AREA (the planning area of the
' workbook's InfoProviders), EXECUTE_PLANNING_FUNCTION and EXECUTE_PLANNING_SEQUENCE (the
' planning functions and sequences of the data file), SET_INPUT_MODE, and the template line for
' new lines in the result of a data provider in input mode.

Namespace BackendStandIn

    Partial Public Class BackendServer

        ''' <summary>
        ''' The Content of the data cells of the template line for new lines.
        ''' </summary>
        Friend Const cNewLine As String = "NNNN"

        Private Sub HandlePlanning(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            If lRequest("APPLICATION") <> "" Then Return
            Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
            Select Case iCall.Command
                Case "VALUE_CHECK"
                    Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
                    If lDp IsNot Nothing Then CheckValues(lWorkbook, lDp, lRequest, iCall.Messages)
                Case "SAVE_AREA"
                    For Each lInfoProvider As String In AreaProviders(lWorkbook)
                        SaveBuffer(lInfoProvider)
                    Next
                    AddMessage(iCall.Messages, "006")
                Case "RESET_AREA"
                    For Each lInfoProvider As String In AreaProviders(lWorkbook)
                        pPlanBuffer.Remove(lInfoProvider)
                    Next
                Case "REFRESH_AREA"
                    ' The stored values are read anew; values entered but not saved stay.
                    For Each lDp As DataProviderState In lWorkbook.DataProviders
                        lDp.LastRefreshed = DateTime.Now
                    Next
                Case "EXECUTE_PLANNING_FUNCTION"
                    Dim lFunction As XElement = PlanningObject("planningfunction", lRequest("PLANNING_FUNCTION_NAME"))
                    If lFunction Is Nothing Then
                        AddMessage(iCall.Messages, "031", lRequest("PLANNING_FUNCTION_NAME"))
                    Else
                        ExecuteFunction(lWorkbook, lFunction, iCall)
                    End If
                Case "EXECUTE_PLANNING_SEQUENCE"
                    Dim lSequence As XElement = PlanningObject("planningsequence", lRequest("PLANNING_SEQUENCE_NAME"))
                    If lSequence Is Nothing Then
                        AddMessage(iCall.Messages, "032", lRequest("PLANNING_SEQUENCE_NAME"))
                    Else
                        For Each lStep As XElement In lSequence.Elements("step")
                            Dim lFunction As XElement = PlanningObject("planningfunction", ServerModel.Attr(lStep, "function"))
                            If lFunction Is Nothing Then
                                AddMessage(iCall.Messages, "031", ServerModel.Attr(lStep, "function"))
                                Exit For
                            End If
                            ExecuteFunction(lWorkbook, lFunction, iCall)
                        Next
                    End If
                Case "SET_INPUT_MODE"
                    ' ACTIVE X switches input off; only an input-ready query takes input.
                    Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
                    If lDp IsNot Nothing Then lDp.InputMode = lDp.Query.InputReady AndAlso lRequest("ACTIVE") <> "X"
                Case Else
                    Return
            End Select
            iCall.Handled = True
        End Sub

        ''' <summary>
        ''' The InfoProviders of the workbook's data providers: its planning area.
        ''' </summary>
        Private Function AreaProviders(ByVal iWorkbook As WorkbookState) As List(Of String)
            Dim lResult As New List(Of String)
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                If Not lResult.Contains(lDp.Query.InfoProvider) Then lResult.Add(lDp.Query.InfoProvider)
            Next
            Return lResult
        End Function

        ''' <summary>
        ''' Moves the unsaved rows of an InfoProvider into its stored facts, each added to the
        ''' stored row of the same keys or kept as a new row.
        ''' </summary>
        Private Sub SaveBuffer(ByVal iInfoProvider As String)
            Dim lBuffer As List(Of FactRow) = Nothing
            If Not pPlanBuffer.TryGetValue(iInfoProvider, lBuffer) Then Return
            Dim lStored As List(Of FactRow) = Model.InfoProviders(iInfoProvider).Facts
            Dim lByKeys As New Dictionary(Of String, FactRow)
            For Each lFact As FactRow In lStored
                lByKeys(KeyString(lFact)) = lFact
            Next
            For Each lRow As FactRow In lBuffer
                Dim lTarget As FactRow = Nothing
                If lByKeys.TryGetValue(KeyString(lRow), lTarget) Then
                    For Each lValue As KeyValuePair(Of String, Decimal) In lRow.Values
                        lTarget.Values(lValue.Key) = lTarget.Value(lValue.Key) + lValue.Value
                    Next
                Else
                    lStored.Add(lRow)
                    lByKeys(KeyString(lRow)) = lRow
                End If
            Next
            pPlanBuffer.Remove(iInfoProvider)
        End Sub

        Private Shared Function KeyString(ByVal iFact As FactRow) As String
            Dim lParts As New List(Of String)
            For Each lKey As KeyValuePair(Of String, String) In iFact.Keys
                lParts.Add(lKey.Key & "=" & lKey.Value)
            Next
            lParts.Sort(StringComparer.Ordinal)
            Return String.Join(" ", lParts)
        End Function

        ''' <summary>
        ''' A row of the plan buffer with the keys of a fact row.
        ''' </summary>
        Private Function AddDelta(ByVal iInfoProvider As String, ByVal iKeys As Dictionary(Of String, String), ByVal iKeyFigure As String, ByVal iValue As Decimal) As FactRow
            Dim lRow As New FactRow With {.Keys = New Dictionary(Of String, String)(iKeys)}
            lRow.Values(iKeyFigure) = iValue
            PlanBuffer(iInfoProvider).Add(lRow)
            Return lRow
        End Function

        ''' <summary>
        ''' VALUE_CHECK: VALUE_(column)[row] holds the value of a data cell, its column and row
        ''' counted from 1 within the data area, as a number with the sent decimal separator.
        ''' When every value is a number, each input-ready cell takes its value: the difference
        ''' goes into the plan buffer, spread over the cell's fact rows by their share.
        ''' </summary>
        Private Sub CheckValues(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, ByVal iRequest As ServerRequest, ByVal tMessages As BICS_PROV_T_MESSAGE)
            Dim lFormat As NumberFormatInfo = CType(CultureInfo.InvariantCulture.NumberFormat.Clone(), NumberFormatInfo)
            If iRequest("DECIMAL_SEPARATOR") <> "" Then
                lFormat.NumberDecimalSeparator = iRequest("DECIMAL_SEPARATOR")
                lFormat.NumberGroupSeparator = If(lFormat.NumberDecimalSeparator = ",", ".", ",")
            End If
            Dim lFacts As List(Of FactRow) = SelectFacts(iWorkbook, iDp)
            Dim lRows As List(Of AxisTuple) = BuildTuples(iDp, iDp.Navigation.AxisDimensions("Y"), lFacts)
            Dim lColumns As List(Of AxisTuple) = BuildTuples(iDp, iDp.Navigation.AxisDimensions("X"), lFacts)
            lRows = ApplyConditions(iDp, iDp.Navigation.AxisDimensions("Y"), lRows, lFacts)
            lColumns = ApplyConditions(iDp, iDp.Navigation.AxisDimensions("X"), lColumns, lFacts)

            ' All cells are found before any value is written, so the layout is the one the
            ' front end saw.
            Dim lChanges As New List(Of KeyValuePair(Of AxisTuple(), Decimal))
            Dim lValid As Boolean = True
            For Each lName As String In iRequest.Names
                Dim lColumn As Integer
                If Not lName.StartsWith("VALUE_") OrElse Not Integer.TryParse(lName.Substring(6), NumberStyles.None, CultureInfo.InvariantCulture, lColumn) Then Continue For
                For Each lEntry As KeyValuePair(Of Integer, String) In iRequest.Rows(lName)
                    Dim lValue As Decimal
                    If Not Decimal.TryParse(lEntry.Value, NumberStyles.Float, lFormat, lValue) Then
                        AddMessage(tMessages, "005", lEntry.Value)
                        lValid = False
                    ElseIf lEntry.Key >= 1 AndAlso lEntry.Key <= lRows.Count AndAlso lColumn >= 1 AndAlso lColumn <= lColumns.Count Then
                        lChanges.Add(New KeyValuePair(Of AxisTuple(), Decimal)(New AxisTuple() {lRows(lEntry.Key - 1), lColumns(lColumn - 1)}, lValue))
                    End If
                Next
            Next
            If Not lValid Then Return

            For Each lChange As KeyValuePair(Of AxisTuple(), Decimal) In lChanges
                Dim lRow As AxisTuple = lChange.Key(0)
                Dim lColumn As AxisTuple = lChange.Key(1)
                Dim lMember As StructureMember = If(lRow.Member(), lColumn.Member())
                If Not iDp.InputMode OrElse lMember Is Nothing OrElse lMember.KeyFigure = "" OrElse lRow.IsResult() OrElse lColumn.IsResult() Then Continue For
                Dim lCellFacts As List(Of FactRow) = SelectFacts(iWorkbook, iDp)
                ' The keys of a new row: the single values the query, the filters and the
                ' variables restrict to, and the values of the cell's row and column.
                Dim lKeys As New Dictionary(Of String, String)(iDp.Query.Filters)
                For Each lDimension As DimensionState In iDp.Navigation.Dimensions.Values
                    If SingleValue(lDimension.Filters) <> "" Then lKeys(lDimension.Name) = SingleValue(lDimension.Filters)
                Next
                For Each lVariable As QueryVariable In iDp.Query.Variables
                    Dim lValues As List(Of Selection) = Nothing
                    If iWorkbook.VariableValues.TryGetValue(lVariable.Name, lValues) AndAlso SingleValue(lValues) <> "" Then lKeys(lVariable.Characteristic) = SingleValue(lValues)
                Next
                For Each lTuple As AxisTuple In lChange.Key
                    lCellFacts = lTuple.Facts(lCellFacts)
                    For Each lEntry As AxisEntry In lTuple.Entries
                        If lEntry.Keys IsNot Nothing AndAlso Not lEntry.Dimension.IsStructure AndAlso lEntry.Keys.Count = 1 Then lKeys(lEntry.Dimension.Name) = lEntry.Key
                    Next
                Next
                Dim lDelta As Decimal = Math.Round(lChange.Value, MemberDecimals(lMember)) - Evaluate(iDp, lMember, lCellFacts)
                If lDelta = 0D Then Continue For
                ' The rows of the cell by their keys, each with its part of the cell's value.
                Dim lGroups As New Dictionary(Of String, KeyValuePair(Of Dictionary(Of String, String), Decimal))
                Dim lTotal As Decimal = 0D
                For Each lFact As FactRow In lCellFacts
                    Dim lKey As String = KeyString(lFact)
                    Dim lSum As Decimal = lFact.Value(lMember.KeyFigure)
                    If lGroups.ContainsKey(lKey) Then lSum += lGroups(lKey).Value
                    lGroups(lKey) = New KeyValuePair(Of Dictionary(Of String, String), Decimal)(lFact.Keys, lSum)
                    lTotal += lFact.Value(lMember.KeyFigure)
                Next
                If lGroups.Count = 0 Then
                    AddDelta(iDp.Query.InfoProvider, lKeys, lMember.KeyFigure, lDelta)
                Else
                    For Each lGroup As KeyValuePair(Of Dictionary(Of String, String), Decimal) In lGroups.Values
                        Dim lShare As Decimal = If(lTotal = 0D, 1D / lGroups.Count, lGroup.Value / lTotal)
                        AddDelta(iDp.Query.InfoProvider, lGroup.Key, lMember.KeyFigure, lDelta * lShare)
                    Next
                End If
            Next
        End Sub

        Private Shared Function SingleValue(ByVal iSelections As List(Of Selection)) As String
            If iSelections.Count = 1 AndAlso iSelections(0).Sign = "I" AndAlso iSelections(0).Opt = "EQ" Then Return iSelections(0).Low
            Return ""
        End Function

        Private Function PlanningObject(ByVal iKind As String, ByVal iName As String) As XElement
            For Each lObject As XElement In Model.Objects
                If lObject.Name.LocalName = iKind AndAlso ServerModel.Attr(lObject, "name") = iName Then Return lObject
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs a planning function on the data the command's data provider reads (all data
        ''' providers of the workbook when none is named). REVALUE multiplies its key figure by
        ''' its factor; COPY makes the values of its characteristic's value "to" those of "from".
        ''' The changes go into the plan buffer.
        ''' </summary>
        Private Sub ExecuteFunction(ByVal iWorkbook As WorkbookState, ByVal iFunction As XElement, ByVal iCall As ServerCall)
            Dim lProviders As New List(Of DataProviderState)
            If iCall.Request("DATA_PROVIDER") <> "" Then
                Dim lDp As DataProviderState = KnownDataProvider(iWorkbook, iCall)
                If lDp Is Nothing Then Return
                lProviders.Add(lDp)
            Else
                lProviders.AddRange(iWorkbook.DataProviders)
            End If
            Dim lCharacteristic As String = ServerModel.Attr(iFunction, "characteristic")
            ' The fact rows to work on by InfoProvider, each row once.
            Dim lSelected As New Dictionary(Of String, List(Of FactRow))
            For Each lDp As DataProviderState In lProviders
                Dim lInfoProvider As String = lDp.Query.InfoProvider
                If Not lSelected.ContainsKey(lInfoProvider) Then lSelected(lInfoProvider) = New List(Of FactRow)
                For Each lFact As FactRow In SelectFacts(iWorkbook, lDp, lCharacteristic)
                    If Not lSelected(lInfoProvider).Contains(lFact) Then lSelected(lInfoProvider).Add(lFact)
                Next
            Next
            For Each lEntry As KeyValuePair(Of String, List(Of FactRow)) In lSelected
                Select Case ServerModel.Attr(iFunction, "type")
                    Case "REVALUE"
                        Dim lKeyFigure As String = ServerModel.Attr(iFunction, "keyfigure")
                        Dim lFactor As Decimal = Decimal.Parse(ServerModel.Attr(iFunction, "factor"), NumberStyles.Float, CultureInfo.InvariantCulture)
                        For Each lFact As FactRow In lEntry.Value
                            If lFact.Value(lKeyFigure) <> 0D Then AddDelta(lEntry.Key, lFact.Keys, lKeyFigure, lFact.Value(lKeyFigure) * (lFactor - 1D))
                        Next
                    Case "COPY"
                        Dim lFrom As String = ServerModel.Attr(iFunction, "from")
                        Dim lTo As String = ServerModel.Attr(iFunction, "to")
                        For Each lFact As FactRow In lEntry.Value
                            If lFact.Key(lCharacteristic) <> lFrom AndAlso lFact.Key(lCharacteristic) <> lTo Then Continue For
                            Dim lKeys As New Dictionary(Of String, String)(lFact.Keys)
                            lKeys(lCharacteristic) = lTo
                            Dim lSign As Decimal = If(lFact.Key(lCharacteristic) = lTo, -1D, 1D)
                            Dim lRow As New FactRow With {.Keys = lKeys}
                            For Each lValue As KeyValuePair(Of String, Decimal) In lFact.Values
                                lRow.Values(lValue.Key) = lSign * lValue.Value
                            Next
                            PlanBuffer(lEntry.Key).Add(lRow)
                        Next
                End Select
            Next
        End Sub

        ''' <summary>
        ''' The template line for new lines below the rows of a data provider in input mode:
        ''' empty input-ready cells, the data cells marked with Content NNNN.
        ''' </summary>
        Friend Sub AddNewLine(ByVal iDp As DataProviderState, ByVal cResult As ResultSet, ByVal iHeaderColumns As Integer, ByVal iColumns As List(Of AxisTuple), ByVal iRowCount As Integer)
            cResult.MaxY += 1
            For x As Integer = 1 To iHeaderColumns
                cResult.Cells.Add(New GridCell With {.X = x, .Y = cResult.MaxY, .CellType = "EMT", .Data = "", .Input = True})
            Next
            For c As Integer = 0 To iColumns.Count - 1
                Dim lCell As New GridCell With {.X = iHeaderColumns + c + 1, .Y = cResult.MaxY, .CellType = "D", .Data = "", .Content = cNewLine, _
                                                .Row = iRowCount + 1, .Column = c + 1, .Eltuid2 = cNoMember, .Input = True, .Valtype = "N"}
                Dim lMember As StructureMember = iColumns(c).Member()
                If lMember IsNot Nothing Then
                    lCell.Eltuid1 = lMember.Name
                    lCell.Kid = iDp.Navigation.Members.IndexOf(lMember) + 1
                    lCell.Decimals = MemberDecimals(lMember)
                End If
                cResult.Cells.Add(lCell)
            Next
        End Sub

    End Class

End Namespace
