' The stand-in back-end server's navigation commands: drilling (EXPAND, COLLAPSE, DRILL_TO_LEVEL,
' SET_DRILL_STATE, SET_NAV_STATE, SWITCH_AXES, EXCHANGE), the navigation steps (BACK, FORWARD,
' RESET), the settings of a dimension (SORT, hierarchies, presentations, result suppression and
' access, cumulation, detail on selection, attributes), filters (SET_FILTER,
' SET_FILTER_USER_INPUT, REMOVE_FILTER), the member list (APPLICATION=GET_MEMBERS), and the query
' properties (CURRENCY_CONVERSION, SET_NOMULTTXT, SET_RESULT_POSITION,
' SET_PROPERTIES and the property requests that come without a command). Each command changes the
' data provider's navigation state; the next template and result show it.

Namespace BackendStandIn

    Partial Public Class BackendServer

        ''' <summary>
        ''' The codes of IOBJPRSNT by the PRESENTATION a command sends.
        ''' </summary>
        Private Shared ReadOnly psPresentationCodes As New Dictionary(Of String, String) From { _
            {"KEY_TEXT", "0"}, {"TEXT", "1"}, {"KEY", "2"}, {"TEXT_KEY", "3"}, {"TEXT_LG", "4"}, {"TEXT_MD", "5"}, {"NONE", "6"}, _
            {"TEXT_SH", "7"}, {"TEXT_KEY_SH", "B"}, {"TEXT_KEY_MD", "C"}, {"TEXT_KEY_LG", "D"}, {"KEY_TEXT_SH", "E"}, _
            {"KEY_TEXT_MD", "F"}, {"KEY_TEXT_LG", "G"}}

        ''' <summary>
        ''' The query properties set by requests without a command: request key -> property id.
        ''' </summary>
        Private Shared ReadOnly psPropertyKeys As New Dictionary(Of String, String) From { _
            {"SHOW_TRAN_DOCUMENTS", "0000000023"}, {"SHOW_MAST_DOCUMENTS", "0000000022"}, {"SHOW_META_DOCUMENTS", "0000000021"}, _
            {"SHOW_BOR_OBJECTS", "0000000030"}, {"SHOW_SCALING_FACTORS", "0000000101"}, {"FLAT_LIST", "0000000010"}, _
            {"UHRY_ACTIVE_ROWS", "0000000040"}, {"UHRY_LEVEL_ROWS", "0000000042"}, {"UHRY_ACTIVE_COLUMNS", "0000000041"}, _
            {"UHRY_LEVEL_COLUMNS", "0000000043"}, {"ZERO_PRESENTATION", "0000000109"}, {"ZERO_TEXT", "0000000113"}, _
            {"ZERO_SUPPRESSION", "0000000108"}}

        Private Sub HandleNavigation(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            If lRequest("APPLICATION") = "GET_MEMBERS" Then
                iCall.Output = MemberList(lRequest)
                iCall.Handled = True
                Return
            End If
            If lRequest("APPLICATION") <> "" Then Return
            ' A SORT without IOBJNM sorts by the values of a structure member (Commands.Definitions).
            If iCall.Command = "SORT" AndAlso lRequest("IOBJNM") = "" Then Return
            Select Case iCall.Command
                Case "EXPAND", "COLLAPSE", "DRILL_TO_LEVEL", "SET_DRILL_STATE", "SET_NAV_STATE", "SWITCH_AXES", "EXCHANGE", "SORT", _
                     "BACK", "FORWARD", "RESET", "SET_HIERARCHY", "SET_HIERARCHY_STATE", "SET_PRESENTATION", "SET_SUPPRESSION", _
                     "SET_RESULT_ACCESS", "SET_CUMULATION", "SET_DETAIL_ON_SELECTION", "SET_ATTRIBUTE", "SET_FILTER", _
                     "SET_FILTER_USER_INPUT", "REMOVE_FILTER", "CURRENCY_CONVERSION", "SET_NOMULTTXT", _
                     "SET_RESULT_POSITION", "SET_PROPERTIES"
                Case ""
                    ' Property requests without a command are known by their keys.
                    If lRequest("DATA_PROVIDER") = "" OrElse Not HasPropertyKey(lRequest) Then Return
                Case Else
                    Return
            End Select
            iCall.Handled = True
            Dim lDp As DataProviderState = KnownDataProvider(Workbook(lRequest("WORKBOOK_NAME")), iCall)
            If lDp Is Nothing Then Return
            Select Case iCall.Command
                Case "BACK"
                    StepBack(lDp)
                Case "FORWARD"
                    StepForward(lDp)
                Case Else
                    ' A command that fails leaves the navigation as it was.
                    Dim lBefore As NavigationState = lDp.Navigation.Clone()
                    If Navigate(lDp, iCall) Then
                        Dim lAfter As NavigationState = lDp.Navigation
                        lDp.Navigation = lBefore
                        lDp.RememberStep()
                        lDp.Navigation = lAfter
                    Else
                        lDp.Navigation = lBefore
                    End If
            End Select
        End Sub

        Private Shared Function HasPropertyKey(ByVal iRequest As ServerRequest) As Boolean
            For Each lName As String In iRequest.Names
                If psPropertyKeys.ContainsKey(lName) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Applies a navigation command to the data provider; False with a message when it
        ''' cannot be applied.
        ''' </summary>
        Private Function Navigate(ByVal iDp As DataProviderState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lNav As NavigationState = iDp.Navigation
            Dim lDimension As DimensionState = Nothing
            Select Case iCall.Command
                Case "EXPAND", "COLLAPSE", "DRILL_TO_LEVEL", "SET_DRILL_STATE", "SET_HIERARCHY", "SET_HIERARCHY_STATE", "SET_SUPPRESSION", _
                     "SET_RESULT_ACCESS", "SET_CUMULATION", "SET_DETAIL_ON_SELECTION", "SET_ATTRIBUTE", "REMOVE_FILTER", "SET_PRESENTATION"
                    lDimension = NavigationDimension(iDp, lRequest("IOBJNM"), iCall)
                    If lDimension Is Nothing Then Return False
            End Select
            Select Case iCall.Command
                Case "EXPAND"
                    If lRequest.Has("FILTER_IOBJNM") Then Return FilterAndDrillDown(iDp, lDimension, iCall)
                    Dim lAxis As String = lRequest("AXIS")
                    If lAxis <> "X" AndAlso lAxis <> "Y" Then lAxis = If(lDimension.Axis = "", "Y", lDimension.Axis)
                    lNav.Place(lDimension, lAxis, BesideParent(lNav, lDimension, lAxis, lRequest("PARENT_IOBJNM")))
                Case "COLLAPSE"
                    lNav.Place(lDimension, "", BesideParent(lNav, lDimension, "", lRequest("PARENT_IOBJNM")))
                Case "DRILL_TO_LEVEL"
                    Dim lLevel As Integer
                    If Not Integer.TryParse(lRequest("LEVEL"), NumberStyles.Integer, CultureInfo.InvariantCulture, lLevel) OrElse lLevel < 1 Then
                        AddMessage(iCall.Messages, "010", lRequest("LEVEL"), lDimension.Name)
                        Return False
                    End If
                    lDimension.DrillLevel = lLevel
                    lDimension.Expanded.Clear()
                    lDimension.Collapsed.Clear()
                Case "SET_DRILL_STATE"
                    Return ToggleNode(lDimension, lRequest("POSITION"), iCall)
                Case "SET_NAV_STATE"
                    Return SetNavigationState(iDp, iCall)
                Case "SWITCH_AXES"
                    For Each lEach As DimensionState In lNav.Dimensions.Values
                        If lEach.Axis = "X" Then
                            lEach.Axis = "Y"
                        ElseIf lEach.Axis = "Y" Then
                            lEach.Axis = "X"
                        End If
                    Next
                Case "EXCHANGE"
                    Dim lFirst As DimensionState = NavigationDimension(iDp, lRequest("IOBJNM", 1), iCall)
                    Dim lSecond As DimensionState = NavigationDimension(iDp, lRequest("IOBJNM", 2), iCall)
                    If lFirst Is Nothing OrElse lSecond Is Nothing Then Return False
                    Dim lAxis As String = lFirst.Axis
                    Dim lPosition As Integer = lFirst.Position
                    lFirst.Axis = lSecond.Axis
                    lFirst.Position = lSecond.Position
                    lSecond.Axis = lAxis
                    lSecond.Position = lPosition
                Case "SORT"
                    If Array.IndexOf(New String() {"H", "K", "T", "S", "W"}, lRequest("SORT_TYPE")) < 0 Then
                        AddMessage(iCall.Messages, "010", lRequest("SORT_TYPE"), "SORT_TYPE")
                        Return False
                    End If
                    Return Sort(iDp, iCall)
                Case "RESET"
                    iDp.Navigation = iDp.StartState.Clone()
                Case "SET_HIERARCHY"
                    Dim lName As String = lRequest("HIERARCHY_NAME")
                    If lName <> "" AndAlso (lDimension.IsStructure OrElse Model.Characteristics(lDimension.Name).FindHierarchy(lName) Is Nothing) Then
                        AddMessage(iCall.Messages, "010", lName, lDimension.Name)
                        Return False
                    End If
                    If lName <> "" Then lDimension.HierarchyName = lName
                    lDimension.HierarchyActive = lName <> "" AndAlso lRequest("ACTIVE") = "X"
                    lDimension.Expanded.Clear()
                    lDimension.Collapsed.Clear()
                Case "SET_HIERARCHY_STATE"
                    If lRequest("ACTIVE") = "X" AndAlso (lDimension.IsStructure OrElse Model.Characteristics(lDimension.Name).FindHierarchy(lDimension.HierarchyName) Is Nothing) Then
                        AddMessage(iCall.Messages, "010", lDimension.HierarchyName, lDimension.Name)
                        Return False
                    End If
                    lDimension.HierarchyActive = lRequest("ACTIVE") = "X"
                Case "SET_PRESENTATION"
                    Dim lCode As String = Nothing
                    If Not psPresentationCodes.TryGetValue(lRequest("PRESENTATION"), lCode) Then
                        ' A node type may come without a presentation; it keeps its own.
                        If lRequest("NODE_IOBJNM") <> "" AndAlso lRequest("PRESENTATION") = "" Then Return True
                        AddMessage(iCall.Messages, "010", lRequest("PRESENTATION"), lDimension.Name)
                        Return False
                    End If
                    If lRequest("NODE_IOBJNM") <> "" Then
                        lDimension.NodePresentation(lRequest("NODE_IOBJNM")) = lCode
                    Else
                        lDimension.Presentation = lCode
                    End If
                Case "SET_SUPPRESSION"
                    Select Case lRequest("RESULT_SUPPRESSION")
                        Case "ALWAYS" : lDimension.Suppression = "U"
                        Case "CONDITIONAL" : lDimension.Suppression = "C"
                        Case Else : lDimension.Suppression = ""
                    End Select
                Case "SET_RESULT_ACCESS"
                    lDimension.ResultAccess = lRequest("RESULT_ACCESS")
                Case "SET_CUMULATION"
                    lDimension.Cumulation = lRequest("ACTIVE") = "X"
                Case "SET_DETAIL_ON_SELECTION"
                    lDimension.DetailOnSelection = lRequest("ACTIVE") = "X"
                Case "SET_ATTRIBUTE"
                    Return SetAttribute(lDimension, iCall)
                Case "SET_FILTER", "SET_FILTER_USER_INPUT"
                    Return SetFilter(iDp, iCall)
                Case "REMOVE_FILTER"
                    lDimension.Filters.Clear()
                    If lDimension.IsStructure Then
                        For Each lMember As StructureMember In lNav.Members
                            lMember.Hidden = False
                        Next
                    End If
                Case Else
                    Return SetProperties(iDp, iCall)
            End Select
            Return True
        End Function

        Private Function NavigationDimension(ByVal iDp As DataProviderState, ByVal iName As String, ByVal iCall As ServerCall) As DimensionState
            Dim lDimension As DimensionState = Nothing
            If Not iDp.Navigation.Dimensions.TryGetValue(iName, lDimension) Then
                AddMessage(iCall.Messages, "010", iName, iDp.Query.Name)
            End If
            Return lDimension
        End Function

        ''' <summary>
        ''' The position on the axis right after the parent when the parent is on that axis,
        ''' else the end of the axis.
        ''' </summary>
        Private Shared Function BesideParent(ByVal iNav As NavigationState, ByVal iDimension As DimensionState, ByVal iAxis As String, ByVal iParent As String) As Integer
            Dim lParent As DimensionState = Nothing
            If iParent <> "" AndAlso iNav.Dimensions.TryGetValue(iParent, lParent) AndAlso lParent.Axis = iAxis AndAlso lParent IsNot iDimension Then
                Dim lAxis As List(Of DimensionState) = iNav.AxisDimensions(iAxis)
                lAxis.Remove(iDimension)
                Return lAxis.IndexOf(lParent) + 2
            End If
            Return 0
        End Function

        ''' <summary>
        ''' SET_DRILL_STATE: opens a closed hierarchy node (POSITION is its key) or closes an open
        ''' one.
        ''' </summary>
        Private Function ToggleNode(ByVal iDimension As DimensionState, ByVal iNode As String, ByVal iCall As ServerCall) As Boolean
            Dim lNode As HierarchyNode = Nothing
            If Not iDimension.IsStructure AndAlso iDimension.HierarchyActive Then
                Dim lHierarchy As Hierarchy = Model.Characteristics(iDimension.Name).FindHierarchy(iDimension.HierarchyName)
                If lHierarchy IsNot Nothing Then lNode = lHierarchy.Root.Find(iNode)
            End If
            If lNode Is Nothing OrElse lNode.IsLeaf Then
                AddMessage(iCall.Messages, "010", iNode, iDimension.Name)
                Return False
            End If
            Dim lOpen As Boolean = IsOpen(iDimension, lNode)
            iDimension.Expanded.Remove(lNode.Name)
            iDimension.Collapsed.Remove(lNode.Name)
            If IsOpen(iDimension, lNode) = lOpen Then
                If lOpen Then iDimension.Collapsed.Add(lNode.Name) Else iDimension.Expanded.Add(lNode.Name)
            End If
            Return True
        End Function

        ''' <summary>
        ''' SET_NAV_STATE: each IOBJNM[k] goes to AXIS[k] at POSITION[k]; with ALL=X the
        ''' characteristics not named go to the free characteristics.
        ''' </summary>
        Private Function SetNavigationState(ByVal iDp As DataProviderState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lNav As NavigationState = iDp.Navigation
            Dim lNamed As New List(Of KeyValuePair(Of Integer, DimensionState))
            For Each lRow As KeyValuePair(Of Integer, String) In lRequest.Rows("IOBJNM")
                Dim lDimension As DimensionState = NavigationDimension(iDp, lRow.Value, iCall)
                If lDimension Is Nothing Then Return False
                lNamed.Add(New KeyValuePair(Of Integer, DimensionState)(lRow.Key, lDimension))
            Next
            If lRequest("ALL") = "X" Then
                For Each lDimension As DimensionState In lNav.Dimensions.Values
                    If Not lNamed.Exists(Function(n) n.Value Is lDimension) Then lDimension.Axis = ""
                Next
                For Each lDimension As KeyValuePair(Of Integer, DimensionState) In lNamed
                    lDimension.Value.Axis = "-"
                Next
                For Each lAxis As String In New String() {"X", "Y", ""}
                    NavigationState.Renumber(lNav.AxisDimensions(lAxis))
                Next
            End If
            For Each lDimension As KeyValuePair(Of Integer, DimensionState) In lNamed
                Dim lAxis As String = lRequest("AXIS", lDimension.Key).Trim()
                If lAxis <> "X" AndAlso lAxis <> "Y" Then lAxis = ""
                Dim lPosition As Integer
                Integer.TryParse(lRequest("POSITION", lDimension.Key), lPosition)
                lNav.Place(lDimension.Value, lAxis, lPosition)
            Next
            Return True
        End Function

        ''' <summary>
        ''' SORT of a characteristic by key, text, attribute or hierarchy.
        ''' </summary>
        Private Function Sort(ByVal iDp As DataProviderState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lDimension As DimensionState = NavigationDimension(iDp, lRequest("IOBJNM"), iCall)
            If lDimension Is Nothing Then Return False
            lDimension.SortType = lRequest("SORT_TYPE")
            lDimension.SortObject = lRequest("ATTRINM")
            If lRequest.Has("SORT_DIRECTION") Then lDimension.SortDirection = If(lRequest("SORT_DIRECTION") = "D", "D", "A")
            iDp.Navigation.ValueSortMember = ""
            Return True
        End Function

        ''' <summary>
        ''' SET_ATTRIBUTE: ACTIVE=X shows the attribute (at POSITION when given), "" hides it;
        ''' PRESENTATION sets how its values show.
        ''' </summary>
        Private Function SetAttribute(ByVal iDimension As DimensionState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lAttribute As String = lRequest("ATTRINM")
            Dim lCode As String = Nothing
            If iDimension.IsStructure OrElse Not Model.Characteristics(iDimension.Name).AttributeNames.Contains(lAttribute) OrElse _
               (lRequest("PRESENTATION") <> "" AndAlso Not psPresentationCodes.TryGetValue(lRequest("PRESENTATION"), lCode)) Then
                AddMessage(iCall.Messages, "010", lAttribute & lRequest("PRESENTATION"), iDimension.Name)
                Return False
            End If
            If lCode IsNot Nothing Then iDimension.AttributePresentation(lAttribute) = lCode
            If lRequest("ACTIVE") = "X" Then
                Dim lPosition As Integer
                Integer.TryParse(lRequest("POSITION"), lPosition)
                If lPosition > 0 OrElse Not iDimension.ShownAttributes.Contains(lAttribute) Then
                    iDimension.ShownAttributes.Remove(lAttribute)
                    If lPosition < 1 OrElse lPosition > iDimension.ShownAttributes.Count Then lPosition = iDimension.ShownAttributes.Count + 1
                    iDimension.ShownAttributes.Insert(lPosition - 1, lAttribute)
                End If
            Else
                iDimension.ShownAttributes.Remove(lAttribute)
            End If
            Return True
        End Function

        ''' <summary>
        ''' SET_FILTER and SET_FILTER_USER_INPUT: the rows i = 1, ... name the characteristic
        ''' (FILTER_IOBJNM[i]) and a value, a range or a node; they replace the filters of each
        ''' characteristic named. On a structure the values are the members shown. With
        ''' FILTER_COLLAPS=X the characteristics leave their axis.
        ''' </summary>
        Private Function SetFilter(ByVal iDp As DataProviderState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lByDimension As New Dictionary(Of DimensionState, List(Of Selection))
            For Each lRow As KeyValuePair(Of Integer, String) In lRequest.Rows("FILTER_IOBJNM")
                Dim i As Integer = lRow.Key
                Dim lDimension As DimensionState = NavigationDimension(iDp, lRow.Value, iCall)
                If lDimension Is Nothing Then Return False
                If Not lByDimension.ContainsKey(lDimension) Then lByDimension(lDimension) = New List(Of Selection)
                ' The value help of a structure names it once and sends the picked members in
                ' the rows after it.
                If lDimension.IsStructure AndAlso lRequest("FILTER_VALUE", i) = "" Then
                    For Each lValue As KeyValuePair(Of Integer, String) In lRequest.Rows("FILTER_VALUE")
                        If lValue.Value <> "" AndAlso Not lRequest.Rows("FILTER_IOBJNM").ContainsKey(lValue.Key) Then
                            lByDimension(lDimension).Add(New Selection With {.Low = lValue.Value})
                        End If
                    Next
                End If
                Dim lSelection As New Selection With {.Sign = If(lRequest("FILTER_SIGN", i) = "E", "E", "I"), _
                                                      .Opt = If(lRequest("FILTER_OPERATOR", i) = "", "EQ", lRequest("FILTER_OPERATOR", i))}
                For Each lName As String In New String() {"FILTER_VALUE", "FILTER_VALUE_EXT", "FILTER_VALUE_LOW", "FILTER_VALUE_LOW_EXT"}
                    If lSelection.Low = "" Then lSelection.Low = lRequest(lName, i)
                Next
                If lRequest("FILTER_VALUE_HIGH", i) <> "" Then lSelection.High = lRequest("FILTER_VALUE_HIGH", i) Else lSelection.High = lRequest("FILTER_VALUE_HIGH_EXT", i)
                If lSelection.Opt <> "BT" AndAlso lSelection.Opt <> "NB" Then lSelection.High = ""
                If lSelection.Low = "" AndAlso lSelection.High = "" Then Continue For
                If Not lDimension.IsStructure Then
                    Dim lCha As Characteristic = Model.Characteristics(lDimension.Name)
                    For Each lValue As String In New String() {lSelection.Low, lSelection.High}
                        If lValue <> "" AndAlso ValueKey(lCha, lValue, iCall.Command = "SET_FILTER_USER_INPUT") Is Nothing Then
                            AddMessage(iCall.Messages, "010", lValue, lCha.Text)
                            Return False
                        End If
                    Next
                    lSelection.Low = ValueKey(lCha, lSelection.Low, iCall.Command = "SET_FILTER_USER_INPUT")
                    If lSelection.High <> "" Then lSelection.High = ValueKey(lCha, lSelection.High, iCall.Command = "SET_FILTER_USER_INPUT")
                ElseIf iDp.Navigation.Member(lSelection.Low) Is Nothing Then
                    AddMessage(iCall.Messages, "010", lSelection.Low, lDimension.Name)
                    Return False
                End If
                lByDimension(lDimension).Add(lSelection)
            Next
            For Each lEntry As KeyValuePair(Of DimensionState, List(Of Selection)) In lByDimension
                If lEntry.Key.IsStructure Then
                    For Each lMember As StructureMember In iDp.Navigation.Members
                        lMember.Hidden = lEntry.Value.Count > 0 AndAlso Not lEntry.Value.Exists(Function(s) s.Low = lMember.Name)
                    Next
                Else
                    lEntry.Key.Filters = lEntry.Value
                End If
                If lRequest("FILTER_COLLAPS") = "X" AndAlso lEntry.Key.Axis <> "" Then iDp.Navigation.Place(lEntry.Key, "", 0)
            Next
            Return True
        End Function

        ''' <summary>
        ''' The key of a value: a key of the characteristic or a hierarchy node; typed input may
        ''' also give the key in other case or the text. Nothing when there is none.
        ''' </summary>
        Private Function ValueKey(ByVal iCha As Characteristic, ByVal iValue As String, ByVal iTyped As Boolean) As String
            If iCha.Keys.Contains(iValue) Then Return iValue
            For Each lHierarchy As Hierarchy In iCha.Hierarchies
                If lHierarchy.Root.Find(iValue) IsNot Nothing Then Return iValue
            Next
            If iTyped Then
                For Each lKey As String In iCha.Keys
                    If String.Equals(lKey, iValue, StringComparison.OrdinalIgnoreCase) OrElse _
                       String.Equals(iCha.TextOf(lKey), iValue, StringComparison.OrdinalIgnoreCase) Then Return lKey
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' EXPAND with a filter (SetFilterAndDrillDown): the characteristic FILTER_IOBJNM is
        ''' filtered by FILTER_VALUE_EXT and leaves its axis, and the characteristic IOBJNM takes
        ''' its place (the rows when it was free).
        ''' </summary>
        Private Function FilterAndDrillDown(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lFiltered As DimensionState = NavigationDimension(iDp, lRequest("FILTER_IOBJNM"), iCall)
            If lFiltered Is Nothing OrElse lFiltered.IsStructure Then Return False
            Dim lKey As String = ValueKey(Model.Characteristics(lFiltered.Name), lRequest("FILTER_VALUE_EXT"), False)
            If lKey Is Nothing Then
                AddMessage(iCall.Messages, "010", lRequest("FILTER_VALUE_EXT"), Model.Characteristics(lFiltered.Name).Text)
                Return False
            End If
            lFiltered.Filters = New List(Of Selection)(New Selection() {New Selection With {.Low = lKey}})
            Dim lAxis As String = If(lFiltered.Axis = "", "Y", lFiltered.Axis)
            Dim lPosition As Integer = If(lFiltered.Axis = "", 0, lFiltered.Position)
            If lRequest("FILTER_COLLAPS") = "X" Then iDp.Navigation.Place(lFiltered, "", 0)
            iDp.Navigation.Place(iDimension, lAxis, lPosition)
            Return True
        End Function

        ''' <summary>
        ''' The query properties: currency translation, result position, sign presentation,
        ''' repeated keys, and the requests without a command (by their keys).
        ''' </summary>
        Private Function SetProperties(ByVal iDp As DataProviderState, ByVal iCall As ServerCall) As Boolean
            Dim lRequest As ServerRequest = iCall.Request
            Dim lProperties As Dictionary(Of String, String) = iDp.Navigation.Properties
            Select Case iCall.Command
                Case "CURRENCY_CONVERSION"
                    Dim lTarget As String = lRequest("TARGET_CURRENCY")
                    Dim lMethod As String = lRequest("CUR_CONV_METHOD")
                    Dim lKnown As Boolean = lTarget = "" OrElse Model.Objects.Exists(Function(o) o.Name.LocalName = "currency" AndAlso ServerModel.Attr(o, "key") = lTarget)
                    If Not lKnown OrElse (lMethod <> "" AndAlso Not Model.Objects.Exists(Function(o) o.Name.LocalName = "translation" AndAlso ServerModel.Attr(o, "name") = lMethod _
                                                                                           AndAlso (ServerModel.Attr(o, "currency") = "" OrElse ServerModel.Attr(o, "currency") = lTarget))) Then
                        AddMessage(iCall.Messages, "010", If(lKnown, lMethod, lTarget), "Currency Translation")
                        Return False
                    End If
                    lProperties("0000000105") = lTarget
                    lProperties("0000000106") = lMethod
                    lProperties("0000000112") = lRequest("CUR_CONV_TYPE")
                Case "SET_NOMULTTXT"
                    lProperties("0000000100") = lRequest("NOMULTTXT")
                Case "SET_PROPERTIES"
                    If lRequest.Has("SIGN_PRESENTATION") Then lProperties("0000000102") = lRequest("SIGN_PRESENTATION")
                Case "SET_RESULT_POSITION"
                    ' 0000000104 holds both: 1 bottom/right, 2 top/left, 3 bottom/left, 4 top/right
                    ' (results of the columns / of the rows).
                    Dim lBottom As Boolean = Not ResultsFirst(iDp, "Y")
                    Dim lRight As Boolean = Not ResultsFirst(iDp, "X")
                    If lRequest("AXIS") = "Y" Then lBottom = lRequest("RESULT_POSITION") <> "TOP" Else lRight = lRequest("RESULT_POSITION") <> "TOP"
                    lProperties("0000000104") = If(lBottom, If(lRight, "1", "3"), If(lRight, "4", "2"))
                Case Else
                    For Each lName As String In lRequest.Names
                        Dim lId As String = Nothing
                        If psPropertyKeys.TryGetValue(lName, lId) Then lProperties(lId) = lRequest(lName)
                    Next
                    ' Zero suppression per structure: the first structure is 0000000120.
                    For Each lRow As KeyValuePair(Of Integer, String) In lRequest.Rows("STRUCTURE_NAME")
                        If lRow.Value = iDp.Query.StructureName Then lProperties("0000000120") = lRequest("SUPPRESSION", lRow.Key)
                    Next
            End Select
            Return True
        End Function

        ''' <summary>
        ''' BACK: the navigation before the last step; the current one is kept for FORWARD.
        ''' </summary>
        Private Shared Sub StepBack(ByVal iDp As DataProviderState)
            If iDp.HistoryIndex < 0 Then Return
            If iDp.HistoryIndex = iDp.History.Count - 1 Then iDp.History.Add(iDp.Navigation.Clone())
            iDp.Navigation = iDp.History(iDp.HistoryIndex).Clone()
            iDp.HistoryIndex -= 1
        End Sub

        Private Shared Sub StepForward(ByVal iDp As DataProviderState)
            If iDp.HistoryIndex + 2 > iDp.History.Count - 1 Then Return
            iDp.Navigation = iDp.History(iDp.HistoryIndex + 2).Clone()
            iDp.HistoryIndex += 1
        End Sub

        ''' <summary>
        ''' APPLICATION=GET_MEMBERS: the values of a characteristic of the data provider with the
        ''' handle: Q the values booked under its selection (its own filter left out), D those
        ''' booked in the InfoProvider, M all of its master data; at most MAX_ROW (0 = all).
        ''' </summary>
        Private Function MemberList(ByVal iRequest As ServerRequest) As String
            Dim lHandle As Integer
            Integer.TryParse(iRequest("HANDLE"), lHandle)
            Dim lName As String = iRequest("DIMENSION")
            Dim lCha As Characteristic = Nothing
            If Not Model.Characteristics.TryGetValue(lName, lCha) Then Return ""
            Dim lKeys As New HashSet(Of String)
            Select Case iRequest("READ_MODE")
                Case "M"
                    lKeys.UnionWith(lCha.Keys)
                Case "Q"
                    For Each lWorkbook As WorkbookState In pWorkbooks.Values
                        For Each lDp As DataProviderState In lWorkbook.DataProviders
                            Dim lDimension As DimensionState = Nothing
                            If lDp.Handle <> lHandle Then Continue For
                            Dim lFilters As List(Of Selection) = Nothing
                            If lDp.Navigation.Dimensions.TryGetValue(lName, lDimension) Then
                                lFilters = lDimension.Filters
                                lDimension.Filters = New List(Of Selection)
                            End If
                            For Each lFact As FactRow In SelectFacts(lWorkbook, lDp)
                                lKeys.Add(lFact.Key(lName))
                            Next
                            If lDimension IsNot Nothing Then lDimension.Filters = lFilters
                        Next
                    Next
                Case Else
                    Dim lProvider As InfoProvider = Nothing
                    If Model.InfoProviders.TryGetValue(iRequest("INFOCUBE"), lProvider) Then
                        For Each lFact As FactRow In Facts(lProvider.Name)
                            lKeys.Add(lFact.Key(lName))
                        Next
                    End If
            End Select
            Dim lMaxRow As Integer
            Integer.TryParse(iRequest("MAX_ROW"), lMaxRow)
            Dim lData As New XElement("DATA")
            Dim lCount As Integer = 0
            For Each lKey As String In lCha.Keys
                If Not lKeys.Contains(lKey) Then Continue For
                lCount += 1
                If lMaxRow > 0 AndAlso lCount > lMaxRow Then Exit For
                lData.Add(E("item", E("CHAVL_INT", lKey), E("CHAVL_EXT", lKey), E("TXTSH", lCha.TextOf(lKey)), _
                            E("TXTMD", lCha.TextOf(lKey)), E("TXTLG", lCha.TextOf(lKey))))
            Next
            Return lData.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' The factor that translates values of the key figure into the target currency of the
        ''' data provider (by the rates of the data file); 1 without a translation.
        ''' </summary>
        Friend Function ConversionRate(ByVal iDp As DataProviderState, ByVal iKeyFigure As String) As Decimal
            Dim lProperties As Dictionary(Of String, String) = iDp.Navigation.Properties
            Dim lTarget As String = Nothing
            Dim lType As String = Nothing
            Dim lKeyFigure As KeyFigure = Nothing
            If Not lProperties.TryGetValue("0000000105", lTarget) OrElse lTarget = "" OrElse Not Model.KeyFigures.TryGetValue(If(iKeyFigure, ""), lKeyFigure) Then Return 1D
            ' Types 0 and 1 show the original currencies.
            If lProperties.TryGetValue("0000000112", lType) AndAlso (lType = "0" OrElse lType = "1") Then Return 1D
            ' The method stored under 0000000106 plays no part in picking the rate, and neither
            ' does any date or rate type: the factor is simply the first rate from the key
            ' figure's unit to the target. In the real server the translation type decides which
            ' exchange rate applies.
            For Each lRate As XElement In Model.Objects
                If lRate.Name.LocalName = "rate" AndAlso ServerModel.Attr(lRate, "from") = lKeyFigure.Unit AndAlso ServerModel.Attr(lRate, "to") = lTarget Then
                    Return Decimal.Parse(ServerModel.Attr(lRate, "value"), CultureInfo.InvariantCulture)
                End If
            Next
            Return 1D
        End Function

        ''' <summary>
        ''' The columns of a characteristic on the rows followed by those of its attributes
        ''' shown: "A" and the attribute's name.
        ''' </summary>
        Private Shared Function WithAttributeParts(ByVal iDimension As DimensionState, ByVal iParts As List(Of String)) As List(Of String)
            If Not iDimension.IsStructure Then iParts.AddRange(iDimension.ShownAttributes.ConvertAll(Function(a) "A" & a))
            Return iParts
        End Function

        ''' <summary>
        ''' "X" when the query property is set, for the flags of the STATE.
        ''' </summary>
        Friend Shared Function PropertyFlag(ByVal iDp As DataProviderState, ByVal iId As String) As String
            Dim lValue As String = Nothing
            Return If(iDp.Navigation.Properties.TryGetValue(iId, lValue) AndAlso lValue = "X", "X", "")
        End Function

        ''' <summary>
        ''' The caption of an attribute column: ACK for attributes shown by key, else ACT.
        ''' </summary>
        Private Sub AttributeCaption(ByVal iDimension As DimensionState, ByVal iAttribute As String, ByVal cCell As GridCell)
            cCell.CellType = If(AttributeByKey(iDimension, iAttribute), "ACK", "ACT")
            cCell.Data = If(Model.Characteristics.ContainsKey(iAttribute), Model.Characteristics(iAttribute).Text, iAttribute)
            cCell.ChavlExt = iAttribute
        End Sub

        ''' <summary>
        ''' The attribute's value for a characteristic value, empty on results and nodes.
        ''' </summary>
        Private Function AttributeCell(ByVal iEntry As AxisEntry, ByVal iX As Integer, ByVal iY As Integer, ByVal iAttribute As String) As GridCell
            Dim lCell As New GridCell With {.X = iX, .Y = iY, .CellType = "EMT", .Data = ""}
            If iEntry.IsEmpty OrElse iEntry.IsResult OrElse iEntry.NodeIobjnm <> iEntry.Dimension.Name Then Return lCell
            Dim lValue As String = Model.Characteristics(iEntry.Dimension.Name).AttributeOf(iEntry.Key, iAttribute)
            lCell.CellType = "A"
            lCell.Iobjnm = iEntry.Dimension.Name
            lCell.ChavlExt = lValue
            lCell.Data = If(Not AttributeByKey(iEntry.Dimension, iAttribute) AndAlso Model.Characteristics.ContainsKey(iAttribute), Model.Characteristics(iAttribute).TextOf(lValue), lValue)
            Return lCell
        End Function

        Private Shared Function AttributeByKey(ByVal iDimension As DimensionState, ByVal iAttribute As String) As Boolean
            Dim lCode As String = Nothing
            Return iDimension.AttributePresentation.TryGetValue(iAttribute, lCode) AndAlso lCode = "2"
        End Function

        ''' <summary>
        ''' Cumulated characteristics: each value's cells add those of the values before it (with
        ''' the same values of the other characteristics); results stay as they are.
        ''' </summary>
        Private Sub ApplyCumulation(ByVal cResult As ResultSet, ByVal iRows As List(Of AxisTuple), ByVal iColumns As List(Of AxisTuple))
            Dim lCells As New Dictionary(Of String, GridCell)
            For Each lCell As GridCell In cResult.Cells
                If lCell.CellType = "D" Then lCells(lCell.Row.ToString(CultureInfo.InvariantCulture) & "/" & lCell.Column.ToString(CultureInfo.InvariantCulture)) = lCell
            Next
            For lAxis As Integer = 0 To 1
                Dim lTuples As List(Of AxisTuple) = If(lAxis = 0, iRows, iColumns)
                If lTuples.Count = 0 Then Continue For
                For d As Integer = 0 To lTuples(0).Entries.Count - 1
                    Dim lSums As New Dictionary(Of String, Decimal)
                    For t As Integer = 0 To lTuples.Count - 1
                        Dim lEntry As AxisEntry = lTuples(t).Entries(d)
                        If Not lEntry.Dimension.Cumulation OrElse lEntry.IsResult OrElse lEntry.IsEmpty OrElse lEntry.NodeIobjnm <> lEntry.Dimension.Name Then Continue For
                        Dim lGroup As String = ""
                        For Each lOther As AxisEntry In lTuples(t).Entries
                            If lOther IsNot lEntry Then lGroup &= lOther.Key & "|" & lOther.IsResult.ToString() & "|"
                        Next
                        For o As Integer = 1 To If(lAxis = 0, iColumns.Count, iRows.Count)
                            Dim lCell As GridCell = Nothing
                            Dim lKey As String = If(lAxis = 0, (t + 1).ToString(CultureInfo.InvariantCulture) & "/" & o.ToString(CultureInfo.InvariantCulture), _
                                                    o.ToString(CultureInfo.InvariantCulture) & "/" & (t + 1).ToString(CultureInfo.InvariantCulture))
                            If Not lCells.TryGetValue(lKey, lCell) OrElse lCell.Data IsNot Nothing Then Continue For
                            Dim lSum As Decimal = 0D
                            lSums.TryGetValue(lGroup & o.ToString(CultureInfo.InvariantCulture), lSum)
                            lCell.Value += lSum
                            lSums(lGroup & o.ToString(CultureInfo.InvariantCulture)) = lCell.Value
                        Next
                    Next
                Next
            Next
        End Sub

    End Class

End Namespace
