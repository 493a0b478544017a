' The stand-in back-end server's commands for the definitions a data provider keeps on top of its
' query: structure members and local formulas (SET_MEMBER, SET_FORMULA, CHECK_FORMULA,
' REMOVE_MEMBER), cell settings (SET_VALUE_PROPERTIES, SET_LIST_CALCULATION, SORT on a cell),
' conditions (SET_CONDITION, REMOVE_CONDITION, SET_CONDITION_STATE) and exceptions
' (SET_EXCEPTION, REMOVE_EXCEPTION, SET_EXCEPTION_STATE).

Namespace BackendStandIn

    Partial Public Class BackendServer

        Private Shared ReadOnly psUnaryOperators As New HashSet(Of String)(New String() { _
            "=", "EXP", "LOG", "LOG10", "NODIM", "SQRT", "ABS", "CEIL", "FLOOR", "FRAC", "MAX0", "MIN0", "SIGN", "TRUNC", _
            "SIN", "COS", "TAN", "SINH", "COSH", "TANH", "ASIN", "ACOS", "ATAN", "DATE", "TIME", "NDIV0", "NOERR"})
        Private Shared ReadOnly psBinaryOperators As New HashSet(Of String)(New String() {"+", "-", "*", "/", "**"})

        Private Sub HandleDefinitions(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            If lRequest("APPLICATION") <> "" Then Return
            Select Case iCall.Command
                Case "SET_MEMBER", "SET_FORMULA", "CHECK_FORMULA", "REMOVE_MEMBER", "SET_VALUE_PROPERTIES", "SET_LIST_CALCULATION", _
                     "SET_CONDITION", "REMOVE_CONDITION", "SET_CONDITION_STATE", "SET_EXCEPTION", "REMOVE_EXCEPTION", "SET_EXCEPTION_STATE"
                Case "SORT"
                    ' The sort by the values of a structure member (a cell); a characteristic's sort
                    ' names its IOBJNM and is Commands.Navigation's.
                    If lRequest("STRUCTURE_MEMBER", 1) = "" Then Return
                Case Else
                    Return
            End Select
            iCall.Handled = True
            Dim lDp As DataProviderState = KnownDataProvider(Workbook(lRequest("WORKBOOK_NAME")), iCall)
            If lDp Is Nothing Then Return
            Dim lNav As NavigationState = lDp.Navigation
            Select Case iCall.Command
                Case "CHECK_FORMULA"
                    ReadFormula(lDp, lRequest, iCall.Messages)
                Case "SET_FORMULA"
                    Dim lSteps As List(Of FormulaStep) = ReadFormula(lDp, lRequest, iCall.Messages)
                    If lSteps Is Nothing Then Return
                    lDp.RememberStep()
                    Dim lMember As StructureMember = lNav.Member(lRequest("FORMULA_ID"))
                    If lMember Is Nothing Then
                        lMember = New StructureMember With {.Name = lRequest("FORMULA_ID"), .KeyFigure = "", .IsLocal = True}
                        lNav.Members.Add(lMember)
                    End If
                    lMember.Text = If(lRequest("FORMULA_DESCRIPTION") <> "", lRequest("FORMULA_DESCRIPTION"), lMember.Name)
                    lMember.Steps = lSteps
                Case "REMOVE_MEMBER"
                    Dim lMember As StructureMember = lNav.Member(lRequest("MEMBER"))
                    If lMember Is Nothing OrElse Not lMember.IsLocal Then Return
                    lDp.RememberStep()
                    lNav.Members.Remove(lMember)
                    lNav.MemberSettings.Remove(lMember.Name)
                    If lNav.ValueSortMember = lMember.Name Then lNav.ValueSortMember = ""
                Case "SET_MEMBER"
                    lDp.RememberStep()
                    SetMembers(lNav, lRequest)
                Case "SET_VALUE_PROPERTIES"
                    lDp.RememberStep()
                    Dim lSettings As CellSettings = lNav.Settings(lRequest("STRUCTURE_MEMBER", 1))
                    lSettings.Scaling = If(lRequest.Has("SCALING_FACTOR"), CInt(Val(lRequest("SCALING_FACTOR"))), -1)
                    lSettings.Decimals = If(lRequest.Has("DECIMAL_PLACES"), CInt(Val(lRequest("DECIMAL_PLACES"))), -1)
                    lSettings.Emphasis = lRequest("EMPHASIS") = "X"
                Case "SET_LIST_CALCULATION"
                    lDp.RememberStep()
                    Dim lSettings As CellSettings = lNav.Settings(lRequest("STRUCTURE_MEMBER", 1))
                    ' The names are crossed on the way: RESULT_CALCULATION carries the PLEVEL code
                    ' and VALUE_CALCULATION the LAGGR code.
                    lSettings.ResultCalculation = lRequest("RESULT_CALCULATION")
                    lSettings.ValueCalculation = If(lRequest("VALUE_CALCULATION") <> "", lRequest("VALUE_CALCULATION"), "00")
                    lSettings.Cumulated = lRequest("CUMULATION") = "X"
                    Dim lAxis As Integer = Array.IndexOf(New String() {"0", "X", "Y"}, lRequest("AXIS"))
                    If lAxis < 0 Then lAxis = 0
                    lSettings.ListCalculationScope = If(lRequest("APPLY_TO_RESULTS") = "X", New String() {"", "2", "1"}(lAxis), New String() {"X", "4", "3"}(lAxis))
                Case "SORT"
                    lDp.RememberStep()
                    lNav.ValueSortMember = lRequest("STRUCTURE_MEMBER", 1)
                    lNav.ValueSortDirection = If(lRequest("SORT_DIRECTION") = "D", "D", "A")
                    ' The characteristics across from the structure show the sort by this member.
                    Dim lStructure As DimensionState = Nothing
                    lNav.Dimensions.TryGetValue(lDp.Query.StructureName, lStructure)
                    For Each lDimension As DimensionState In lNav.AxisDimensions(If(lStructure IsNot Nothing AndAlso lStructure.Axis = "Y", "X", "Y"))
                        If lDimension.IsStructure Then Continue For
                        lDimension.SortType = "W"
                        lDimension.SortObject = lNav.ValueSortMember
                        lDimension.SortDirection = lNav.ValueSortDirection
                    Next
                Case "SET_CONDITION", "SET_EXCEPTION"
                    lDp.RememberStep()
                    SetDefinition(lNav, lRequest, If(iCall.Command = "SET_CONDITION", "1", "2"))
                Case "REMOVE_CONDITION", "REMOVE_EXCEPTION"
                    Dim lDefinition As Definition = FindDefinition(lNav, lRequest, iCall.Command = "REMOVE_CONDITION")
                    If lDefinition Is Nothing Then Return
                    lDp.RememberStep()
                    lNav.Definitions.Remove(lDefinition)
                Case "SET_CONDITION_STATE", "SET_EXCEPTION_STATE"
                    Dim lDefinition As Definition = FindDefinition(lNav, lRequest, iCall.Command = "SET_CONDITION_STATE")
                    If lDefinition Is Nothing Then Return
                    lDp.RememberStep()
                    lDefinition.Active = lRequest("ACTIVE") = "X"
            End Select
        End Sub

        ''' <summary>
        ''' The steps of the formula the request sends (FORMULA_STEP, FORMULA_OPERATOR and the
        ''' operands of each step), or Nothing with message 004 when the formula is not valid:
        ''' an unknown operator, a missing or unknown operand, a reference to an unknown member or
        ''' step, or a formula that depends on itself.
        ''' </summary>
        Private Function ReadFormula(ByVal iDp As DataProviderState, ByVal iRequest As ServerRequest, ByVal tMessages As com.sap.bi.et.Communication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE) As List(Of FormulaStep)
            Dim lId As String = iRequest("FORMULA_ID")
            Dim lSteps As New List(Of FormulaStep)
            For Each lIndex As Integer In iRequest.Rows("FORMULA_STEP").Keys
                Dim lStep As New FormulaStep With {.Number = lIndex, .Operator = iRequest("FORMULA_OPERATOR", lIndex), _
                                                   .Operand1 = iRequest("FORMULA_OPERANT_1", lIndex), .Type1 = iRequest("FORMULA_OPERANT_TYPE_1", lIndex), _
                                                   .Operand2 = iRequest("FORMULA_OPERANT_2", lIndex), .Type2 = iRequest("FORMULA_OPERANT_TYPE_2", lIndex)}
                If lStep.Type2 = "NULL" Then lStep.Type2 = ""
                lSteps.Add(lStep)
            Next
            Dim lError As Integer = -1
            Dim lExisting As StructureMember = iDp.Navigation.Member(lId)
            If lId = "" OrElse iRequest("FORMULA_STRUCTURE") <> iDp.Query.StructureName OrElse (lExisting IsNot Nothing AndAlso Not lExisting.IsLocal) Then lError = 0
            If lError < 0 AndAlso lSteps.Find(Function(s) s.Number = 1) Is Nothing Then lError = 1
            For Each lStep As FormulaStep In lSteps
                If lError >= 0 Then Exit For
                Dim lValid As Boolean
                If psUnaryOperators.Contains(lStep.Operator) Then
                    lValid = ValidOperand(iDp, lId, lSteps, lStep, lStep.Operand1, lStep.Type1) AndAlso lStep.Type2 = ""
                Else
                    lValid = psBinaryOperators.Contains(lStep.Operator) AndAlso ValidOperand(iDp, lId, lSteps, lStep, lStep.Operand1, lStep.Type1) _
                             AndAlso ValidOperand(iDp, lId, lSteps, lStep, lStep.Operand2, lStep.Type2)
                End If
                If Not lValid Then lError = lStep.Number
            Next
            If lError < 0 AndAlso StepLoops(lSteps, 1, New HashSet(Of Integer)) Then lError = 1
            If lError >= 0 Then
                AddMessage(tMessages, "004", If(iRequest("FORMULA_DESCRIPTION") <> "", iRequest("FORMULA_DESCRIPTION"), lId), lError.ToString(CultureInfo.InvariantCulture))
                Return Nothing
            End If
            Return lSteps
        End Function

        ''' <summary>
        ''' An operand of a step: a member of the structure that does not depend on the formula
        ''' itself, a number with a decimal point, or another step.
        ''' </summary>
        Private Function ValidOperand(ByVal iDp As DataProviderState, ByVal iId As String, ByVal iSteps As List(Of FormulaStep), ByVal iStep As FormulaStep, ByVal iValue As String, ByVal iType As String) As Boolean
            Dim lNumber As Decimal
            Select Case iType
                Case "ELEMENT"
                    Dim lMember As StructureMember = iDp.Navigation.Member(iValue)
                    Return lMember IsNot Nothing AndAlso Not DependsOn(iDp.Navigation, lMember, iId, New HashSet(Of String))
                Case "CONSTANT"
                    Return Decimal.TryParse(iValue, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber)
                Case "FORMULA"
                    Dim lNumberOfStep As Integer
                    Return Integer.TryParse(iValue, NumberStyles.Integer, CultureInfo.InvariantCulture, lNumberOfStep) AndAlso lNumberOfStep <> iStep.Number _
                           AndAlso iSteps.Exists(Function(s) s.Number = lNumberOfStep)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' True when the member is the one named or is a formula that uses it, directly or
        ''' through other members.
        ''' </summary>
        Private Shared Function DependsOn(ByVal iNav As NavigationState, ByVal iMember As StructureMember, ByVal iName As String, ByVal cSeen As HashSet(Of String)) As Boolean
            If iMember.Name = iName Then Return True
            If iMember.Steps Is Nothing OrElse Not cSeen.Add(iMember.Name) Then Return False
            For Each lStep As FormulaStep In iMember.Steps
                For Each lOperand As KeyValuePair(Of String, String) In New KeyValuePair(Of String, String)() { _
                        New KeyValuePair(Of String, String)(lStep.Operand1, lStep.Type1), New KeyValuePair(Of String, String)(lStep.Operand2, lStep.Type2)}
                    Dim lMember As StructureMember = iNav.Member(lOperand.Key)
                    If lOperand.Value = "ELEMENT" AndAlso lMember IsNot Nothing AndAlso DependsOn(iNav, lMember, iName, cSeen) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' True when a step refers back to a step it is reached from.
        ''' </summary>
        Private Shared Function StepLoops(ByVal iSteps As List(Of FormulaStep), ByVal iNumber As Integer, ByVal iPath As HashSet(Of Integer)) As Boolean
            If Not iPath.Add(iNumber) Then Return True
            Dim lStep As FormulaStep = iSteps.Find(Function(s) s.Number = iNumber)
            For Each lOperand As KeyValuePair(Of String, String) In New KeyValuePair(Of String, String)() { _
                    New KeyValuePair(Of String, String)(lStep.Operand1, lStep.Type1), New KeyValuePair(Of String, String)(lStep.Operand2, lStep.Type2)}
                If lOperand.Value = "FORMULA" AndAlso StepLoops(iSteps, Integer.Parse(lOperand.Key, CultureInfo.InvariantCulture), iPath) Then Return True
            Next
            iPath.Remove(iNumber)
            Return False
        End Function

        ''' <summary>
        ''' SET_MEMBER: the visibility (HIDDEN "" shown, X or Y hidden) and the position of each
        ''' member the request lists.
        ''' </summary>
        Private Shared Sub SetMembers(ByVal iNav As NavigationState, ByVal iRequest As ServerRequest)
            Dim lOrder As New List(Of KeyValuePair(Of Integer, StructureMember))
            For Each lRow As KeyValuePair(Of Integer, String) In iRequest.Rows("MEMBER")
                Dim lMember As StructureMember = iNav.Member(lRow.Value)
                If lMember Is Nothing Then Continue For
                lMember.Hidden = iRequest("HIDDEN", lRow.Key) <> ""
                lOrder.Add(New KeyValuePair(Of Integer, StructureMember)(CInt(Val(iRequest("POSITION", lRow.Key))), lMember))
            Next
            For Each lMember As StructureMember In iNav.Members
                If Not lOrder.Exists(Function(e) e.Value Is lMember) Then lOrder.Add(New KeyValuePair(Of Integer, StructureMember)(Integer.MaxValue, lMember))
            Next
            Dim lSorted As New List(Of KeyValuePair(Of Integer, StructureMember))(lOrder)
            lSorted.Sort(Function(a, b) If(a.Key <> b.Key, a.Key.CompareTo(b.Key), lOrder.IndexOf(a).CompareTo(lOrder.IndexOf(b))))
            iNav.Members.Clear()
            For Each lEntry As KeyValuePair(Of Integer, StructureMember) In lSorted
                iNav.Members.Add(lEntry.Value)
            Next
        End Sub

        Private Shared Function FindDefinition(ByVal iNav As NavigationState, ByVal iRequest As ServerRequest, ByVal iCondition As Boolean) As Definition
            Dim lKind As String = If(iCondition, "1", "2")
            Dim lId As String = iRequest(If(iCondition, "CONDITION_ID", "EXCEPTION_ID"))
            Return iNav.Definitions.Find(Function(d) d.Kind = lKind AndAlso d.Id = lId)
        End Function

        ''' <summary>
        ''' SET_CONDITION and SET_EXCEPTION: the definition with the id sent, new or replaced
        ''' (a replaced one stays static when it came with the query). A condition takes its
        ''' characteristics (IOBJNM, or ALL_IOBJNM for all) and one term per factor
        ''' (STRUCTURE_MEMBER_1/2, OPERATOR, VALUE_LOW/HIGH); an exception its terms (ALERT_LEVEL,
        ''' OPERATOR, VALUE_LOW/HIGH) on the member STRUCTURE_MEMBER[1], EXCABSREL,
        ''' EXC_AFT_LISTCALC and its restrictions (IOBJNM, OPT, VALUE).
        ''' </summary>
        Private Shared Sub SetDefinition(ByVal iNav As NavigationState, ByVal iRequest As ServerRequest, ByVal iKind As String)
            Dim lOld As Definition = FindDefinition(iNav, iRequest, iKind = "1")
            Dim lDefinition As New Definition With {.Kind = iKind, .Id = iRequest(If(iKind = "1", "CONDITION_ID", "EXCEPTION_ID")), _
                                                    .Description = iRequest("DESCRIPTION"), .Active = iRequest("ACTIVE") = "X", _
                                                    .IsStatic = lOld IsNot Nothing AndAlso lOld.IsStatic}
            For Each lRow As KeyValuePair(Of Integer, String) In iRequest.Rows("OPERATOR")
                Dim lTerm As New DefinitionTerm With {.Opt = lRow.Value, .Low = iRequest("VALUE_LOW", lRow.Key), .High = iRequest("VALUE_HIGH", lRow.Key)}
                If iKind = "1" Then
                    lTerm.Member = iRequest("STRUCTURE_MEMBER_1", lRow.Key)
                    lTerm.Member2 = iRequest("STRUCTURE_MEMBER_2", lRow.Key)
                Else
                    lTerm.Member = iRequest("STRUCTURE_MEMBER", 1)
                    lTerm.AlertLevel = iRequest("ALERT_LEVEL", lRow.Key)
                End If
                lDefinition.Terms.Add(lTerm)
            Next
            If iKind = "1" Then
                If iRequest("ALL_IOBJNM") = "X" Then lDefinition.Characteristics.Add("")
                For Each lRow As KeyValuePair(Of Integer, String) In iRequest.Rows("IOBJNM")
                    If lRow.Key > 0 AndAlso Not lDefinition.Characteristics.Contains(lRow.Value) Then lDefinition.Characteristics.Add(lRow.Value)
                Next
            Else
                lDefinition.AfterListCalculation = iRequest("EXC_AFT_LISTCALC") = "X"
                lDefinition.AbsoluteOrRelative = If(iRequest("EXCABSREL") = "1", "1", "2")
                For Each lRow As KeyValuePair(Of Integer, String) In iRequest.Rows("IOBJNM")
                    If lRow.Key = 0 OrElse lRow.Value = "" Then Continue For
                    lDefinition.Restrictions.Add(New KeyValuePair(Of String, String)(lRow.Value, iRequest("OPT", lRow.Key)))
                    lDefinition.RestrictionValues(lRow.Value) = iRequest("VALUE", lRow.Key)
                Next
            End If
            If lOld IsNot Nothing Then
                iNav.Definitions(iNav.Definitions.IndexOf(lOld)) = lDefinition
            Else
                iNav.Definitions.Add(lDefinition)
            End If
        End Sub

        ''' <summary>
        ''' The id of the active condition that filters a characteristic on the rows or columns,
        ''' "" for none.
        ''' </summary>
        Friend Shared Function ActiveCondition(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState) As String
            For Each lDefinition As Definition In iDp.Navigation.Definitions
                If lDefinition.Kind = "1" AndAlso lDefinition.Active AndAlso ConditionCovers(lDefinition, iDimension) Then Return lDefinition.Id
            Next
            Return ""
        End Function

        ''' <summary>
        ''' A condition applies to a characteristic on the rows or columns when it is set for all
        ''' characteristics, along its axis (1ROW, 1COLUMN) or for the characteristic.
        ''' </summary>
        Friend Shared Function ConditionCovers(ByVal iCondition As Definition, ByVal iDimension As DimensionState) As Boolean
            If iDimension.IsStructure OrElse iDimension.Axis = "" Then Return False
            Return iCondition.Characteristics.Count = 0 OrElse iCondition.Characteristics.Contains("") OrElse _
                   iCondition.Characteristics.Contains(If(iDimension.Axis = "Y", "1ROW", "1COLUMN")) OrElse iCondition.Characteristics.Contains(iDimension.Name)
        End Function

        ''' <summary>
        ''' Whether an exception looks at a data cell: only at results when it is set for results
        ''' only (EXCABSREL 1), and per restricted characteristic on the cell's row or column: all
        ''' (AL), totals only (AG), all but totals (NA), one value (EQ) or one hierarchy level (HL).
        ''' </summary>
        Friend Shared Function ExceptionCovers(ByVal iException As Definition, ByVal iRow As AxisTuple, ByVal iColumn As AxisTuple) As Boolean
            If iException.AbsoluteOrRelative = "1" AndAlso Not (iRow.IsResult() OrElse iColumn.IsResult()) Then Return False
            Dim lEntries As New List(Of AxisEntry)(iRow.Entries)
            lEntries.AddRange(iColumn.Entries)
            For Each lRestriction As KeyValuePair(Of String, String) In iException.Restrictions
                Dim lName As String = lRestriction.Key
                Dim lEntry As AxisEntry = lEntries.Find(Function(e) e.Dimension.Name = lName)
                If lEntry Is Nothing Then Continue For
                Dim lTotal As Boolean = lEntry.IsResult OrElse lEntry.IsEmpty
                Dim lValue As String = Nothing
                iException.RestrictionValues.TryGetValue(lName, lValue)
                Select Case lRestriction.Value
                    Case "AG" : If Not lTotal Then Return False
                    Case "NA" : If lTotal Then Return False
                    Case "EQ" : If lTotal OrElse lEntry.Key <> lValue Then Return False
                    Case "HL" : If lTotal OrElse lEntry.Level <> CInt(Val(lValue)) Then Return False
                End Select
            Next
            Return True
        End Function

    End Class

End Namespace
