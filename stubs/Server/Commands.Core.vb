' The stand-in back-end server's commands for sessions and data providers: INIT, GET_TEMPLATE,
' SET/RESET/REMOVE_DATA_PROVIDER, the data provider flags, PAGE_FREE, SET_ITEM, and the services
' for statistics events, currency translations and message long texts.

Namespace BackendStandIn

    ''' <summary>
    ''' A query view saved on the server: its query and navigation.
    ''' </summary>
    Public Class SavedView
        Public Name As String
        Public Text As String
        Public Query As QueryDefinition
        Public Navigation As NavigationState
        Public Owner As String
        Public Bookmark As Boolean
    End Class

    Partial Public Class BackendServer

        Private Sub HandleCore(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            Dim lApplication As String = lRequest("APPLICATION")
            iCall.Handled = True
            If lApplication = "SERVICES" Then
                Select Case iCall.Command
                    Case "STATISTIC_EVENT"
                        Return
                    Case "GET_CURRENCY_TRANSLATION"
                        iCall.Output = CurrencyTranslations()
                        Return
                End Select
            ElseIf lApplication = "GET_MESSAGE_INFO" Then
                iCall.Output = MessageInfo(lRequest)
                Return
            ElseIf lApplication = "" Then
                Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
                Select Case iCall.Command
                    Case "INIT"
                        Init(lWorkbook, lRequest, iCall.Messages)
                        Return
                    Case "GET_TEMPLATE"
                        Dim lProviders As New List(Of String)(lRequest.Rows("PROCESS_DATA_PROVIDER").Values)
                        iCall.Output = WritePage(lWorkbook, lProviders)
                        Return
                    Case "SET_DATA_PROVIDER", "RESET_DATA_PROVIDER"
                        SetDataProvider(lWorkbook, lRequest, iCall.Messages)
                        Return
                    Case "REMOVE_DATA_PROVIDER"
                        Dim lDp As DataProviderState = lWorkbook.DataProvider(lRequest("DATA_PROVIDER"))
                        If lDp IsNot Nothing Then
                            lWorkbook.DataProviders.Remove(lDp)
                            lWorkbook.Renumber()
                        End If
                        Return
                    Case "SET_PROVIDE_RESULT_OFFLINE", "SET_REFERENCE_VIEW"
                        Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
                        If lDp IsNot Nothing Then
                            If iCall.Command = "SET_REFERENCE_VIEW" Then
                                lDp.ReferenceView = lRequest("RQV") = "X"
                            Else
                                lDp.ResultOffline = lRequest("PROFF") = "X"
                            End If
                        End If
                        Return
                    Case "PAGE_FREE"
                        FreeWorkbook(lWorkbook.Name)
                        Return
                    Case "SET_ITEM"
                        ' Items live in the front end; their data provider passes the command on.
                        Return
                End Select
            End If
            iCall.Handled = False
        End Sub

        ''' <summary>
        ''' The data provider the command names; Nothing with a message when the workbook has no
        ''' such data provider.
        ''' </summary>
        Friend Function KnownDataProvider(ByVal iWorkbook As WorkbookState, ByVal iCall As ServerCall) As DataProviderState
            Dim lDp As DataProviderState = iWorkbook.DataProvider(iCall.Request("DATA_PROVIDER"))
            If lDp Is Nothing Then AddMessage(iCall.Messages, "008", iCall.Request("DATA_PROVIDER"))
            Return lDp
        End Function

        ''' <summary>
        ''' The query of a name; "!PROVIDER" stands for the default query of an InfoProvider:
        ''' its first characteristic on the rows, its key figures on the columns.
        ''' </summary>
        Friend Function FindQuery(ByVal iName As String) As QueryDefinition
            Dim lQuery As QueryDefinition = Nothing
            If iName Is Nothing Then Return Nothing
            If Model.Queries.TryGetValue(iName, lQuery) Then Return lQuery
            If iName.StartsWith("!") AndAlso Model.InfoProviders.ContainsKey(iName.Substring(1)) Then
                Dim lProvider As InfoProvider = Model.InfoProviders(iName.Substring(1))
                lQuery = New QueryDefinition With {.Name = iName, .Text = lProvider.Text, .InfoProvider = lProvider.Name, .Author = "", _
                                                   .StructureName = "KEYFIGURES", .StructureText = "Key Figures"}
                lQuery.Columns.Add(lQuery.StructureName)
                For Each lColumn As String In lProvider.Columns
                    If Model.KeyFigures.ContainsKey(lColumn) Then
                        lQuery.Members.Add(New StructureMember With {.Name = lColumn, .Text = Model.KeyFigures(lColumn).Text, .KeyFigure = lColumn})
                    ElseIf lQuery.Rows.Count = 0 Then
                        lQuery.Rows.Add(lColumn)
                    Else
                        lQuery.Free.Add(lColumn)
                    End If
                Next
                Return lQuery
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' A data provider on a query with the query's start navigation.
        ''' </summary>
        Friend Function NewDataProvider(ByVal iName As String, ByVal iQuery As QueryDefinition) As DataProviderState
            pNextHandle += 1
            Dim lDp As New DataProviderState With {.Name = iName, .Query = iQuery, .InfoCube = iQuery.InfoProvider, .Handle = pNextHandle, .InputMode = iQuery.InputReady}
            Dim lNav As NavigationState = lDp.Navigation
            Dim lPosition As Integer
            For Each lAxis As KeyValuePair(Of String, List(Of String)) In New KeyValuePair(Of String, List(Of String))() { _
                    New KeyValuePair(Of String, List(Of String))("Y", iQuery.Rows), New KeyValuePair(Of String, List(Of String))("X", iQuery.Columns), _
                    New KeyValuePair(Of String, List(Of String))("", iQuery.Free)}
                lPosition = 0
                For Each lName As String In lAxis.Value
                    lPosition += 1
                    Dim lDimension As New DimensionState With {.Name = lName, .Axis = lAxis.Key, .Position = lPosition, .IsStructure = lName = iQuery.StructureName}
                    If Not lDimension.IsStructure AndAlso Model.Characteristics(lName).Hierarchies.Count > 0 Then
                        lDimension.HierarchyName = Model.Characteristics(lName).Hierarchies(0).Name
                    End If
                    lNav.Dimensions(lName) = lDimension
                Next
            Next
            For Each lMember As StructureMember In iQuery.Members
                lNav.Members.Add(lMember.Clone())
            Next
            For Each lElement As XElement In iQuery.Definitions
                lNav.Definitions.Add(ReadDefinition(lElement))
            Next
            lDp.StartState = lNav.Clone()
            Return lDp
        End Function

        ''' <summary>
        ''' A condition or exception of the data file.
        ''' </summary>
        Private Shared Function ReadDefinition(ByVal iElement As XElement) As Definition
            Dim lDefinition As New Definition With {.Id = ServerModel.Attr(iElement, "name"), .Description = ServerModel.Attr(iElement, "text"), .IsStatic = True}
            If iElement.Name.LocalName = "condition" Then
                lDefinition.Kind = "1"
                lDefinition.Active = ServerModel.Attr(iElement, "active") = "X"
                lDefinition.Terms.Add(New DefinitionTerm With {.Member = ServerModel.Attr(iElement, "member"), .Opt = ServerModel.Attr(iElement, "operator"), _
                                                               .Low = ServerModel.Attr(iElement, "low"), .High = ServerModel.Attr(iElement, "high")})
            Else
                lDefinition.Kind = "2"
                lDefinition.Active = ServerModel.Attr(iElement, "active") <> ""
                For Each lTerm As XElement In iElement.Elements("term")
                    lDefinition.Terms.Add(New DefinitionTerm With {.Member = ServerModel.Attr(iElement, "member"), .Opt = ServerModel.Attr(lTerm, "operator"), _
                                                                   .Low = ServerModel.Attr(lTerm, "low"), .High = ServerModel.Attr(lTerm, "high"), _
                                                                   .AlertLevel = ServerModel.Attr(lTerm, "level")})
                Next
            End If
            Return lDefinition
        End Function

        ''' <summary>
        ''' SET_DATA_PROVIDER and RESET_DATA_PROVIDER: assigns a query, an InfoProvider, a saved
        ''' view, a copy of another data provider or the definition of an offline one.
        ''' </summary>
        Private Sub SetDataProvider(ByVal iWorkbook As WorkbookState, ByVal iRequest As ServerRequest, ByVal tMessages As BICS_PROV_T_MESSAGE)
            Dim lName As String = iRequest("DATA_PROVIDER")
            Dim lDp As DataProviderState = Nothing
            Dim lCopy As DataProviderState = iWorkbook.DataProvider(iRequest("COPY_DP"))
            Dim lDefinition As XElement = Nothing
            If iRequest("QUERRY_VIEW_DEFINITION") <> "" Then
                lDefinition = XElement.Parse(iRequest("QUERRY_VIEW_DEFINITION"))
            End If
            If iRequest("DATA_PROVIDER_ID") <> "" Then
                Dim lView As SavedView = FindView(iRequest("DATA_PROVIDER_ID"))
                If lView Is Nothing Then
                    NotFound(iWorkbook, iRequest, iRequest("DATA_PROVIDER_ID"), tMessages)
                    Return
                End If
                lDp = ViewDataProvider(lName, lView)
            Else
                Dim lQueryName As String = iRequest("QUERY")
                If lQueryName = "" AndAlso lDefinition IsNot Nothing Then lQueryName = ServerModel.Child(lDefinition, "QUERY")
                If lQueryName = "" AndAlso lCopy IsNot Nothing Then lQueryName = lCopy.Query.Name
                ' An InfoProvider comes as "PROVIDER/!PROVIDER".
                If lQueryName.Contains("/") Then lQueryName = lQueryName.Substring(lQueryName.IndexOf("/"c) + 1)
                Dim lQuery As QueryDefinition = FindQuery(lQueryName)
                If lQuery Is Nothing Then
                    NotFound(iWorkbook, iRequest, lQueryName, tMessages)
                    Return
                End If
                lDp = NewDataProvider(lName, lQuery)
                If lCopy IsNot Nothing AndAlso lCopy.Query Is lQuery Then
                    lDp.Navigation = lCopy.Navigation.Clone()
                    lDp.InputMode = lCopy.InputMode
                End If
                lDp.GenUniId = iRequest("GENUNIID")
            End If
            If lDefinition IsNot Nothing Then ApplyDataProviderDefinition(lDp, lDefinition)
            lDp.ResultOffline = iRequest("PROFF") = "X"
            lDp.ReferenceView = iRequest("RQV") = "X"
            lDp.CellLimit = iRequest("CELL_LIMIT")
            Place(iWorkbook, lDp, iWorkbook.DataProviders, iRequest)
            ApplyVariableValuesFromRequest(iWorkbook, iRequest)
            UpdateSubmitted(iWorkbook)
        End Sub

        ''' <summary>
        ''' Puts a data provider where the front end has it, into the list given (the workbook's
        ''' data providers or those on unknown queries): SET_DATA_PROVIDER drops the one of the
        ''' same name and sets the new one last (a copy too, whatever POSITION it sends);
        ''' RESET_DATA_PROVIDER keeps the place of the one it resets, else takes POSITION.
        ''' </summary>
        Private Shared Sub Place(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, ByVal cList As List(Of DataProviderState), ByVal iRequest As ServerRequest)
            Dim lOld As DataProviderState = If(iWorkbook.DataProvider(iDp.Name), iWorkbook.Unknown.Find(Function(d) d.Name = iDp.Name))
            iWorkbook.DataProviders.Remove(lOld)
            iWorkbook.Unknown.Remove(lOld)
            If iRequest.Command = "SET_DATA_PROVIDER" OrElse (lOld Is Nothing AndAlso iRequest("POSITION") = "") Then
                iDp.Position = Integer.MaxValue
            ElseIf lOld IsNot Nothing Then
                iDp.Position = lOld.Position
            Else
                iDp.Position = CInt(Val(iRequest("POSITION")))
                For Each lOther As DataProviderState In iWorkbook.DataProviders.Concat(iWorkbook.Unknown)
                    If lOther.Position >= iDp.Position Then lOther.Position += 1
                Next
            End If
            cList.Add(iDp)
            iWorkbook.Renumber()
        End Sub

        ''' <summary>
        ''' A query or view the server does not know: the message, and the data provider holds
        ''' its place as in the front end (a reset that fails leaves the one it would reset).
        ''' </summary>
        Private Sub NotFound(ByVal iWorkbook As WorkbookState, ByVal iRequest As ServerRequest, ByVal iName As String, ByVal tMessages As BICS_PROV_T_MESSAGE)
            AddMessage(tMessages, "001", iName)
            If iRequest.Command = "SET_DATA_PROVIDER" OrElse iWorkbook.DataProvider(iRequest("DATA_PROVIDER")) Is Nothing Then
                Place(iWorkbook, New DataProviderState With {.Name = iRequest("DATA_PROVIDER")}, iWorkbook.Unknown, iRequest)
            End If
        End Sub

        ''' <summary>
        ''' A variable value that comes with the assignment (VAR_NAME, VAR_VALUE).
        ''' </summary>
        Private Sub ApplyVariableValuesFromRequest(ByVal iWorkbook As WorkbookState, ByVal iRequest As ServerRequest)
            If iRequest("VAR_NAME") <> "" Then
                iWorkbook.VariableValues(iRequest("VAR_NAME")) = New List(Of Selection)(New Selection() {New Selection With {.Low = iRequest("VAR_VALUE")}})
            End If
        End Sub

        ''' <summary>
        ''' The variables count as submitted when every mandatory variable of the workbook's
        ''' queries has a value (variables without one take the user's personalized values).
        ''' </summary>
        Friend Sub UpdateSubmitted(ByVal iWorkbook As WorkbookState)
            Dim lSubmitted As Boolean = True
            ApplyPersonalizedValues(iWorkbook)
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                Dim lValues As List(Of Selection) = Nothing
                If lVariable.Key.Mandatory AndAlso Not (iWorkbook.VariableValues.TryGetValue(lVariable.Key.Name, lValues) AndAlso lValues.Count > 0) Then
                    lSubmitted = False
                End If
            Next
            iWorkbook.VariablesSubmitted = lSubmitted
        End Sub

        ''' <summary>
        ''' A data provider on a saved view: its query with the view's navigation.
        ''' </summary>
        Friend Function ViewDataProvider(ByVal iName As String, ByVal iView As SavedView) As DataProviderState
            Dim lDp As DataProviderState = NewDataProvider(iName, iView.Query)
            lDp.Navigation = iView.Navigation.Clone()
            lDp.ViewId = iView.Name
            lDp.ViewText = iView.Text
            Return lDp
        End Function

        Friend Function FindView(ByVal iName As String) As SavedView
            Dim lView As Object = Nothing
            If Store.Objects("VIEW").TryGetValue(If(iName, ""), lView) Then Return CType(lView, SavedView)
            Return Nothing
        End Function

        ''' <summary>
        ''' INIT: (re)builds the workbook from the page the front end sends: data providers it
        ''' does not have yet are set from their query, or view, and the navigation their
        ''' definition carries; variable values come from the page when the workbook has none,
        ''' from the start variant, and from the values the front end set (ApplyInitVariables).
        ''' </summary>
        Private Sub Init(ByVal iWorkbook As WorkbookState, ByVal iRequest As ServerRequest, ByVal tMessages As BICS_PROV_T_MESSAGE)
            Dim lPage As XElement = Nothing
            If iRequest("PAGE_DEFINITION") <> "" Then lPage = XElement.Parse(iRequest("PAGE_DEFINITION"))
            If lPage IsNot Nothing Then
                Dim lProviders As XElement = lPage.Element("T_DATAPROVIDER")
                If lProviders IsNot Nothing Then
                    For Each lDefinition As XElement In lProviders.Elements("RSR_SX_DATAPROVIDER")
                        Dim lName As String = ServerModel.Child(lDefinition, "NAME")
                        If iWorkbook.DataProvider(lName) IsNot Nothing Then Continue For
                        Dim lDp As DataProviderState = Nothing
                        Dim lPosition As Integer = If(ServerModel.Child(lDefinition, "POSITION") = "", iWorkbook.DataProviders.Count, CInt(Val(ServerModel.Child(lDefinition, "POSITION"))))
                        Dim lView As SavedView = FindView(ServerModel.Child(lDefinition, "QUERY_VIEW"))
                        If lView IsNot Nothing Then
                            lDp = ViewDataProvider(lName, lView)
                        Else
                            Dim lQuery As QueryDefinition = FindQuery(ServerModel.Child(lDefinition, "QUERY"))
                            If lQuery Is Nothing Then
                                AddMessage(tMessages, "001", ServerModel.Child(lDefinition, "QUERY"))
                                ' It holds its place all the same, as in the front end.
                                If Not iWorkbook.Unknown.Exists(Function(d) d.Name = lName) Then iWorkbook.Unknown.Add(New DataProviderState With {.Name = lName, .Position = lPosition})
                                Continue For
                            End If
                            lDp = NewDataProvider(lName, lQuery)
                        End If
                        ApplyDataProviderDefinition(lDp, lDefinition)
                        lDp.Position = lPosition
                        iWorkbook.DataProviders.Add(lDp)
                    Next
                    iWorkbook.Renumber()
                End If
                Dim lContainer As XElement = lPage.Element("S_VARIABLECONTAINER")
                If lContainer IsNot Nothing AndAlso iWorkbook.VariableValues.Count = 0 Then
                    ReadVariableValues(iWorkbook, lContainer)
                End If
            End If
            If iRequest("RRI") = "X" Then OpenJumpTargets(iWorkbook)
            ApplyInitVariables(iWorkbook, lPage, iRequest, tMessages)
            UpdateSubmitted(iWorkbook)
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                lDp.LastRefreshed = DateTime.Now
            Next
        End Sub

        ''' <summary>
        ''' Takes the values of a CONTAINER's T_VALUE rows as the workbook's variable values.
        ''' </summary>
        Friend Sub ReadVariableValues(ByVal iWorkbook As WorkbookState, ByVal iContainer As XElement)
            Dim lValues As XElement = iContainer.Element("T_VALUE")
            If lValues Is Nothing Then Return
            For Each lValue As XElement In lValues.Elements("RSR_S_VARIABLE_VALUES")
                Dim lVarId As XElement = lValue.Element("VAR_ID")
                If lVarId Is Nothing Then Continue For
                Dim lSelections As New List(Of Selection)
                Dim lRanges As XElement = lValue.Element("VALUES")
                If lRanges IsNot Nothing Then
                    For Each lRange As XElement In lRanges.Elements("RSRRANGEEXT")
                        Dim lSelection As Selection = Selection.FromRange(lRange)
                        If lSelection IsNot Nothing Then lSelections.Add(lSelection)
                    Next
                End If
                If lSelections.Count > 0 Then iWorkbook.VariableValues(ServerModel.Child(lVarId, "VNAM")) = lSelections
            Next
        End Sub

        ''' <summary>
        ''' The navigation a data provider's definition (RSR_SX_DATAPROVIDER) carries: axes and
        ''' positions, presentations, hierarchies, sorting and filters of its dimensions, and the
        ''' visibility and order of its structure members.
        ''' </summary>
        Private Sub ApplyDataProviderDefinition(ByVal iDp As DataProviderState, ByVal iDefinition As XElement)
            iDp.ResultOffline = ServerModel.Child(iDefinition, "PROFF") = "X"
            iDp.ReferenceView = ServerModel.Child(iDefinition, "RQV") = "X"
            iDp.CellLimit = ServerModel.Child(iDefinition, "CELL_LIMIT")
            Dim lRequest As XElement = iDefinition.Element("REQUEST")
            If lRequest Is Nothing OrElse lRequest.Element("DIM") Is Nothing OrElse Not lRequest.Element("DIM").HasElements Then Return
            Dim lNav As NavigationState = iDp.Navigation
            For Each lDim As XElement In lRequest.Element("DIM").Elements("RRX_XLS_DIM")
                Dim lDimension As DimensionState = Nothing
                If Not lNav.Dimensions.TryGetValue(ServerModel.Child(lDim, "IOBJNM"), lDimension) Then Continue For
                lDimension.Axis = If(ServerModel.Child(lDim, "AXIS") = "X" OrElse ServerModel.Child(lDim, "AXIS") = "Y", ServerModel.Child(lDim, "AXIS"), "")
                lDimension.Position = CInt(Val(ServerModel.Child(lDim, "POSIT")))
                If Not lDimension.IsStructure AndAlso ServerModel.Child(lDim, "IOBJPRSNT") <> "" Then lDimension.Presentation = ServerModel.Child(lDim, "IOBJPRSNT")
                lDimension.HierarchyActive = ServerModel.Child(lDim, "HRY_ACTIVE") = "X"
                If ServerModel.Child(lDim, "HIENM") <> "" Then lDimension.HierarchyName = ServerModel.Child(lDim, "HIENM")
                lDimension.Suppression = ServerModel.Child(lDim, "NOSUMS")
                If ServerModel.Child(lDim, "S_TYP") <> "" Then lDimension.SortType = ServerModel.Child(lDim, "S_TYP")
                If ServerModel.Child(lDim, "S_DIR") <> "" Then lDimension.SortDirection = ServerModel.Child(lDim, "S_DIR")
                lDimension.SortObject = ServerModel.Child(lDim, "S_OBJ")
                lDimension.Filters.Clear()
            Next
            For Each lAxis As String In New String() {"X", "Y", ""}
                NavigationState.Renumber(lNav.AxisDimensions(lAxis))
            Next
            Dim lCons As XElement = lRequest.Element("CON")
            Dim lFacs As XElement = lRequest.Element("FAC")
            If lCons IsNot Nothing AndAlso lFacs IsNot Nothing Then
                For Each lCon As XElement In lCons.Elements("RRX_CON")
                    Dim lDimension As DimensionState = Nothing
                    If ServerModel.Child(lCon, "CONTYPE") <> "3" OrElse Not lNav.Dimensions.TryGetValue(ServerModel.Child(lCon, "IOBJNM"), lDimension) OrElse lDimension.IsStructure Then Continue For
                    For Each lFac As XElement In lFacs.Elements("RRX_FAC")
                        If ServerModel.Child(lFac, "ELTUID") <> ServerModel.Child(lCon, "ELTUID") Then Continue For
                        Dim lLow As String = If(ServerModel.Child(lFac, "LOW") <> "", ServerModel.Child(lFac, "LOW"), ServerModel.Child(lFac, "LOWEXT"))
                        lDimension.Filters.Add(New Selection With {.Sign = If(ServerModel.Child(lFac, "SIGN") = "E", "E", "I"), .Opt = If(ServerModel.Child(lFac, "OPT") = "", "EQ", ServerModel.Child(lFac, "OPT")), _
                                                                   .Low = lLow, .High = If(ServerModel.Child(lFac, "HIGH") <> "", ServerModel.Child(lFac, "HIGH"), ServerModel.Child(lFac, "HIGHEXT"))})
                    Next
                Next
            End If
            Dim lMems As XElement = lRequest.Element("MEM")
            If lMems IsNot Nothing Then
                Dim lOrder As New List(Of KeyValuePair(Of Integer, StructureMember))
                For Each lMem As XElement In lMems.Elements("RSR_XLS_S_MEM")
                    Dim lMember As StructureMember = lNav.Member(ServerModel.Child(lMem, "CHAVL"))
                    If lMember Is Nothing Then Continue For
                    lMember.Hidden = ServerModel.Child(lMem, "HIDDEN") = "X" OrElse ServerModel.Child(lMem, "HIDDEN") = "Y"
                    lOrder.Add(New KeyValuePair(Of Integer, StructureMember)(CInt(Val(ServerModel.Child(lMem, "POSIT"))), lMember))
                Next
                If lOrder.Count = lNav.Members.Count Then
                    lOrder.Sort(Function(a, b) a.Key.CompareTo(b.Key))
                    lNav.Members.Clear()
                    For Each lEntry As KeyValuePair(Of Integer, StructureMember) In lOrder
                        lNav.Members.Add(lEntry.Value)
                    Next
                End If
            End If
        End Sub

        Private Function CurrencyTranslations() As String
            Dim lCurrencies As New XElement("CURRENCY")
            Dim lTranslations As New XElement("TRANSLATION")
            For Each lObject As XElement In Model.Objects
                Select Case lObject.Name.LocalName
                    Case "currency"
                        lCurrencies.Add(E("RSW0_S_CURRENCIES", E("WAERS", ServerModel.Attr(lObject, "key")), E("TXTLG", ServerModel.Attr(lObject, "text"))))
                    Case "translation"
                        lTranslations.Add(E("RSW0_S_CURRENCIECONVERSIONS", E("CTTNM", ServerModel.Attr(lObject, "name")), _
                                            E("TCUR", ServerModel.Attr(lObject, "currency")), E("TXTLG", ServerModel.Attr(lObject, "text"))))
                End Select
            Next
            Return E("PAGE", lCurrencies, lTranslations).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' The long text of a message, its variables filled in, as item rows.
        ''' </summary>
        Private Function MessageInfo(ByVal iRequest As ServerRequest) As String
            Dim lText As String = MessageLongText(iRequest("MSGID"), iRequest("MSGNO"))
            If lText Is Nothing Then Return ""
            For i As Integer = 1 To 4
                lText = lText.Replace("&" & i.ToString(CultureInfo.InvariantCulture), iRequest("MSGV" & i.ToString(CultureInfo.InvariantCulture)))
            Next
            Return E("DATA", E("item", E("TDFORMAT", ""), E("TDLINE", lText))).ToString(SaveOptions.DisableFormatting)
        End Function

    End Class

End Namespace
