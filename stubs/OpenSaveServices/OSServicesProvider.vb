' Stand-in for the outside open/save services: the provider behind IOSServicesProvider, with its
' open and save dialogs (plain Windows Forms dialogs) over the objects of the stand-in back-end
' server of the open connection: workbooks, queries, query views, planning functions and planning
' sequences. Saved workbooks are kept on the server; their content stays with the host.

Namespace com.sap.bi.et.BExOpenSaveServices

    Friend Class OSServicesProvider
        Implements IOSServicesProvider

        Public Property B4HANA As Boolean Implements IOSServicesProvider.B4HANA

        ''' <summary>
        ''' Lists the server's objects of the type; the picked one comes back in ObjectInfo,
        ''' Nothing there when the dialog was cancelled. A failing server call comes as
        ''' OSServerErrorException with the failure inside.
        ''' </summary>
        Public Function OpenObject(ByVal iType As BExObjectType, ByVal iInitialObject As OSObjectInformation, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSOpenResult Implements IOSServicesProvider.OpenObject
            Dim lObjects As List(Of BackendStandIn.ServerObject)
            Try
                lObjects = com.sap.bi.et.Communication.CommunicationFactory.Server().ServerObjects(Kind(iType))
            Catch ex As Exception
                Throw New OSServerErrorException("The server's objects could not be read: " & ex.Message, ex)
            End Try
            Dim lResult As New OSOpenResult
            Using lForm As New OSDialog("OSOpenDialog", If(iTitle <> "", iTitle, "Open " & iType.ToString()), "Open", lObjects, Nothing)
                If iInitialObject IsNot Nothing Then lForm.Pick(iInitialObject.ObjTechName)
                If lForm.ShowDialog() = DialogResult.OK AndAlso lForm.Picked IsNot Nothing Then
                    lResult.ObjectInfo = Information(iType, lForm.Picked)
                End If
            End Using
            Return lResult
        End Function

        ''' <summary>
        ''' Asks the technical name (for a workbook its key iObjKey stands; picking an existing
        ''' one overwrites it), the description and, for a workbook, the folder. Nothing when the
        ''' dialog was cancelled. A failing server call comes as OSFatalServerMsgException.
        ''' </summary>
        Public Function SaveObjectAsNew(ByVal iType As BExObjectType, ByVal iObjKey As String, ByVal iText As String, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSSaveAsNewResult Implements IOSServicesProvider.SaveObjectAsNew
            Dim lObjects As List(Of BackendStandIn.ServerObject)
            Dim lFolders As New List(Of String)
            Try
                Dim lServer As BackendStandIn.BackendServer = com.sap.bi.et.Communication.CommunicationFactory.Server()
                lObjects = lServer.ServerObjects(Kind(iType))
                If iType = BExObjectType.Workbook Then lFolders = lServer.WorkbookFolders()
            Catch ex As Exception
                Throw New OSFatalServerMsgException("The server's objects could not be read: " & ex.Message)
            End Try
            If iFolder IsNot Nothing AndAlso iFolder.FolderID <> "" AndAlso Not lFolders.Contains(iFolder.FolderID) Then lFolders.Insert(0, iFolder.FolderID)
            Using lForm As New OSDialog("OSSaveDialog", If(iTitle <> "", iTitle, "Save " & iType.ToString()), "Save", lObjects, lFolders)
                lForm.SetNameAndText(If(iObjKey, ""), If(iText, ""), iType <> BExObjectType.Workbook)
                If iFolder IsNot Nothing Then lForm.Folder = iFolder.FolderID
                If lForm.ShowDialog() <> DialogResult.OK Then
                    Return Nothing
                End If
                Dim lResult As New OSSaveAsNewResult With {.SelectedFolderInfo = New OSFolderInformation With {.FolderID = lForm.Folder, .FolderText = lForm.Folder}}
                Dim lExisting As BackendStandIn.ServerObject = lObjects.Find(Function(o) o.Name = lForm.ObjectName)
                If lExisting IsNot Nothing Then
                    lResult.ObjectInfo = Information(iType, lExisting)
                    lResult.ObjectSelectedForOverwrite = True
                Else
                    lResult.ObjectInfo = New OSObjectInformation With {.ObjType = iType, .SubObjType = iType, .ObjKey = lForm.ObjectName, .ObjTechName = lForm.ObjectName}
                End If
                lResult.ObjectInfo.ObjText = lForm.ObjectText
                Return lResult
            End Using
        End Function

        Public Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult) Implements IOSServicesProvider.PostProcessSaveAsNew
            Dim lMessages As com.sap.bi.et.common.BExMsg.BExMessages = Nothing
            PostProcessSaveAsNew(iResult, lMessages)
        End Sub

        ''' <summary>
        ''' Keeps a saved workbook on the server under its key, text and folder, with the
        ''' server's message in eMessages. A query view is already on the server: the host's SAVE
        ''' stored it. A failing server call comes as OSFatalServerMsgException.
        ''' </summary>
        Public Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult, ByRef eMessages As com.sap.bi.et.common.BExMsg.BExMessages) Implements IOSServicesProvider.PostProcessSaveAsNew
            If iResult.ObjectInfo.ObjType <> BExObjectType.Workbook Then Return
            Dim lFolder As String = If(iResult.SelectedFolderInfo Is Nothing, "", iResult.SelectedFolderInfo.FolderID)
            Try
                eMessages = New com.sap.bi.et.common.BExMsg.BExMessages
                eMessages.Add(com.sap.bi.et.Communication.CommunicationFactory.Server().SaveWorkbook(iResult.ObjectInfo.ObjKey, iResult.ObjectInfo.ObjText, lFolder))
            Catch ex As Exception
                Throw New OSFatalServerMsgException("The workbook could not be saved: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The server's kind of objects for an object type.
        ''' </summary>
        Private Shared Function Kind(ByVal iType As BExObjectType) As String
            Select Case iType
                Case BExObjectType.Workbook
                    Return "WORKBOOK"
                Case BExObjectType.Query
                    Return "QUERY"
                Case BExObjectType.QueryView, BExObjectType.View
                    Return "VIEW"
                Case BExObjectType.Function_Plann
                    Return "PLANNINGFUNCTION"
                Case BExObjectType.Sequence
                    Return "PLANNINGSEQUENCE"
            End Select
            Return iType.ToString().ToUpperInvariant()
        End Function

        Private Shared Function Information(ByVal iType As BExObjectType, ByVal iObject As BackendStandIn.ServerObject) As OSObjectInformation
            Return New OSObjectInformation With {.ObjType = iType, .SubObjType = iType, .ObjKey = iObject.Name, .ObjTechName = iObject.Name, .ObjText = iObject.Text, _
                                                 .AttributeKey = iObject.InfoProvider, .AttributeText = iObject.InfoProviderText}
        End Function
    End Class

    ''' <summary>
    ''' The open and the save window: the list of objects (lvObjects, each item named by its
    ''' technical name), for saving the name (txtName), description (txtText) and folder
    ''' (cboFolder), and the buttons btnOK and btnCancel.
    ''' </summary>
    Friend Class OSDialog
        Inherits Form

        Private WithEvents pList As New ListView With {.Name = "lvObjects", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, _
                                                       .HideSelection = False, .MultiSelect = False, .HeaderStyle = ColumnHeaderStyle.Nonclickable}
        Private WithEvents pName As New TextBox With {.Name = "txtName", .Dock = DockStyle.Top}
        Private WithEvents pText As New TextBox With {.Name = "txtText", .Dock = DockStyle.Top}
        Private pFolder As New ComboBox With {.Name = "cboFolder", .Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private pOk As New Button With {.Name = "btnOK", .DialogResult = DialogResult.OK}
        Private pSaving As Boolean

        ''' <summary>
        ''' iFolders is Nothing for the open window.
        ''' </summary>
        Public Sub New(ByVal iName As String, ByVal iTitle As String, ByVal iAction As String, ByVal iObjects As List(Of BackendStandIn.ServerObject), ByVal iFolders As List(Of String))
            Name = iName
            Text = iTitle
            pSaving = iFolders IsNot Nothing
            ClientSize = New Size(480, 420)
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            pList.Columns.Add("Name", 200)
            pList.Columns.Add("Description", 250)
            For Each lObject As BackendStandIn.ServerObject In iObjects
                Dim lItem As New ListViewItem(lObject.Name) With {.Name = lObject.Name, .Tag = lObject}
                lItem.SubItems.Add(lObject.Text)
                pList.Items.Add(lItem)
            Next
            pOk.Text = iAction
            Dim lCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim lButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
            pOk.Location = New Point(ClientSize.Width - 170, 8)
            lCancel.Location = New Point(ClientSize.Width - 85, 8)
            lButtons.Controls.AddRange(New Control() {pOk, lCancel})
            Controls.Add(pList)
            If pSaving Then
                Dim lFields As New Panel With {.Dock = DockStyle.Bottom, .Height = 150, .Padding = New Padding(8)}
                pFolder.Items.AddRange(iFolders.ToArray())
                If pFolder.Items.Count > 0 Then pFolder.SelectedIndex = 0
                pFolder.Enabled = pFolder.Items.Count > 0
                ' Docked at the top in reverse order: name, description, folder.
                lFields.Controls.AddRange(New Control() {pFolder, New Label With {.Text = "Folder", .Dock = DockStyle.Top}, _
                                                         pText, New Label With {.Text = "Description", .Dock = DockStyle.Top}, _
                                                         pName, New Label With {.Text = "Technical Name", .Dock = DockStyle.Top}})
                Controls.Add(lFields)
            End If
            Controls.Add(lButtons)
            AcceptButton = pOk
            CancelButton = lCancel
            UpdateOk()
        End Sub

        Public Sub SetNameAndText(ByVal iName As String, ByVal iText As String, ByVal iNameEditable As Boolean)
            pName.ReadOnly = Not iNameEditable
            pName.Text = iName
            pText.Text = iText
            UpdateOk()
        End Sub

        Public Sub Pick(ByVal iName As String)
            Dim lIndex As Integer = pList.Items.IndexOfKey(If(iName, ""))
            If lIndex >= 0 Then pList.Items(lIndex).Selected = True
        End Sub

        ''' <summary>
        ''' The picked object, Nothing when none is.
        ''' </summary>
        Public ReadOnly Property Picked() As BackendStandIn.ServerObject
            Get
                For Each lItem As ListViewItem In pList.Items
                    If lItem.Selected Then Return CType(lItem.Tag, BackendStandIn.ServerObject)
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String
            Get
                Return pName.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property ObjectText() As String
            Get
                Return pText.Text.Trim()
            End Get
        End Property

        Public Property Folder() As String
            Get
                Return If(pFolder.SelectedItem Is Nothing, "", pFolder.SelectedItem.ToString())
            End Get
            Set(ByVal value As String)
                If pFolder.Items.Contains(If(value, "")) Then pFolder.SelectedItem = value
            End Set
        End Property

        ''' <summary>
        ''' Saving: picking an existing object takes its name, description and folder, so that
        ''' it is overwritten.
        ''' </summary>
        Private Sub pList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pList.SelectedIndexChanged
            If pSaving AndAlso Picked IsNot Nothing Then
                pName.Text = Picked.Name
                pText.Text = Picked.Text
                Folder = Picked.Folder
            End If
            UpdateOk()
        End Sub

        Private Sub pList_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles pList.ItemActivate
            If pOk.Enabled Then DialogResult = DialogResult.OK
        End Sub

        Private Sub pName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pName.TextChanged, pText.TextChanged
            UpdateOk()
        End Sub

        ''' <summary>
        ''' Opening needs a picked object, saving a name, and where the name is a fixed key (a
        ''' workbook) a description.
        ''' </summary>
        Private Sub UpdateOk()
            pOk.Enabled = If(pSaving, ObjectName <> "" AndAlso (Not pName.ReadOnly OrElse ObjectText <> ""), Picked IsNot Nothing)
        End Sub
    End Class

End Namespace
