' Computes the result of a data provider on the stand-in back-end server: the fact rows that pass
' the query's filters, the data provider's filters and the variable values, aggregated along the
' characteristics and structure members on the rows and columns, laid out as the result grid.

Namespace BackendStandIn

    ''' <summary>
    ''' One position on an axis for one dimension: a characteristic value (or hierarchy node),
    ''' a result, or a structure member.
    ''' </summary>
    Public Class AxisEntry
        Public Dimension As DimensionState
        Public Key As String = ""
        Public Text As String = ""
        Public IsResult As Boolean
        ''' <summary>
        ''' Keys this entry stands for: the value itself, or the leaves under a hierarchy node;
        ''' Nothing for a result (all keys).
        ''' </summary>
        Public Keys As HashSet(Of String)
        Public Member As StructureMember
        Public Level As Integer
        Public NodeIobjnm As String = ""
        Public DrillState As String = ""
        ''' <summary>
        ''' An empty position below a result of an outer dimension.
        ''' </summary>
        Public IsEmpty As Boolean
    End Class

    Public Class AxisTuple
        Public Entries As New List(Of AxisEntry)

        Public Function Member() As StructureMember
            For Each lEntry As AxisEntry In Entries
                If lEntry.Member IsNot Nothing Then Return lEntry.Member
            Next
            Return Nothing
        End Function

        Public Function IsResult() As Boolean
            For Each lEntry As AxisEntry In Entries
                If lEntry.IsResult Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The fact rows this position stands for: those with the keys of its characteristics.
        ''' </summary>
        Public Function Facts(ByVal iFacts As List(Of FactRow)) As List(Of FactRow)
            Dim lFacts As List(Of FactRow) = iFacts
            For Each lEntry As AxisEntry In Entries
                If lEntry.Keys IsNot Nothing AndAlso Not lEntry.Dimension.IsStructure Then
                    Dim lKeys As HashSet(Of String) = lEntry.Keys
                    Dim lName As String = lEntry.Dimension.Name
                    lFacts = lFacts.FindAll(Function(f) lKeys.Contains(f.Key(lName)))
                End If
            Next
            Return lFacts
        End Function
    End Class

    ''' <summary>
    ''' One step of a formula: operator and two operands, each a structure member (ELEMENT), a
    ''' number (CONSTANT), another step (FORMULA) or nothing (NULL).
    ''' </summary>
    Public Class FormulaStep
        Public Number As Integer
        Public [Operator] As String
        Public Operand1 As String = ""
        Public Type1 As String = ""
        Public Operand2 As String = ""
        Public Type2 As String = ""
    End Class

    Partial Public Class BackendServer

        Friend Const cOverallResult As String = "Overall Result"
        Friend Const cResult As String = "Result"

        ''' <summary>
        ''' The fact rows the data provider reads: those of its InfoProvider with the session's
        ''' unsaved planning values, restricted by the query's fixed filters, the variable values
        ''' and the filters of the data provider; none on the characteristic iUnrestricted.
        ''' </summary>
        Friend Function SelectFacts(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, Optional ByVal iUnrestricted As String = "") As List(Of FactRow)
            Dim lResult As New List(Of FactRow)
            Dim lRestrictions As New Dictionary(Of String, List(Of List(Of Selection)))
            Dim lAdd As Action(Of String, List(Of Selection)) = Sub(iCha, iSelections)
                                                                     If Not lRestrictions.ContainsKey(iCha) Then lRestrictions(iCha) = New List(Of List(Of Selection))
                                                                     lRestrictions(iCha).Add(iSelections)
                                                                 End Sub
            For Each lFilter As KeyValuePair(Of String, String) In iDp.Query.Filters
                lAdd(lFilter.Key, New List(Of Selection)(New Selection() {New Selection With {.Low = lFilter.Value}}))
            Next
            For Each lVariable As QueryVariable In iDp.Query.Variables
                Dim lValues As List(Of Selection) = Nothing
                If iWorkbook.VariableValues.TryGetValue(lVariable.Name, lValues) AndAlso lValues.Count > 0 Then
                    lAdd(lVariable.Characteristic, lValues)
                End If
            Next
            For Each lDimension As DimensionState In iDp.Navigation.Dimensions.Values
                If Not lDimension.IsStructure AndAlso lDimension.Filters.Count > 0 Then
                    lAdd(lDimension.Name, ExpandNodes(lDimension, lDimension.Filters))
                End If
            Next
            For Each lFact As FactRow In Facts(iDp.Query.InfoProvider)
                Dim lPasses As Boolean = True
                For Each lEntry As KeyValuePair(Of String, List(Of List(Of Selection))) In lRestrictions
                    If lEntry.Key = iUnrestricted Then Continue For
                    For Each lSelections As List(Of Selection) In lEntry.Value
                        If Not Selection.Passes(lSelections, lFact.Key(lEntry.Key)) Then lPasses = False
                    Next
                Next
                If lPasses Then lResult.Add(lFact)
            Next
            Return lResult
        End Function

        ''' <summary>
        ''' A filter on a hierarchy node stands for the values below it.
        ''' </summary>
        Private Function ExpandNodes(ByVal iDimension As DimensionState, ByVal iSelections As List(Of Selection)) As List(Of Selection)
            Dim lCha As Characteristic = Model.Characteristics(iDimension.Name)
            Dim lResult As New List(Of Selection)
            For Each lSelection As Selection In iSelections
                Dim lNode As HierarchyNode = Nothing
                For Each lHierarchy As Hierarchy In lCha.Hierarchies
                    If lNode Is Nothing Then lNode = lHierarchy.Root.Find(lSelection.Low)
                Next
                If lNode IsNot Nothing AndAlso Not lNode.IsLeaf AndAlso lSelection.Opt = "EQ" Then
                    For Each lLeaf As String In lNode.Leaves()
                        lResult.Add(New Selection With {.Sign = lSelection.Sign, .Low = lLeaf})
                    Next
                Else
                    lResult.Add(lSelection)
                End If
            Next
            Return lResult
        End Function

        ''' <summary>
        ''' The positions of an axis: every combination of the members of its dimensions that
        ''' has fact rows, with a result after the members of each dimension but the last (before
        ''' them when the results come first).
        ''' </summary>
        Friend Function BuildTuples(ByVal iDp As DataProviderState, ByVal iAxis As List(Of DimensionState), ByVal iFacts As List(Of FactRow)) As List(Of AxisTuple)
            Dim lTuples As New List(Of AxisTuple)
            If iAxis.Count = 0 Then
                lTuples.Add(New AxisTuple)
                Return lTuples
            End If
            Expand(iDp, iAxis, 0, iFacts, New List(Of AxisEntry), lTuples)
            Dim lFirst As DimensionState = iAxis(0)
            If Not lFirst.IsStructure AndAlso ShowsResult(lFirst, Nothing) Then
                Dim lTotal As New AxisTuple
                lTotal.Entries.Add(New AxisEntry With {.Dimension = lFirst, .IsResult = True, .Text = cOverallResult})
                For i As Integer = 1 To iAxis.Count - 1
                    lTotal.Entries.Add(New AxisEntry With {.Dimension = iAxis(i), .IsEmpty = True})
                Next
                ' A structure further in keeps its members on the result.
                lTuples.InsertRange(If(ResultsFirst(iDp, lFirst.Axis), 0, lTuples.Count), WithMembers(iDp, iAxis, lTotal))
            End If
            Return lTuples
        End Function

        Private Function WithMembers(ByVal iDp As DataProviderState, ByVal iAxis As List(Of DimensionState), ByVal iTuple As AxisTuple) As List(Of AxisTuple)
            Dim lResult As New List(Of AxisTuple)
            lResult.Add(iTuple)
            For i As Integer = 0 To iAxis.Count - 1
                If iAxis(i).IsStructure AndAlso iTuple.Entries(i).IsEmpty Then
                    Dim lExpanded As New List(Of AxisTuple)
                    For Each lTuple As AxisTuple In lResult
                        For Each lMember As StructureMember In VisibleMembers(iDp)
                            Dim lCopy As New AxisTuple
                            lCopy.Entries.AddRange(lTuple.Entries)
                            lCopy.Entries(i) = MemberEntry(iAxis(i), lMember)
                            lExpanded.Add(lCopy)
                        Next
                    Next
                    lResult = lExpanded
                End If
            Next
            Return lResult
        End Function

        Private Shared Function ShowsResult(ByVal iDimension As DimensionState, ByVal iMembers As List(Of AxisEntry)) As Boolean
            Select Case iDimension.Suppression
                Case "U" : Return False
                Case "C" : Return iMembers Is Nothing OrElse iMembers.Count > 1
                Case Else : Return True
            End Select
        End Function

        Private Sub Expand(ByVal iDp As DataProviderState, ByVal iAxis As List(Of DimensionState), ByVal iIndex As Integer, ByVal iFacts As List(Of FactRow), ByVal iPrefix As List(Of AxisEntry), ByVal cTuples As List(Of AxisTuple))
            Dim lDimension As DimensionState = iAxis(iIndex)
            Dim lMembers As List(Of AxisEntry) = Members(iDp, lDimension, iFacts)
            For Each lEntry As AxisEntry In lMembers
                Dim lFacts As List(Of FactRow) = If(lEntry.Keys Is Nothing, iFacts, iFacts.FindAll(Function(f) lEntry.Keys.Contains(f.Key(lDimension.Name))))
                Dim lPrefix As New List(Of AxisEntry)(iPrefix)
                lPrefix.Add(lEntry)
                If iIndex = iAxis.Count - 1 Then
                    Dim lTuple As New AxisTuple
                    lTuple.Entries.AddRange(lPrefix)
                    cTuples.Add(lTuple)
                Else
                    Dim lStart As Integer = cTuples.Count
                    Expand(iDp, iAxis, iIndex + 1, lFacts, lPrefix, cTuples)
                    Dim lNext As DimensionState = iAxis(iIndex + 1)
                    If Not lNext.IsStructure AndAlso ShowsResult(lNext, Members(iDp, lNext, lFacts)) Then
                        Dim lSubtotal As New AxisTuple
                        lSubtotal.Entries.AddRange(lPrefix)
                        lSubtotal.Entries.Add(New AxisEntry With {.Dimension = lNext, .IsResult = True, .Text = cResult})
                        For i As Integer = iIndex + 2 To iAxis.Count - 1
                            lSubtotal.Entries.Add(New AxisEntry With {.Dimension = iAxis(i), .IsEmpty = True})
                        Next
                        cTuples.InsertRange(If(ResultsFirst(iDp, lDimension.Axis), lStart, cTuples.Count), WithMembers(iDp, iAxis, lSubtotal))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' True when the results of the axis (Y rows, X columns) come before the members they sum
        ''' up: at the top or on the left (query property 0000000104, see SetProperties).
        ''' </summary>
        Private Shared Function ResultsFirst(ByVal iDp As DataProviderState, ByVal iAxis As String) As Boolean
            Dim lCode As String = Nothing
            iDp.Navigation.Properties.TryGetValue("0000000104", lCode)
            Return If(iAxis = "Y", lCode = "2" OrElse lCode = "4", lCode = "2" OrElse lCode = "3")
        End Function

        Friend Function VisibleMembers(ByVal iDp As DataProviderState) As List(Of StructureMember)
            Return iDp.Navigation.Members.FindAll(Function(m) Not m.Hidden)
        End Function

        Private Shared Function MemberEntry(ByVal iDimension As DimensionState, ByVal iMember As StructureMember) As AxisEntry
            Return New AxisEntry With {.Dimension = iDimension, .Key = iMember.Name, .Text = iMember.Text, .Member = iMember}
        End Function

        ''' <summary>
        ''' The members of a dimension shown for the given fact rows, in display order.
        ''' </summary>
        Friend Function Members(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState, ByVal iFacts As List(Of FactRow)) As List(Of AxisEntry)
            Dim lResult As New List(Of AxisEntry)
            If iDimension.IsStructure Then
                For Each lMember As StructureMember In VisibleMembers(iDp)
                    lResult.Add(MemberEntry(iDimension, lMember))
                Next
                Return lResult
            End If
            Dim lCha As Characteristic = Model.Characteristics(iDimension.Name)
            Dim lBooked As New HashSet(Of String)
            For Each lFact As FactRow In iFacts
                lBooked.Add(lFact.Key(iDimension.Name))
            Next
            ' Result access by master data shows the values without data too.
            If iDimension.ResultAccess = "2" Then lBooked.UnionWith(lCha.Keys)
            Dim lHierarchy As Hierarchy = lCha.FindHierarchy(iDimension.HierarchyName)
            If iDimension.HierarchyActive AndAlso lHierarchy IsNot Nothing Then
                AddNodes(iDimension, lHierarchy.Root, lBooked, lResult)
                Return lResult
            End If
            For Each lKey As String In lBooked
                lResult.Add(New AxisEntry With {.Dimension = iDimension, .Key = lKey, .Text = lCha.TextOf(lKey), .Keys = New HashSet(Of String)(New String() {lKey}), .NodeIobjnm = iDimension.Name})
            Next
            SortEntries(iDp, iDimension, lResult, iFacts)
            Return lResult
        End Function

        Private Sub AddNodes(ByVal iDimension As DimensionState, ByVal iNode As HierarchyNode, ByVal iBooked As HashSet(Of String), ByVal cResult As List(Of AxisEntry))
            Dim lLeaves As New HashSet(Of String)(iNode.Leaves())
            lLeaves.IntersectWith(iBooked)
            If lLeaves.Count = 0 Then Return
            Dim lOpen As Boolean = IsOpen(iDimension, iNode)
            Dim lEntry As New AxisEntry With {.Dimension = iDimension, .Key = iNode.Name, .Text = iNode.Text, .Keys = lLeaves, .Level = iNode.Level, _
                                              .NodeIobjnm = If(iNode.IsLeaf, iDimension.Name, "0HIER_NODE")}
            If Not iNode.IsLeaf Then lEntry.DrillState = If(lOpen, "E", "C")
            cResult.Add(lEntry)
            If lOpen Then
                For Each lChild As HierarchyNode In iNode.Children
                    AddNodes(iDimension, lChild, iBooked, cResult)
                Next
            End If
        End Sub

        ''' <summary>
        ''' A node shows its children when it lies above the drill level, unless it was closed,
        ''' or when it was opened by hand.
        ''' </summary>
        Friend Shared Function IsOpen(ByVal iDimension As DimensionState, ByVal iNode As HierarchyNode) As Boolean
            If iNode.IsLeaf Then Return False
            If iDimension.Expanded.Contains(iNode.Name) Then Return True
            If iDimension.Collapsed.Contains(iNode.Name) Then Return False
            Return iNode.Level + 1 < iDimension.DrillLevel
        End Function

        Private Sub SortEntries(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState, ByVal cEntries As List(Of AxisEntry), ByVal iFacts As List(Of FactRow))
            Dim lComparison As Comparison(Of AxisEntry)
            Dim lNav As NavigationState = iDp.Navigation
            Dim lValueMember As StructureMember = Nothing
            If iDimension.SortType = "W" Then lValueMember = lNav.Member(iDimension.SortObject)
            If lValueMember Is Nothing AndAlso lNav.ValueSortMember <> "" AndAlso iDimension.Axis <> "" Then lValueMember = lNav.Member(lNav.ValueSortMember)
            If lValueMember IsNot Nothing Then
                Dim lValues As New Dictionary(Of String, Decimal)
                For Each lEntry As AxisEntry In cEntries
                    Dim lKey As String = lEntry.Key
                    lValues(lKey) = Evaluate(iDp, lValueMember, iFacts.FindAll(Function(f) f.Key(iDimension.Name) = lKey))
                Next
                lComparison = Function(a, b) lValues(a.Key).CompareTo(lValues(b.Key))
            ElseIf iDimension.SortType = "T" Then
                lComparison = Function(a, b) String.Compare(a.Text, b.Text, StringComparison.Ordinal)
            Else
                lComparison = Function(a, b) String.CompareOrdinal(a.Key, b.Key)
            End If
            cEntries.Sort(lComparison)
            Dim lDescending As Boolean = If(lValueMember IsNot Nothing AndAlso iDimension.SortType <> "W", lNav.ValueSortDirection, iDimension.SortDirection) = "D"
            If lDescending Then cEntries.Reverse()
        End Sub

        ''' <summary>
        ''' The value of a structure member over fact rows: the sum of its key figure, or its
        ''' formula of other members.
        ''' </summary>
        Friend Function Evaluate(ByVal iDp As DataProviderState, ByVal iMember As StructureMember, ByVal iFacts As List(Of FactRow)) As Decimal
            If iMember.Steps IsNot Nothing AndAlso iMember.Steps.Count > 0 Then
                Return EvaluateStep(iDp, iMember.Steps, 1, iFacts, 0)
            End If
            Dim lSum As Decimal = 0D
            For Each lFact As FactRow In iFacts
                lSum += lFact.Value(iMember.KeyFigure)
            Next
            Return lSum * ConversionRate(iDp, iMember.KeyFigure)
        End Function

        Private Function EvaluateStep(ByVal iDp As DataProviderState, ByVal iSteps As List(Of FormulaStep), ByVal iNumber As Integer, ByVal iFacts As List(Of FactRow), ByVal iDepth As Integer) As Decimal
            If iDepth > 50 Then Throw New BackendException("The formula refers to itself.")
            Dim lStep As FormulaStep = iSteps.Find(Function(s) s.Number = iNumber)
            If lStep Is Nothing Then Throw New BackendException("The formula has no step " & iNumber.ToString(CultureInfo.InvariantCulture) & ".")
            Dim lOperand As Func(Of String, String, Decimal) = Function(iValue, iType)
                                                                  Select Case iType
                                                                      Case "ELEMENT"
                                                                          Dim lMember As StructureMember = iDp.Navigation.Member(iValue)
                                                                          If lMember Is Nothing Then Throw New BackendException("Unknown member " & iValue)
                                                                          Return Evaluate(iDp, lMember, iFacts)
                                                                      Case "CONSTANT"
                                                                          Return Decimal.Parse(iValue, NumberStyles.Float, CultureInfo.InvariantCulture)
                                                                      Case "FORMULA"
                                                                          Return EvaluateStep(iDp, iSteps, Integer.Parse(iValue, CultureInfo.InvariantCulture), iFacts, iDepth + 1)
                                                                      Case Else
                                                                          Return 0D
                                                                  End Select
                                                              End Function
            If lStep.Operator = "NOERR" Then
                Try
                    Return lOperand(lStep.Operand1, lStep.Type1)
                Catch ex As BackendException
                    Return 0D
                End Try
            End If
            Dim a As Decimal = lOperand(lStep.Operand1, lStep.Type1)
            Select Case lStep.Operator
                Case "=" : Return a
                Case "ABS" : Return Math.Abs(a)
                Case "SQRT" : Return CDec(Math.Sqrt(CDbl(a)))
                Case "EXP" : Return CDec(Math.Exp(CDbl(a)))
                Case "LOG" : Return If(a > 0D, CDec(Math.Log(CDbl(a))), 0D)
                Case "LOG10" : Return If(a > 0D, CDec(Math.Log10(CDbl(a))), 0D)
                Case "NODIM" : Return a
                Case "CEIL" : Return Math.Ceiling(a)
                Case "FLOOR" : Return Math.Floor(a)
                Case "TRUNC" : Return Math.Truncate(a)
                Case "FRAC" : Return a - Math.Truncate(a)
                Case "SIGN" : Return Math.Sign(a)
                Case "MAX0" : Return Math.Max(a, 0D)
                Case "MIN0" : Return Math.Min(a, 0D)
                Case "SIN" : Return CDec(Math.Sin(CDbl(a)))
                Case "COS" : Return CDec(Math.Cos(CDbl(a)))
                Case "TAN" : Return CDec(Math.Tan(CDbl(a)))
                Case "SINH" : Return CDec(Math.Sinh(CDbl(a)))
                Case "COSH" : Return CDec(Math.Cosh(CDbl(a)))
                Case "TANH" : Return CDec(Math.Tanh(CDbl(a)))
                Case "ASIN" : Return CDec(Math.Asin(Math.Max(-1.0, Math.Min(1.0, CDbl(a)))))
                Case "ACOS" : Return CDec(Math.Acos(Math.Max(-1.0, Math.Min(1.0, CDbl(a)))))
                Case "ATAN" : Return CDec(Math.Atan(CDbl(a)))
                ' A division by zero already gives 0 here, so NDIV0 passes its operand on; DATE
                ' and TIME only change how the value is shown.
                Case "NDIV0", "DATE", "TIME" : Return a
            End Select
            Dim b As Decimal = lOperand(lStep.Operand2, lStep.Type2)
            Select Case lStep.Operator
                Case "+" : Return a + b
                Case "-" : Return a - b
                Case "*" : Return a * b
                Case "/" : Return If(b = 0D, 0D, a / b)
                Case "**" : Return CDec(Math.Pow(CDbl(a), CDbl(b)))
                Case Else : Throw New BackendException("Unknown operator " & lStep.Operator)
            End Select
        End Function

        ''' <summary>
        ''' The rows of the data provider as the result grid.
        ''' </summary>
        Friend Function ComputeResult(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState) As ResultSet
            Dim lResult As New ResultSet
            Dim lNav As NavigationState = iDp.Navigation
            Dim lFacts As List(Of FactRow) = SelectFacts(iWorkbook, iDp)
            Dim lRowAxis As List(Of DimensionState) = lNav.AxisDimensions("Y")
            Dim lColumnAxis As List(Of DimensionState) = lNav.AxisDimensions("X")
            Dim lRows As List(Of AxisTuple) = BuildTuples(iDp, lRowAxis, lFacts)
            Dim lColumns As List(Of AxisTuple) = BuildTuples(iDp, lColumnAxis, lFacts)
            lRows = ApplyConditions(iDp, lRowAxis, lRows, lFacts)
            lColumns = ApplyConditions(iDp, lColumnAxis, lColumns, lFacts)
            lRows = SuppressZeros(iDp, lRows, lColumns, lFacts, True)
            lColumns = SuppressZeros(iDp, lColumns, lRows, lFacts, False)

            ' Header columns: one per characteristic on the rows (two for key and text), one per
            ' structure. Header rows: one per dimension on the columns, at least one.
            Dim lHeaderColumns As New List(Of KeyValuePair(Of Integer, String))
            For i As Integer = 0 To lRowAxis.Count - 1
                For Each lPart As String In WithAttributeParts(lRowAxis(i), Parts(lRowAxis(i)))
                    lHeaderColumns.Add(New KeyValuePair(Of Integer, String)(i, lPart))
                Next
            Next
            ' With the scaling factors displayed (query property 0000000101) a row of them
            ' follows, above the first data row.
            Dim lHeaderRows As Integer = Math.Max(1, lColumnAxis.Count)
            Dim lScalingRows As Integer = If(PropertyFlag(iDp, "0000000101") = "X", 1, 0)
            Dim lFirstX As Integer = lHeaderColumns.Count + 1
            Dim lFirstY As Integer = lHeaderRows + lScalingRows + 1
            lResult.MaxX = lHeaderColumns.Count + lColumns.Count
            lResult.MaxY = lFirstY - 1 + lRows.Count

            ' Corner: empty cells, the captions of the row characteristics in the last header row.
            For y As Integer = 1 To lHeaderRows
                For x As Integer = 1 To lHeaderColumns.Count
                    Dim lCell As New GridCell With {.X = x, .Y = y, .CellType = "EMT", .Data = ""}
                    If y = lHeaderRows Then
                        Dim lDimension As DimensionState = lRowAxis(lHeaderColumns(x - 1).Key)
                        lCell.CellType = If(lHeaderColumns(x - 1).Value = "K", "HK", "HT")
                        lCell.Data = DimensionText(iDp, lDimension)
                        lCell.Iobjnm = lDimension.Name
                        lCell.ChavlExt = ""
                        If lHeaderColumns(x - 1).Value.StartsWith("A") Then AttributeCaption(lDimension, lHeaderColumns(x - 1).Value.Substring(1), lCell)
                    End If
                    lResult.Cells.Add(lCell)
                Next
            Next
            ' Column headers.
            For c As Integer = 0 To lColumns.Count - 1
                For y As Integer = 1 To lHeaderRows
                    If lColumnAxis.Count = 0 Then
                        lResult.Cells.Add(New GridCell With {.X = lFirstX + c, .Y = y, .CellType = "EMT", .Data = ""})
                    Else
                        lResult.Cells.Add(Repeated(iDp, HeaderCell(lColumns(c).Entries(y - 1), lFirstX + c, y, Parts(lColumnAxis(y - 1))(0)), lColumns, c, y - 1))
                    End If
                Next
            Next
            For x As Integer = 1 To lResult.MaxX * lScalingRows
                Dim lMember As StructureMember = If(x < lFirstX, Nothing, lColumns(x - lFirstX).Member())
                Dim lScaling As Integer = If(lMember Is Nothing, 0, iDp.Navigation.Settings(lMember.Name).Scaling)
                lResult.Cells.Add(New GridCell With {.X = x, .Y = lFirstY - 1, .CellType = "EMT", _
                                                     .Data = If(lScaling > 0, "*" & (10D ^ lScaling).ToString("#,##0", CultureInfo.InvariantCulture), "")})
            Next
            ' Data rows: row headers, then the data cells.
            For r As Integer = 0 To lRows.Count - 1
                Dim lY As Integer = lFirstY + r
                For x As Integer = 1 To lHeaderColumns.Count
                    lResult.Cells.Add(Repeated(iDp, HeaderCell(lRows(r).Entries(lHeaderColumns(x - 1).Key), x, lY, lHeaderColumns(x - 1).Value), lRows, r, lHeaderColumns(x - 1).Key))
                Next
                For c As Integer = 0 To lColumns.Count - 1
                    lResult.Cells.Add(DataCell(iDp, lRows(r), lColumns(c), lFacts, lFirstX + c, lY, r + 1, c + 1))
                Next
            Next
            ApplyCumulation(lResult, lRows, lColumns)
            ApplyExceptions(iDp, lResult, lRows, lColumns, False)
            ApplyListCalculation(iDp, lResult, lRows, lColumns)
            ApplyExceptions(iDp, lResult, lRows, lColumns, True)
            If iDp.InputMode Then AddNewLine(iDp, lResult, lHeaderColumns.Count, lColumns, lRows.Count)
            AddFormats(lResult)
            AddSymbols(lResult)
            AddTextElements(iWorkbook, iDp, lResult)
            lResult.Editable = iDp.InputMode
            Return lResult
        End Function

        ''' <summary>
        ''' The columns a characteristic takes by its presentation: K for the key, T for the text.
        ''' </summary>
        Private Shared Function Parts(ByVal iDimension As DimensionState) As List(Of String)
            If iDimension.IsStructure Then Return New List(Of String)(New String() {"T"})
            Select Case iDimension.Presentation
                Case "0", "E", "F", "G" : Return New List(Of String)(New String() {"K", "T"})
                Case "3", "B", "C", "D" : Return New List(Of String)(New String() {"T", "K"})
                Case "2" : Return New List(Of String)(New String() {"K"})
                Case Else : Return New List(Of String)(New String() {"T"})
            End Select
        End Function

        Private Function DimensionText(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState) As String
            If iDimension.IsStructure Then Return iDp.Query.StructureText
            Return Model.Characteristics(iDimension.Name).Text
        End Function

        Private Function HeaderCell(ByVal iEntry As AxisEntry, ByVal iX As Integer, ByVal iY As Integer, ByVal iPart As String) As GridCell
            If iPart.StartsWith("A") Then Return AttributeCell(iEntry, iX, iY, iPart.Substring(1))
            Dim lCell As New GridCell With {.X = iX, .Y = iY, .Iobjnm = iEntry.Dimension.Name, .Tlevel = Math.Max(0, iEntry.Level)}
            If iEntry.IsEmpty Then
                lCell.CellType = "EMT"
                lCell.Data = ""
                lCell.Iobjnm = Nothing
            ElseIf iEntry.Member IsNot Nothing Then
                lCell.CellType = "S"
                lCell.Data = iEntry.Text
                lCell.ChavlExt = iEntry.Key
            ElseIf iEntry.IsResult Then
                ' The library passes over SUMME cells to find the characteristics of an axis
                ' whose results come first.
                lCell.CellType = "CT"
                lCell.Data = iEntry.Text
                lCell.ChavlExt = "SUMME"
            Else
                lCell.CellType = If(iPart = "K", "CK", "CT")
                lCell.Data = If(iPart = "K", iEntry.Key, iEntry.Text)
                lCell.ChavlExt = iEntry.Key
                lCell.NodeIobjnm = iEntry.NodeIobjnm
                lCell.Drillstate = iEntry.DrillState
            End If
            Return lCell
        End Function

        ''' <summary>
        ''' With repeated keys suppressed (query property 0000000100), the cell of a characteristic
        ''' value shows nothing when the position before it has the same values up to this one.
        ''' </summary>
        Private Shared Function Repeated(ByVal iDp As DataProviderState, ByVal cCell As GridCell, ByVal iTuples As List(Of AxisTuple), ByVal iIndex As Integer, ByVal iEntry As Integer) As GridCell
            If PropertyFlag(iDp, "0000000100") <> "X" OrElse iIndex = 0 OrElse (cCell.CellType <> "CK" AndAlso cCell.CellType <> "CT") Then Return cCell
            For i As Integer = 0 To iEntry
                Dim lEntry As AxisEntry = iTuples(iIndex).Entries(i)
                Dim lBefore As AxisEntry = iTuples(iIndex - 1).Entries(i)
                If lEntry.IsResult OrElse lEntry.IsEmpty OrElse lBefore.IsResult OrElse lBefore.IsEmpty OrElse lEntry.Key <> lBefore.Key Then Return cCell
            Next
            cCell.Data = ""
            Return cCell
        End Function

        ''' <summary>
        ''' Zero suppression (query property 0000000108: X, 2 and 6 active, 4, 1 and 3 on all
        ''' values; for both axes, the columns, the rows): the positions of the axis whose values
        ''' are all 0 go; when active, only their values in the results of the other axis count,
        ''' if it has results. Positions of structure members go only when the suppression applies
        ''' to the structure (0000000120).
        ''' </summary>
        Private Function SuppressZeros(ByVal iDp As DataProviderState, ByVal iTuples As List(Of AxisTuple), ByVal iOthers As List(Of AxisTuple), ByVal iFacts As List(Of FactRow), ByVal iRows As Boolean) As List(Of AxisTuple)
            Dim lCode As String = Nothing
            iDp.Navigation.Properties.TryGetValue("0000000108", lCode)
            If Array.IndexOf(If(iRows, New String() {"X", "6", "4", "3"}, New String() {"X", "2", "4", "1"}), lCode) < 0 Then Return iTuples
            Dim lOthers As List(Of AxisTuple) = iOthers
            If Array.IndexOf(New String() {"X", "2", "6"}, lCode) >= 0 AndAlso iOthers.Exists(Function(o) o.IsResult()) Then lOthers = iOthers.FindAll(Function(o) o.IsResult())
            Return iTuples.FindAll(Function(t) (t.Member() IsNot Nothing AndAlso PropertyFlag(iDp, "0000000120") <> "X") OrElse _
                                       lOthers.Exists(Function(o)
                                                          Dim lCell As GridCell = If(iRows, DataCell(iDp, t, o, iFacts, 0, 0, 0, 0), DataCell(iDp, o, t, iFacts, 0, 0, 0, 0))
                                                          Return lCell.CellType <> "D" OrElse lCell.Value <> 0D
                                                      End Function))
        End Function

        Private Function DataCell(ByVal iDp As DataProviderState, ByVal iRow As AxisTuple, ByVal iColumn As AxisTuple, ByVal iFacts As List(Of FactRow), ByVal iX As Integer, ByVal iY As Integer, ByVal iResultRow As Integer, ByVal iResultColumn As Integer) As GridCell
            Dim lFacts As List(Of FactRow) = iColumn.Facts(iRow.Facts(iFacts))
            Dim lMember As StructureMember = If(iRow.Member(), iColumn.Member())
            Dim lCell As New GridCell With {.X = iX, .Y = iY, .CellType = "D", .Row = iResultRow, .Column = iResultColumn, .Content = "", .Eltuid2 = cNoMember}
            If lMember IsNot Nothing Then
                lCell.Eltuid1 = lMember.Name
                lCell.Kid = iDp.Navigation.Members.IndexOf(lMember) + 1
                Dim lSettings As CellSettings = iDp.Navigation.Settings(lMember.Name)
                lCell.Decimals = If(lSettings.Decimals >= 0, lSettings.Decimals, MemberDecimals(lMember))
                Try
                    lCell.Value = Math.Round(Evaluate(iDp, lMember, lFacts) / CDec(10 ^ Math.Max(lSettings.Scaling, 0)), Math.Max(lCell.Decimals, 0))
                Catch ex As BackendException
                    lCell.CellType = "E"
                    lCell.Data = ex.Message
                End Try
                lCell.Input = iDp.InputMode AndAlso lMember.KeyFigure <> "" AndAlso Not iRow.IsResult() AndAlso Not iColumn.IsResult() AndAlso _
                              Not iRow.Entries.Exists(Function(e) e.NodeIobjnm = "0HIER_NODE") AndAlso Not iColumn.Entries.Exists(Function(e) e.NodeIobjnm = "0HIER_NODE")
                lCell.Valtype = "N"
            End If
            Return lCell
        End Function

        Private Function MemberDecimals(ByVal iMember As StructureMember) As Integer
            Dim lKeyFigure As KeyFigure = Nothing
            If iMember.KeyFigure <> "" AndAlso Model.KeyFigures.TryGetValue(iMember.KeyFigure, lKeyFigure) Then Return lKeyFigure.Decimals
            Return 2
        End Function

        ''' <summary>
        ''' A number format for the data cells of each structure member, and a format
        ''' ALERTLEVEL_01 to ALERTLEVEL_09 for each data cell an exception marks: the library
        ''' hands formats on to the host (Result.Formats) but reads no alert level from the grid.
        ''' </summary>
        Private Sub AddFormats(ByVal cResult As ResultSet)
            For Each lCell As GridCell In cResult.Cells
                If lCell.CellType = "D" Then
                    Dim lFormat As String = If(lCell.Decimals > 0, "#,##0." & New String("0"c, lCell.Decimals), "#,##0")
                    cResult.Ranges.Add(New ResultRange With {.X1 = lCell.X, .Y1 = lCell.Y, .X2 = lCell.X, .Y2 = lCell.Y, .Content = "DATA", .VbFormat = lFormat})
                    If lCell.AlertLevel <> "" Then
                        cResult.Ranges.Add(New ResultRange With {.X1 = lCell.X, .Y1 = lCell.Y, .X2 = lCell.X, .Y2 = lCell.Y, .Content = "ALERTLEVEL_" & lCell.AlertLevel, .VbFormat = lFormat})
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The symbols of the open and closed hierarchy nodes.
        ''' </summary>
        Private Sub AddSymbols(ByVal cResult As ResultSet)
            For Each lCell As GridCell In cResult.Cells
                If lCell.Drillstate = "E" OrElse lCell.Drillstate = "C" Then
                    cResult.Symbols.Add(New ResultSymbol With {.X = lCell.X, .Y = lCell.Y, .Type = lCell.Drillstate, .Axis = "Y", .NodePosit = "", _
                                                               .Tlevel = lCell.Tlevel.ToString(CultureInfo.InvariantCulture), .TxtId = lCell.Iobjnm, _
                                                               .TxtIndex = lCell.ChavlExt, .IconShift = "", .Url = ""})
                End If
            Next
        End Sub

        ''' <summary>
        ''' Constants of the query, its fixed filters and the filters of its characteristics.
        ''' </summary>
        Private Sub AddTextElements(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, ByVal cResult As ResultSet)
            Dim lProvider As InfoProvider = Model.InfoProviders(iDp.Query.InfoProvider)
            cResult.TextElements.Add(New ResultTextElement With {.Type = "C", .Name = "REPTXTLG", .Caption = "Query", .Value = iDp.Query.Text})
            cResult.TextElements.Add(New ResultTextElement With {.Type = "C", .Name = "AUTHOR", .Caption = "Author", .Value = iDp.Query.Author})
            cResult.TextElements.Add(New ResultTextElement With {.Type = "C", .Name = "INFOCUBE", .Caption = "InfoProvider", .Value = lProvider.Text})
            cResult.TextElements.Add(New ResultTextElement With {.Type = "C", .Name = "ROLLUPTIME", .Caption = "Last Refreshed", _
                                                                 .Value = iDp.LastRefreshed.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)})
            For Each lFilter As KeyValuePair(Of String, String) In iDp.Query.Filters
                Dim lCha As Characteristic = Model.Characteristics(lFilter.Key)
                cResult.TextElements.Add(New ResultTextElement With {.Type = "F", .Name = "FILTER_" & lFilter.Key, .Caption = lCha.Text, .Value = NodeOrValueText(lCha, lFilter.Value)})
            Next
            For Each lDimension As DimensionState In iDp.Navigation.Dimensions.Values
                If Not lDimension.IsStructure AndAlso lDimension.Filters.Count > 0 Then
                    Dim lCha As Characteristic = Model.Characteristics(lDimension.Name)
                    Dim lTexts As New List(Of String)
                    For Each lSelection As Selection In lDimension.Filters
                        lTexts.Add(If(lSelection.Sign = "E", "]", "") & NodeOrValueText(lCha, lSelection.Low) & _
                                   If(lSelection.High <> "", " - " & NodeOrValueText(lCha, lSelection.High), "") & If(lSelection.Sign = "E", "[", ""))
                    Next
                    cResult.TextElements.Add(New ResultTextElement With {.Type = "F", .Name = "FILTER_" & lDimension.Name, .Caption = lCha.Text, .Value = String.Join(", ", lTexts)})
                End If
            Next
            For Each lVariable As QueryVariable In iDp.Query.Variables
                Dim lValues As List(Of Selection) = Nothing
                If iWorkbook.VariableValues.TryGetValue(lVariable.Name, lValues) Then
                    Dim lTexts As New List(Of String)
                    For Each lSelection As Selection In lValues
                        lTexts.Add(lSelection.Low)
                    Next
                    cResult.TextElements.Add(New ResultTextElement With {.Type = "V", .Name = lVariable.Name, .Caption = lVariable.Text, .Value = String.Join(", ", lTexts)})
                End If
            Next
        End Sub

        ''' <summary>
        ''' Active conditions keep on an axis only the members of the characteristic they name
        ''' (for all characteristics, or along the rows or columns: the innermost one) that meet
        ''' every term on the fact rows of their position up to that characteristic; a member that
        ''' fails goes with all positions below it. Results whose group keeps no detail go too;
        ''' the overall result stays.
        ''' </summary>
        Private Function ApplyConditions(ByVal iDp As DataProviderState, ByVal iAxis As List(Of DimensionState), ByVal iTuples As List(Of AxisTuple), ByVal iFacts As List(Of FactRow)) As List(Of AxisTuple)
            Dim lResult As List(Of AxisTuple) = iTuples
            Dim lInner As Integer = iAxis.FindLastIndex(Function(d) Not d.IsStructure)
            For Each lCondition As Definition In iDp.Navigation.Definitions.FindAll(Function(d) d.Kind = "1" AndAlso d.Active)
                For k As Integer = 0 To iAxis.Count - 1
                    If Not ConditionCovers(lCondition, iAxis(k)) OrElse (k <> lInner AndAlso Not lCondition.Characteristics.Contains(iAxis(k).Name)) Then Continue For
                    Dim lLevel As Integer = k
                    ' The members at this level with their fact rows, by their siblings: the
                    ' members of the same level after the same position.
                    Dim lFacts As New Dictionary(Of AxisEntry, List(Of FactRow))
                    Dim lSiblings As New Dictionary(Of Tuple(Of AxisEntry, Integer), List(Of AxisEntry))
                    For Each lTuple As AxisTuple In lResult
                        Dim lEntry As AxisEntry = lTuple.Entries(k)
                        If lEntry.IsResult OrElse lEntry.IsEmpty OrElse lFacts.ContainsKey(lEntry) Then Continue For
                        lFacts(lEntry) = New AxisTuple With {.Entries = lTuple.Entries.GetRange(0, k + 1)}.Facts(iFacts)
                        Dim lKey As Tuple(Of AxisEntry, Integer) = Tuple.Create(If(k > 0, lTuple.Entries(k - 1), Nothing), lEntry.Level)
                        If Not lSiblings.ContainsKey(lKey) Then lSiblings(lKey) = New List(Of AxisEntry)
                        lSiblings(lKey).Add(lEntry)
                    Next
                    Dim lDropped As New HashSet(Of AxisEntry)
                    For Each lGroup As List(Of AxisEntry) In lSiblings.Values
                        For Each lTerm As DefinitionTerm In lCondition.Terms
                            Dim lMember As StructureMember = iDp.Navigation.Member(lTerm.Member)
                            If lMember Is Nothing Then Continue For
                            Dim lValues As New List(Of KeyValuePair(Of AxisEntry, Decimal))
                            For Each lEntry As AxisEntry In lGroup
                                lValues.Add(New KeyValuePair(Of AxisEntry, Decimal)(lEntry, Evaluate(iDp, lMember, lFacts(lEntry))))
                            Next
                            Dim lKept As HashSet(Of AxisEntry) = Kept(lValues, lTerm)
                            lDropped.UnionWith(lGroup.FindAll(Function(e) Not lKept.Contains(e)))
                        Next
                    Next
                    lResult = lResult.FindAll(Function(t) Not lDropped.Contains(t.Entries(lLevel)))
                Next
            Next
            If lResult Is iTuples Then Return lResult
            Dim lLeft As List(Of AxisTuple) = lResult
            Return lResult.FindAll(Function(t)
                                       Dim j As Integer = t.Entries.FindIndex(Function(e) e.IsResult)
                                       Return j < 1 OrElse lLeft.Exists(Function(d) Not d.IsResult() AndAlso d.Entries(j - 1) Is t.Entries(j - 1))
                                   End Function)
        End Function

        ''' <summary>
        ''' The siblings that meet a term of a condition: those whose value meets its operator,
        ''' or for a ranking those with the highest (TC, TP, TS) or lowest (BC, BP, BS) values,
        ''' the first N (TC, BC) or as many as it takes for their sum to reach the percentage of
        ''' the siblings' total (TP, BP) or the sum (TS, BS) the term gives.
        ''' </summary>
        Private Shared Function Kept(ByVal iValues As List(Of KeyValuePair(Of AxisEntry, Decimal)), ByVal iTerm As DefinitionTerm) As HashSet(Of AxisEntry)
            Dim lKept As New HashSet(Of AxisEntry)
            Select Case iTerm.Opt
                Case "TC", "BC", "TP", "BP", "TS", "BS"
                    Dim lLimit As Decimal
                    Decimal.TryParse(iTerm.Low, NumberStyles.Float, CultureInfo.InvariantCulture, lLimit)
                    If iTerm.Opt(1) = "P"c Then lLimit = iValues.Sum(Function(v) v.Value) * lLimit / 100D
                    Dim lSum As Decimal = 0D
                    For Each lValue As KeyValuePair(Of AxisEntry, Decimal) In If(iTerm.Opt(0) = "T"c, iValues.OrderByDescending(Function(v) v.Value), iValues.OrderBy(Function(v) v.Value))
                        If If(iTerm.Opt(1) = "C"c, lKept.Count >= lLimit, lSum >= lLimit) Then Exit For
                        lKept.Add(lValue.Key)
                        lSum += lValue.Value
                    Next
                Case Else
                    For Each lValue As KeyValuePair(Of AxisEntry, Decimal) In iValues
                        If Meets(lValue.Value, iTerm.Opt, iTerm.Low, iTerm.High) Then lKept.Add(lValue.Key)
                    Next
            End Select
            Return lKept
        End Function

        ''' <summary>
        ''' The list calculation of each structure member (SET_LIST_CALCULATION) on its data
        ''' cells, along the rows (scope 3, 1), the columns (4, 2) or both (X, ""): the results
        ''' as the function of the detail values of their group the LAGGR code gives
        ''' (ValueCalculation, see CalculateResult); then, along the rows or, without a
        ''' characteristic there, the columns, the single values of the details and, with scope
        ''' "", 1 and 2, of the results too by the PLEVEL code (ResultCalculation): C the share in
        ''' percent of the siblings' total, G of all details' total, S the rank (1 for the
        ''' highest, equal values share a rank), O the olympic rank (the next rank after a tie is
        ''' skipped), other codes leave the values; and, when cumulated, each value plus those of
        ''' its siblings before it.
        ''' </summary>
        Private Sub ApplyListCalculation(ByVal iDp As DataProviderState, ByVal cResult As ResultSet, ByVal iRows As List(Of AxisTuple), ByVal iColumns As List(Of AxisTuple))
            For Each lSettings As KeyValuePair(Of String, CellSettings) In iDp.Navigation.MemberSettings
                Dim lCalc As CellSettings = lSettings.Value
                If lCalc.ValueCalculation = "00" AndAlso lCalc.ResultCalculation = "" AndAlso Not lCalc.Cumulated Then Continue For
                Dim lWithResults As Boolean = Array.IndexOf(New String() {"", "1", "2"}, lCalc.ListCalculationScope) >= 0
                Dim lSingleDone As Boolean = False
                For Each lAlongRows As Boolean In New Boolean() {True, False}
                    If Array.IndexOf(If(lAlongRows, New String() {"X", "", "3", "1"}, New String() {"X", "", "4", "2"}), lCalc.ListCalculationScope) < 0 Then Continue For
                    Dim lTuples As List(Of AxisTuple) = If(lAlongRows, iRows, iColumns)
                    Dim lInner As Integer = If(lTuples.Count = 0, -1, lTuples(0).Entries.FindLastIndex(Function(e) Not e.Dimension.IsStructure))
                    If lInner < 0 Then Continue For
                    ' The level of each position (its result's level, or the innermost for a
                    ' detail) and its siblings: the positions that differ at that level only.
                    Dim lLevels(lTuples.Count - 1) As Integer
                    Dim lGroups(lTuples.Count - 1) As String
                    For t As Integer = 0 To lTuples.Count - 1
                        Dim lResultAt As Integer = lTuples(t).Entries.FindIndex(Function(e) e.IsResult)
                        lLevels(t) = If(lResultAt >= 0, lResultAt - 1, lInner)
                        lGroups(t) = lLevels(t).ToString(CultureInfo.InvariantCulture) & ":" & EntryText(lTuples(t), lTuples(t).Entries.Count, lLevels(t))
                    Next
                    For o As Integer = 1 To If(lAlongRows, iColumns.Count, iRows.Count)
                        Dim lCells(lTuples.Count - 1) As GridCell
                        For Each lCell As GridCell In cResult.Cells
                            If lCell.CellType = "D" AndAlso lCell.Data Is Nothing AndAlso lCell.Eltuid1 = lSettings.Key AndAlso If(lAlongRows, lCell.Column, lCell.Row) = o Then
                                lCells(If(lAlongRows, lCell.Row, lCell.Column) - 1) = lCell
                            End If
                        Next
                        For t As Integer = 0 To lTuples.Count - 1
                            If lCells(t) Is Nothing OrElse lLevels(t) = lInner Then Continue For
                            Dim lPrefix As String = EntryText(lTuples(t), lLevels(t) + 1, -1)
                            Dim lDetails As New List(Of Decimal)
                            For u As Integer = 0 To lTuples.Count - 1
                                If lCells(u) IsNot Nothing AndAlso lLevels(u) = lInner AndAlso EntryText(lTuples(u), lLevels(t) + 1, -1) = lPrefix Then lDetails.Add(lCells(u).Value)
                            Next
                            CalculateResult(lCalc.ValueCalculation, lDetails, lCells(t))
                        Next
                        If lSingleDone Then Continue For
                        Dim lIn As Func(Of Integer, Boolean) = Function(t) lCells(t) IsNot Nothing AndAlso lCells(t).Data Is Nothing AndAlso (lWithResults OrElse lLevels(t) = lInner)
                        Dim lBase(lTuples.Count - 1) As Decimal
                        Dim lTotal As Decimal = 0D
                        For t As Integer = 0 To lTuples.Count - 1
                            If lCells(t) IsNot Nothing Then lBase(t) = lCells(t).Value
                            If lCells(t) IsNot Nothing AndAlso lLevels(t) = lInner Then lTotal += lBase(t)
                        Next
                        Dim lSums As New Dictionary(Of String, Decimal)
                        For t As Integer = 0 To lTuples.Count - 1
                            If Not lIn(t) Then Continue For
                            Dim lGroup As String = lGroups(t)
                            Dim lSiblings As List(Of Decimal) = Enumerable.Range(0, lTuples.Count).Where(Function(u) lIn(u) AndAlso lGroups(u) = lGroup).Select(Function(u) lBase(u)).ToList()
                            Dim lValue As Decimal = lBase(t)
                            Select Case lCalc.ResultCalculation
                                Case "C" : lCells(t).Value = If(lSiblings.Sum() = 0D, 0D, 100D * lValue / lSiblings.Sum())
                                Case "G" : lCells(t).Value = If(lTotal = 0D, 0D, 100D * lValue / lTotal)
                                Case "S" : lCells(t).Value = 1 + lSiblings.Where(Function(v) v > lValue).Distinct().Count()
                                Case "O" : lCells(t).Value = 1 + lSiblings.FindAll(Function(v) v > lValue).Count
                            End Select
                            lCells(t).Value = Math.Round(lCells(t).Value, Math.Max(lCells(t).Decimals, 0))
                            If lCalc.Cumulated Then
                                Dim lBefore As Decimal = 0D
                                lSums.TryGetValue(lGroup, lBefore)
                                lCells(t).Value += lBefore
                                lSums(lGroup) = lCells(t).Value
                            End If
                        Next
                    Next
                    lSingleDone = True
                Next
            Next
        End Sub

        ''' <summary>
        ''' The keys of a position's first iCount entries but the one at iSkip, as one text.
        ''' </summary>
        Private Shared Function EntryText(ByVal iTuple As AxisTuple, ByVal iCount As Integer, ByVal iSkip As Integer) As String
            Dim lText As New System.Text.StringBuilder
            For i As Integer = 0 To iCount - 1
                If i <> iSkip Then lText.Append(iTuple.Entries(i).Key).Append(If(iTuple.Entries(i).IsResult, "|R|", "||"))
            Next
            Return lText.ToString()
        End Function

        ''' <summary>
        ''' A result cell as the function the LAGGR code gives of its detail values: 01 sum, 02
        ''' maximum, 03 minimum, 04 count, 05 count of those not zero, 06 average, 07 average of
        ''' those not zero, 08 standard deviation and 09 variance (over all the values), 10 no
        ''' result, 11 first and 12 last value, 13 sum of the rounded values (the values are
        ''' rounded already, so as 01); 00 keeps the result.
        ''' </summary>
        Private Shared Sub CalculateResult(ByVal iCode As String, ByVal iValues As List(Of Decimal), ByVal cCell As GridCell)
            If iCode = "10" Then cCell.Data = ""
            If iValues.Count = 0 Then Return
            Dim lNonZero As List(Of Decimal) = iValues.FindAll(Function(v) v <> 0D)
            Dim lMean As Decimal = iValues.Average()
            Dim lVariance As Decimal = iValues.Sum(Function(v) (v - lMean) * (v - lMean)) / iValues.Count
            Select Case iCode
                Case "01", "13" : cCell.Value = iValues.Sum()
                Case "02" : cCell.Value = iValues.Max()
                Case "03" : cCell.Value = iValues.Min()
                Case "04" : cCell.Value = iValues.Count
                Case "05" : cCell.Value = lNonZero.Count
                Case "06" : cCell.Value = lMean
                Case "07" : cCell.Value = If(lNonZero.Count = 0, 0D, lNonZero.Average())
                Case "08" : cCell.Value = CDec(Math.Sqrt(CDbl(lVariance)))
                Case "09" : cCell.Value = lVariance
                Case "11" : cCell.Value = iValues(0)
                Case "12" : cCell.Value = iValues(iValues.Count - 1)
            End Select
            cCell.Value = Math.Round(cCell.Value, Math.Max(cCell.Decimals, 0))
        End Sub

        ''' <summary>
        ''' Active exceptions give the data cells of their member that they look at (see
        ''' ExceptionCovers) the alert level of the first term the value meets; those set for after
        ''' the list calculation look at its values, the others at the values before it.
        ''' </summary>
        Private Sub ApplyExceptions(ByVal iDp As DataProviderState, ByVal cResult As ResultSet, ByVal iRows As List(Of AxisTuple), ByVal iColumns As List(Of AxisTuple), ByVal iAfterListCalculation As Boolean)
            For Each lException As Definition In iDp.Navigation.Definitions.FindAll(Function(d) d.Kind = "2" AndAlso d.Active AndAlso d.AfterListCalculation = iAfterListCalculation)
                For Each lCell As GridCell In cResult.Cells
                    If lCell.CellType <> "D" OrElse Not ExceptionCovers(lException, iRows(lCell.Row - 1), iColumns(lCell.Column - 1)) Then Continue For
                    For Each lTerm As DefinitionTerm In lException.Terms
                        If (lTerm.Member = "" OrElse lTerm.Member = lCell.Eltuid1) AndAlso Meets(lCell.Value, lTerm.Opt, lTerm.Low, lTerm.High) Then
                            lCell.AlertLevel = lTerm.AlertLevel
                            Exit For
                        End If
                    Next
                Next
            Next
        End Sub

        Friend Shared Function Meets(ByVal iValue As Decimal, ByVal iOpt As String, ByVal iLow As String, ByVal iHigh As String) As Boolean
            Dim lLow, lHigh As Decimal
            Decimal.TryParse(iLow, NumberStyles.Float, CultureInfo.InvariantCulture, lLow)
            Decimal.TryParse(iHigh, NumberStyles.Float, CultureInfo.InvariantCulture, lHigh)
            Select Case iOpt
                Case "EQ" : Return iValue = lLow
                Case "NE" : Return iValue <> lLow
                Case "LT" : Return iValue < lLow
                Case "LE" : Return iValue <= lLow
                Case "GT" : Return iValue > lLow
                Case "GE" : Return iValue >= lLow
                Case "BT" : Return iValue >= lLow AndAlso iValue <= lHigh
                Case "NB" : Return iValue < lLow OrElse iValue > lHigh
                Case Else : Return False
            End Select
        End Function

    End Class

End Namespace
