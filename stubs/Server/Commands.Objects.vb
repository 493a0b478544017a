' The stand-in back-end server's objects for the open and save dialogs of the front end: the
' workbooks, queries, query views, planning functions and planning sequences it holds, the
' workbooks saved through the save dialog, and the master data and hierarchies the value help
' lists. Its commands: INVOKE_SELECTOR, with which the front end reports a value help it ran (the
' picks follow as SET_FILTER or REMOVE_FILTER, Commands.Navigation.vb).

Namespace BackendStandIn

    ''' <summary>
    ''' An object of the server as the open and save dialogs list it. Kind is WORKBOOK, QUERY,
    ''' VIEW, PLANNINGFUNCTION or PLANNINGSEQUENCE.
    ''' </summary>
    Public Class ServerObject
        Public Kind As String
        Public Name As String
        Public Text As String
        Public InfoProvider As String = ""
        Public InfoProviderText As String = ""
        Public Folder As String = ""
    End Class

    ''' <summary>
    ''' A workbook saved on the server (under WORKBOOK): its key, description and folder. The
    ''' content stays with the front end.
    ''' </summary>
    Public Class SavedWorkbook
        Public Key As String
        Public Text As String
        Public Folder As String
        Public Owner As String
    End Class

    Partial Public Class BackendServer

        ''' <summary>
        ''' The objects of a kind: those of the data file and those saved on the server, a saved
        ''' workbook in place of the data file's one of the same key.
        ''' </summary>
        Public Function ServerObjects(ByVal iKind As String) As List(Of ServerObject)
            CheckOpen()
            Dim lResult As New List(Of ServerObject)
            Select Case iKind
                Case "QUERY"
                    For Each lQuery As QueryDefinition In Model.Queries.Values
                        lResult.Add(ObjectOnProvider(iKind, lQuery.Name, lQuery.Text, lQuery))
                    Next
                Case "VIEW"
                    For Each lEntry As KeyValuePair(Of String, Object) In Store.Objects("VIEW")
                        Dim lView As SavedView = CType(lEntry.Value, SavedView)
                        lResult.Add(ObjectOnProvider(iKind, lView.Name, lView.Text, lView.Query))
                    Next
                Case "WORKBOOK"
                    Dim lSaved As Dictionary(Of String, Object) = Store.Objects("WORKBOOK")
                    For Each lElement As XElement In Model.Objects
                        If lElement.Name.LocalName = "workbook" AndAlso Not lSaved.ContainsKey(ServerModel.Attr(lElement, "name")) Then
                            lResult.Add(New ServerObject With {.Kind = iKind, .Name = ServerModel.Attr(lElement, "name"), .Text = ServerModel.Attr(lElement, "text"), _
                                                               .Folder = ServerModel.Attr(lElement, "folder")})
                        End If
                    Next
                    For Each lEntry As KeyValuePair(Of String, Object) In lSaved
                        Dim lWorkbook As SavedWorkbook = CType(lEntry.Value, SavedWorkbook)
                        lResult.Add(New ServerObject With {.Kind = iKind, .Name = lWorkbook.Key, .Text = lWorkbook.Text, .Folder = lWorkbook.Folder})
                    Next
                Case "PLANNINGFUNCTION", "PLANNINGSEQUENCE"
                    For Each lElement As XElement In Model.Objects
                        If lElement.Name.LocalName = iKind.ToLowerInvariant() Then
                            lResult.Add(New ServerObject With {.Kind = iKind, .Name = ServerModel.Attr(lElement, "name"), .Text = ServerModel.Attr(lElement, "text")})
                        End If
                    Next
            End Select
            Return lResult
        End Function

        Private Function ObjectOnProvider(ByVal iKind As String, ByVal iName As String, ByVal iText As String, ByVal iQuery As QueryDefinition) As ServerObject
            Dim lObject As New ServerObject With {.Kind = iKind, .Name = iName, .Text = iText, .InfoProvider = iQuery.InfoProvider}
            Dim lProvider As InfoProvider = Nothing
            If Model.InfoProviders.TryGetValue(iQuery.InfoProvider, lProvider) Then lObject.InfoProviderText = lProvider.Text
            Return lObject
        End Function

        ''' <summary>
        ''' The folders workbooks are kept in, in the order they first appear.
        ''' </summary>
        Public Function WorkbookFolders() As List(Of String)
            Dim lFolders As New List(Of String)
            For Each lWorkbook As ServerObject In ServerObjects("WORKBOOK")
                If lWorkbook.Folder <> "" AndAlso Not lFolders.Contains(lWorkbook.Folder) Then lFolders.Add(lWorkbook.Folder)
            Next
            Return lFolders
        End Function

        ''' <summary>
        ''' Keeps a workbook under its key (a new one, or in place of the one of that key) and
        ''' returns the server's message about it.
        ''' </summary>
        Public Function SaveWorkbook(ByVal iKey As String, ByVal iText As String, ByVal iFolder As String) As String
            CheckOpen()
            Store.Objects("WORKBOOK")(iKey) = New SavedWorkbook With {.Key = iKey, .Text = iText, .Folder = iFolder, .Owner = pUser}
            Dim lMessages As New BICS_PROV_T_MESSAGE
            AddMessage(lMessages, "011", iText, iFolder)
            Dim lText As String = ""
            For Each lMessage As BICS_PROV_MESSAGE In lMessages
                lText = lMessage.Text
            Next
            Return lText
        End Function

        ''' <summary>
        ''' The master data of a characteristic, key and text, in the order of the data file;
        ''' empty for a name the server does not know.
        ''' </summary>
        Public Function CharacteristicValues(ByVal iName As String) As List(Of KeyValuePair(Of String, String))
            CheckOpen()
            Dim lResult As New List(Of KeyValuePair(Of String, String))
            Dim lCha As Characteristic = Nothing
            If iName IsNot Nothing AndAlso Model.Characteristics.TryGetValue(iName, lCha) Then
                For Each lKey As String In lCha.Keys
                    lResult.Add(New KeyValuePair(Of String, String)(lKey, lCha.TextOf(lKey)))
                Next
            End If
            Return lResult
        End Function

        ''' <summary>
        ''' The nodes of a hierarchy of a characteristic, each followed by those below it (the
        ''' values are its leaves); empty for a name the server does not know.
        ''' </summary>
        Public Function HierarchyNodes(ByVal iName As String, ByVal iHierarchy As String) As List(Of HierarchyNode)
            CheckOpen()
            Dim lResult As New List(Of HierarchyNode)
            Dim lCha As Characteristic = Nothing
            If iName IsNot Nothing AndAlso Model.Characteristics.TryGetValue(iName, lCha) Then
                Dim lOpen As New Stack(Of HierarchyNode)
                For Each lHierarchy As Hierarchy In lCha.Hierarchies
                    If lHierarchy.Name = iHierarchy Then lOpen.Push(lHierarchy.Root)
                Next
                While lOpen.Count > 0
                    Dim lNode As HierarchyNode = lOpen.Pop()
                    lResult.Add(lNode)
                    For i As Integer = lNode.Children.Count - 1 To 0 Step -1
                        lOpen.Push(lNode.Children(i))
                    Next
                End While
            End If
            Return lResult
        End Function

        Private Sub HandleObjects(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            If lRequest("APPLICATION") <> "" Then Return
            Select Case iCall.Command
                Case "INVOKE_SELECTOR"
                    ' The value help ran in the front end; its picks follow as SET_FILTER, or as
                    ' REMOVE_FILTER when none were left.
                    KnownDataProvider(Workbook(lRequest("WORKBOOK_NAME")), iCall)
                    iCall.Handled = True
            End Select
        End Sub

    End Class

End Namespace
