' The stand-in back-end server's commands for jumps, documents and query views: the receivers of
' a cell (APPLICATION=RRI_GET_DYN_REC), the jump from a cell to a receiver (APPLICATION=RRI and
' CMD=RRI) with the opening of its target on an INIT with RRI=X, the links to the documents of
' an object or a cell (DOCUMENT_INTEGRATION_URL, DISPLAY_CELL_DOCUMENTS), the documents on the
' cells of a result (APPLICATION=GET_CELL_COMMENTS), and saving and listing query views (SAVE,
' GET_QUERY_VIEWS).

Namespace BackendStandIn

    ''' <summary>
    ''' A jump the server computed: the receiver's query and the selection of the cell the jump
    ''' started from, kept under its id until the target is opened.
    ''' </summary>
    Public Class JumpContext
        Public Id As String
        Public Query As QueryDefinition
        ''' <summary>
        ''' Characteristic (or structure) -> selection rows.
        ''' </summary>
        Public Selections As Dictionary(Of String, List(Of Selection))
    End Class

    Partial Public Class BackendServer

        ''' <summary>
        ''' The variable under which the front end sends the id of a jump with the assignment of
        ''' the jump's target (the parameter of the jump context).
        ''' </summary>
        Private Const cJumpVariable As String = "8BBS_ID"

        Private Sub HandleJumps(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            iCall.Handled = True
            Select Case lRequest("APPLICATION")
                Case "RRI_GET_DYN_REC"
                    iCall.Output = CellReceivers(iCall)
                    Return
                Case "RRI"
                    ' Without a jump the answer holds no PAGE, and the front end does not jump.
                    Dim lJump As JumpContext = NewJump(iCall)
                    iCall.Output = If(lJump Is Nothing, E("RRI"), JumpPage(lJump)).ToString(SaveOptions.DisableFormatting)
                    Return
                Case "GET_CELL_COMMENTS"
                    iCall.Output = CellComments(iCall)
                    Return
                Case "SERVICES"
                    Select Case iCall.Command
                        Case "GET_QUERY_VIEWS"
                            iCall.Output = QueryViews(lRequest)
                            Return
                        Case "DOCUMENT_INTEGRATION_URL"
                            iCall.Output = DocumentLink(iCall)
                            Return
                    End Select
                Case ""
                    Select Case iCall.Command
                        Case "RRI"
                            ' The jump as a link: the answer is its URL, "" without a jump.
                            Dim lJump As JumpContext = NewJump(iCall)
                            iCall.Output = If(lJump Is Nothing, "", JumpLink(lJump))
                            Return
                        Case "DISPLAY_CELL_DOCUMENTS"
                            iCall.Output = DocumentLink(iCall)
                            Return
                        Case "SAVE"
                            SaveView(iCall)
                            Return
                    End Select
            End Select
            iCall.Handled = False
        End Sub

        ''' <summary>
        ''' A link of the server's web front end (the data file's web element): the path and the
        ''' parameters, escaped.
        ''' </summary>
        Private Function WebLink(ByVal iPath As String, ByVal iParameters As List(Of KeyValuePair(Of String, String))) As String
            Dim lBase As String = ""
            For Each lObject As XElement In Model.Objects
                If lObject.Name.LocalName = "web" Then lBase = ServerModel.Attr(lObject, "url")
            Next
            Dim lPairs As New List(Of String)
            For Each lParameter As KeyValuePair(Of String, String) In iParameters
                lPairs.Add(Uri.EscapeDataString(lParameter.Key) & "=" & Uri.EscapeDataString(lParameter.Value))
            Next
            Return lBase & "/" & iPath & "?" & String.Join("&", lPairs)
        End Function

        Private Shared Function Pair(ByVal iName As String, ByVal iValue As String) As KeyValuePair(Of String, String)
            Return New KeyValuePair(Of String, String)(iName, If(iValue, ""))
        End Function

        Private Shared Function CopyOf(ByVal iSelections As List(Of Selection)) As List(Of Selection)
            Return iSelections.ConvertAll(Function(s) s.Clone())
        End Function

        ''' <summary>
        ''' The selection of a cell given by its result row and column, one of them 0 for a
        ''' header cell of the other axis; Nothing when the result has no such cell.
        ''' </summary>
        Private Function CellContext(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, ByVal iRow As Integer, ByVal iColumn As Integer) As Dictionary(Of String, List(Of Selection))
            If iRow <= 0 AndAlso iColumn <= 0 Then Return Nothing
            Dim lResult As ResultSet = ComputeResult(iWorkbook, iDp)
            Dim lCell As GridCell = lResult.Cells.Find(Function(c) (c.CellType = "D" OrElse c.CellType = "E") AndAlso _
                                                           (iRow <= 0 OrElse c.Row = iRow) AndAlso (iColumn <= 0 OrElse c.Column = iColumn))
            If lCell Is Nothing Then Return Nothing
            Return CellContext(iWorkbook, iDp, lResult, lCell, iRow > 0, iColumn > 0)
        End Function

        ''' <summary>
        ''' The selection of a data cell: the query's fixed filters, the variable values and the
        ''' data provider's filters, then the characteristic values and structure members of
        ''' the headers of its row and column.
        ''' </summary>
        Private Function CellContext(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState, ByVal iResult As ResultSet, ByVal iCell As GridCell, ByVal iWithRow As Boolean, ByVal iWithColumn As Boolean) As Dictionary(Of String, List(Of Selection))
            Dim lContext As New Dictionary(Of String, List(Of Selection))
            For Each lFilter As KeyValuePair(Of String, String) In iDp.Query.Filters
                lContext(lFilter.Key) = New List(Of Selection)(New Selection() {New Selection With {.Low = lFilter.Value}})
            Next
            For Each lVariable As QueryVariable In iDp.Query.Variables
                Dim lValues As List(Of Selection) = Nothing
                If iWorkbook.VariableValues.TryGetValue(lVariable.Name, lValues) AndAlso lValues.Count > 0 Then
                    lContext(lVariable.Characteristic) = CopyOf(lValues)
                End If
            Next
            For Each lDimension As DimensionState In iDp.Navigation.Dimensions.Values
                If Not lDimension.IsStructure AndAlso lDimension.Filters.Count > 0 Then lContext(lDimension.Name) = CopyOf(lDimension.Filters)
            Next
            For Each lHeader As GridCell In iResult.Cells
                If lHeader.CellType <> "CK" AndAlso lHeader.CellType <> "CT" AndAlso lHeader.CellType <> "S" Then Continue For
                ' A result has no value of its own.
                If String.IsNullOrEmpty(lHeader.ChavlExt) OrElse lHeader.Iobjnm Is Nothing Then Continue For
                If (iWithRow AndAlso lHeader.Y = iCell.Y AndAlso lHeader.X < iCell.X) OrElse (iWithColumn AndAlso lHeader.X = iCell.X AndAlso lHeader.Y < iCell.Y) Then
                    lContext(lHeader.Iobjnm) = New List(Of Selection)(New Selection() {New Selection With {.Low = lHeader.ChavlExt}})
                End If
            Next
            Return lContext
        End Function

        ''' <summary>
        ''' The single values of a selection (one including EQ row), characteristics in the
        ''' order of the InfoProvider, the structure member last.
        ''' </summary>
        Private Function SingleValues(ByVal iQuery As QueryDefinition, ByVal iContext As Dictionary(Of String, List(Of Selection))) As List(Of KeyValuePair(Of String, String))
            Dim lResult As New List(Of KeyValuePair(Of String, String))
            Dim lNames As New List(Of String)(Model.InfoProviders(iQuery.InfoProvider).Columns)
            If Not String.IsNullOrEmpty(iQuery.StructureName) Then lNames.Add(iQuery.StructureName)
            For Each lName As String In lNames
                Dim lSelections As List(Of Selection) = Nothing
                If iContext.TryGetValue(lName, lSelections) AndAlso lSelections.Count = 1 AndAlso lSelections(0).Sign = "I" AndAlso lSelections(0).Opt = "EQ" Then
                    lResult.Add(Pair(lName, lSelections(0).Low))
                End If
            Next
            Return lResult
        End Function

        ''' <summary>
        ''' RRI_GET_DYN_REC: the receivers of the data provider's query for a cell of its
        ''' result; none when the result has no such cell.
        ''' </summary>
        Private Function CellReceivers(ByVal iCall As ServerCall) As String
            Dim lRequest As ServerRequest = iCall.Request
            Dim lList As New XElement("T_LIST")
            Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
            Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
            If lDp IsNot Nothing AndAlso lDp.Query.Receivers.Count > 0 AndAlso _
                    CellContext(lWorkbook, lDp, CInt(Val(lRequest("DATA_ROW"))), CInt(Val(lRequest("DATA_COLUMN")))) IsNot Nothing Then
                lList = WriteReceivers(lDp.Query, "T_LIST")
            End If
            Return E("RECIEVERS", lList).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' RRI: the jump from a cell (DATA_ROW, DATA_COLUMN) to a receiver of the data
        ''' provider's query (RECIEVER, the first when not given), kept under a new id; Nothing
        ''' with a message when the cell has no such receiver.
        ''' </summary>
        Private Function NewJump(ByVal iCall As ServerCall) As JumpContext
            Dim lRequest As ServerRequest = iCall.Request
            Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
            Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
            If lDp Is Nothing Then Return Nothing
            Dim lNumber As Integer = If(lRequest("RECIEVER") = "", 1, CInt(Val(lRequest("RECIEVER"))))
            Dim lContext As Dictionary(Of String, List(Of Selection)) = Nothing
            If lNumber >= 1 AndAlso lNumber <= lDp.Query.Receivers.Count Then
                lContext = CellContext(lWorkbook, lDp, CInt(Val(lRequest("DATA_ROW"))), CInt(Val(lRequest("DATA_COLUMN"))))
            End If
            If lContext Is Nothing Then
                AddMessage(iCall.Messages, "009", lDp.Query.Name)
                Return Nothing
            End If
            Dim lTargetName As String = ServerModel.Attr(lDp.Query.Receivers(lNumber - 1), "query")
            Dim lTarget As QueryDefinition = FindQuery(lTargetName)
            If lTarget Is Nothing Then
                AddMessage(iCall.Messages, "001", lTargetName)
                Return Nothing
            End If
            Dim lJumps As Dictionary(Of String, Object) = Store.Objects("JUMP")
            SyncLock lJumps
                Dim lJump As New JumpContext With {.Id = (lJumps.Count + 1).ToString("000000", CultureInfo.InvariantCulture), .Query = lTarget, .Selections = lContext}
                lJumps(lJump.Id) = lJump
                Return lJump
            End SyncLock
        End Function

        ''' <summary>
        ''' The link that opens the jump's target in the web front end.
        ''' </summary>
        Private Function JumpLink(ByVal iJump As JumpContext) As String
            Return WebLink("jump", New List(Of KeyValuePair(Of String, String))(New KeyValuePair(Of String, String)() { _
                               Pair("QUERY", iJump.Query.Name), Pair(cJumpVariable, iJump.Id)}))
        End Function

        ''' <summary>
        ''' The context of a jump: the target query and its InfoProvider, the parameter that
        ''' carries the jump's id, and its link.
        ''' </summary>
        Private Function JumpPage(ByVal iJump As JumpContext) As XElement
            Return E("PAGE", E("GENUNIID", ""), E("COMPID", iJump.Query.Name), E("INFOCUBE", iJump.Query.InfoProvider), E("TEMPLATE_ID", ""), _
                     E("PARAM_NAME", cJumpVariable), E("PARAM_VALUE", iJump.Id), E("URL", JumpLink(iJump)), E("RETURN_TYPE", "Q"))
        End Function

        ''' <summary>
        ''' INIT with RRI=X: the data providers on the query of the jump whose id came with
        ''' their assignment (variable 8BBS_ID) take the selection of the jump's cell as filters.
        ''' </summary>
        Friend Sub OpenJumpTargets(ByVal iWorkbook As WorkbookState)
            Dim lIds As List(Of Selection) = Nothing
            If Not iWorkbook.VariableValues.TryGetValue(cJumpVariable, lIds) Then Return
            iWorkbook.VariableValues.Remove(cJumpVariable)
            For Each lId As Selection In lIds
                Dim lObject As Object = Nothing
                If Not Store.Objects("JUMP").TryGetValue(lId.Low, lObject) Then Continue For
                Dim lJump As JumpContext = CType(lObject, JumpContext)
                For Each lDp As DataProviderState In iWorkbook.DataProviders
                    If lDp.Query.Name <> lJump.Query.Name Then Continue For
                    For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lJump.Selections
                        Dim lDimension As DimensionState = Nothing
                        If lDp.Navigation.Dimensions.TryGetValue(lEntry.Key, lDimension) AndAlso Not lDimension.IsStructure Then
                            lDimension.Filters = CopyOf(lEntry.Value)
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' DOCUMENT_INTEGRATION_URL and DISPLAY_CELL_DOCUMENTS: the link to the documents of an
        ''' object (META: OBJNM of type TLOGO), of a characteristic value (MSD: OBJNM, CHAVL) or
        ''' of a cell (TRAN: DATA_ROW, DATA_COLUMN of the view VIEWNM or of the data provider).
        ''' </summary>
        Private Function DocumentLink(ByVal iCall As ServerCall) As String
            Dim lRequest As ServerRequest = iCall.Request
            Dim lParameters As New List(Of KeyValuePair(Of String, String))
            lParameters.Add(Pair("DOCTYPE", lRequest("DOCTYPE")))
            Select Case lRequest("DOCTYPE")
                Case "TRAN"
                    Dim lWorkbook As WorkbookState
                    Dim lDp As DataProviderState
                    If lRequest("VIEWNM") <> "" Then
                        Dim lView As SavedView = FindView(lRequest("VIEWNM"))
                        If lView Is Nothing Then
                            AddMessage(iCall.Messages, "001", lRequest("VIEWNM"))
                            Return ""
                        End If
                        lWorkbook = New WorkbookState With {.Name = ""}
                        lDp = ViewDataProvider(lView.Name, lView)
                    Else
                        lWorkbook = Workbook(lRequest("WORKBOOK_NAME"))
                        lDp = KnownDataProvider(lWorkbook, iCall)
                        If lDp Is Nothing Then Return ""
                    End If
                    Dim lContext As Dictionary(Of String, List(Of Selection)) = CellContext(lWorkbook, lDp, CInt(Val(lRequest("DATA_ROW"))), CInt(Val(lRequest("DATA_COLUMN"))))
                    If lContext Is Nothing Then Return ""
                    lParameters.Add(Pair("INFOCUBE", lDp.Query.InfoProvider))
                    lParameters.AddRange(SingleValues(lDp.Query, lContext))
                Case "MSD"
                    lParameters.Add(Pair("OBJNM", lRequest("OBJNM")))
                    lParameters.Add(Pair("CHAVL", lRequest("CHAVL")))
                Case Else
                    lParameters.Add(Pair("TLOGO", lRequest("TLOGO")))
                    lParameters.Add(Pair("OBJNM", lRequest("OBJNM")))
            End Select
            Return WebLink("documents", lParameters)
        End Function

        ''' <summary>
        ''' GET_CELL_COMMENTS: the texts of the documents on the data cells of the data
        ''' provider's result. A document of type TRAN lies on the cells whose selection has
        ''' each of its values (keys "CHARACTERISTIC=KEY ...") and its structure member, if it
        ''' names one.
        ''' </summary>
        Private Function CellComments(ByVal iCall As ServerCall) As String
            Dim lComments As New XElement("COMMENTS")
            Dim lWorkbook As WorkbookState = Workbook(iCall.Request("WORKBOOK_NAME"))
            Dim lDp As DataProviderState = KnownDataProvider(lWorkbook, iCall)
            If lDp Is Nothing Then Return lComments.ToString(SaveOptions.DisableFormatting)
            Dim lDocuments As List(Of XElement) = Model.Objects.FindAll(Function(o) o.Name.LocalName = "document" AndAlso ServerModel.Attr(o, "type") = "TRAN")
            Dim lResult As ResultSet = ComputeResult(lWorkbook, lDp)
            For Each lCell As GridCell In lResult.Cells
                If lCell.CellType <> "D" Then Continue For
                Dim lValues As New Dictionary(Of String, String)
                For Each lValue As KeyValuePair(Of String, String) In SingleValues(lDp.Query, CellContext(lWorkbook, lDp, lResult, lCell, True, True))
                    lValues(lValue.Key) = lValue.Value
                Next
                For Each lDocument As XElement In lDocuments
                    Dim lOnCell As Boolean = True
                    For Each lKey As String In ServerModel.Attr(lDocument, "keys").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim lParts As String() = lKey.Split("="c)
                        Dim lValue As String = Nothing
                        If Not (lValues.TryGetValue(lParts(0), lValue) AndAlso lValue = lParts(1)) Then lOnCell = False
                    Next
                    Dim lMember As String = ServerModel.Attr(lDocument, "member")
                    Dim lCellMember As String = Nothing
                    If lMember <> "" AndAlso Not (lValues.TryGetValue(If(lDp.Query.StructureName, ""), lCellMember) AndAlso lCellMember = lMember) Then lOnCell = False
                    If lOnCell Then
                        lComments.Add(E("RSR_S_CELL_COMMENT", E("X", lCell.X), E("Y", lCell.Y), E("ROW", lCell.Row), E("COLUMN", lCell.Column), _
                                        E("NAME", ServerModel.Attr(lDocument, "name")), E("TEXT", ServerModel.Attr(lDocument, "text"))))
                    End If
                Next
            Next
            Return lComments.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' SAVE: saves the data provider's query and navigation as the view TECH_NAME with the
        ''' text DESCRIPTION; a view of that name is replaced only with OVERWRITE. BOOKMARK marks
        ''' a bookmark.
        ''' </summary>
        Private Sub SaveView(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            Dim lDp As DataProviderState = KnownDataProvider(Workbook(lRequest("WORKBOOK_NAME")), iCall)
            If lDp Is Nothing Then Return
            Dim lName As String = lRequest("TECH_NAME")
            If FindView(lName) IsNot Nothing AndAlso lRequest("OVERWRITE") <> "X" Then
                AddMessage(iCall.Messages, "030", lName)
                Return
            End If
            Store.Objects("VIEW")(lName) = New SavedView With {.Name = lName, .Text = lRequest("DESCRIPTION"), .Query = lDp.Query, _
                                                                .Navigation = lDp.Navigation.Clone(), .Owner = User, .Bookmark = lRequest("BOOKMARK") = "X"}
        End Sub

        ''' <summary>
        ''' GET_QUERY_VIEWS: the views of the query (only the user's with SELECT_OWN_VIEWS,
        ''' bookmarks only with SELECT_BOOKMARK_VIEWS, listed first), by name.
        ''' </summary>
        Private Function QueryViews(ByVal iRequest As ServerRequest) As String
            Dim lViews As New List(Of SavedView)
            For Each lObject As Object In Store.Objects("VIEW").Values
                Dim lView As SavedView = CType(lObject, SavedView)
                If lView.Query.Name <> iRequest("QUERY") Then Continue For
                If iRequest("SELECT_OWN_VIEWS") = "X" AndAlso lView.Owner <> User Then Continue For
                If lView.Bookmark AndAlso iRequest("SELECT_BOOKMARK_VIEWS") <> "X" Then Continue For
                lViews.Add(lView)
            Next
            lViews.Sort(Function(a, b) If(a.Bookmark <> b.Bookmark, b.Bookmark.CompareTo(a.Bookmark), String.CompareOrdinal(a.Name, b.Name)))
            Dim lList As New XElement("VIEWS")
            For Each lView As SavedView In lViews
                lList.Add(E("RSZW_S_VIEW_INFO", E("VIEWID", lView.Name), E("TXTLG", lView.Text), E("COMPID", lView.Query.Name), E("OWNER", lView.Owner)))
            Next
            Return lList.ToString(SaveOptions.DisableFormatting)
        End Function

    End Class

End Namespace
