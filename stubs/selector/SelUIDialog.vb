' Stand-in for the outside value-help selector dialog: a plain Windows Forms dialog that lists
' the values of a characteristic (from the stand-in server's master data, or from the value source
' the library sets on the context), lets the user pick one or several of them, and returns the
' picked ones in Selections. Single values and, when the context asks for a hierarchy, its nodes;
' no searches. Preselected rows the list cannot show (ranges, excluded values) are kept as they are.

Namespace com.sap.bi.et.selector.BExSelectorDialog

    Public Class SelUIDialog

        ''' <summary>
        ''' Kept only: the dialog offers no input of values beyond those it lists.
        ''' </summary>
        Public Shared Property IsNonExisitngMasterDataValuesSupported As Boolean

        Public Property SelectorContext As ISelContext

        Public Property Selections As ISelFullSelectedValues

        ''' <summary>
        ''' Shows the values of the context's characteristic: those of the context's ValueSource
        ''' when there is one, else the master data of the server, followed by the values
        ''' SelGetMetaData.lDtTable holds for it in a column of its name. With the hierarchy
        ''' active the hierarchy's nodes come first, each followed by those below it. The single
        ''' values and nodes of Selections (else of the context's selections) come picked; their
        ''' other rows (ranges, excluded values, values of another hierarchy or not listed) are
        ''' kept. With OK the picked values, in list order, and the kept rows replace Selections,
        ''' the context's too, and True is returned; Cancel returns False and leaves them. One
        ''' value or several can be picked, as the ValueMultiplicity of the characteristic says.
        ''' </summary>
        Public Function ShowSelector() As Boolean
            Dim lObject As ISelInfoObject = SelectorContext.SelectionObject
            Dim lPreselected As ISelFullSelectedValues = If(Selections, SelectorContext.Selections)
            Dim lHierarchy As String = ""
            If lObject.IsHierarchyActive AndAlso TypeOf lObject Is SelInfoObject Then lHierarchy = If(CType(lObject, SelInfoObject).HierarchyName, "")
            Dim lValues As List(Of SelectorValue) = LoadValues(lObject, lHierarchy)
            Dim lKept As New List(Of ISelFullSelectedValue)
            Using lForm As New SelectorForm(lObject.Name, lValues, lObject.ValueMultiplicity = SELTMultiplicity.Multiple)
                If lPreselected IsNot Nothing Then
                    For Each lValue As ISelFullSelectedValue In lPreselected
                        Dim lKey As String = lValue.ValueLowInt
                        Dim lListed As SelectorValue = lValues.Find(Function(v) v.Key = lKey)
                        If lListed IsNot Nothing AndAlso lValue.ValueSign <> "E" AndAlso (lValue.ValueOperator = "EQ" OrElse lValue.ValueOperator = "") AndAlso _
                           (String.IsNullOrEmpty(lValue.HierName) OrElse lValue.HierName = lHierarchy) AndAlso _
                           (String.IsNullOrEmpty(lValue.NodeIObjName) OrElse lValue.NodeIObjName = lListed.Node) Then
                            lForm.Preselect(lKey)
                        Else
                            lKept.Add(lValue)
                        End If
                    Next
                End If
                If lForm.ShowDialog() <> DialogResult.OK Then
                    Return False
                End If
                Dim lResult As New SelFullSelectedValues
                For Each lValue As SelectorValue In lForm.Picked
                    Dim lSelected As ISelFullSelectedValue = lResult.CreateSelectedValue()
                    lSelected.InfoObjectName = lObject.Name
                    lSelected.ValueLowInt = lValue.Key
                    lSelected.ValueLowIntNC = lValue.Key
                    lSelected.ValueLowExt = lValue.External
                    lSelected.ValueLowExtNC = lValue.External
                    lSelected.ValueLowText = lValue.Text
                    lSelected.ValueHighInt = ""
                    lSelected.ValueHighIntNC = ""
                    lSelected.ValueHighExt = ""
                    lSelected.ValueHighText = ""
                    lSelected.ValueOperator = "EQ"
                    lSelected.ValueSign = "I"
                    If lValue.Node IsNot Nothing Then
                        lSelected.NodeIObjName = lValue.Node
                        lSelected.HierName = lHierarchy
                    End If
                    lResult.Add(lSelected)
                Next
                For Each lValue As ISelFullSelectedValue In lKept
                    lResult.Add(lValue)
                Next
                Selections = lResult
                SelectorContext.Selections = lResult
                Return True
            End Using
        End Function

        Private Function LoadValues(ByVal iObject As ISelInfoObject, ByVal iHierarchy As String) As List(Of SelectorValue)
            Dim lValues As New List(Of SelectorValue)
            Dim lSource As ISelGetMetaData = SelectorContext.ValueSource
            If lSource IsNot Nothing Then
                If lSource.SupportsValues = SELTSupport.SELTSupportYes Then
                    lSource.LoadValues(iObject, Nothing, Nothing)
                    Dim lList As ISelSelectionValues = lSource.ValuesCOM
                    For i As Integer = 0 To lList.Count - 1
                        Dim lValue As ISelSelectionValue = lList.Item(i)
                        lValues.Add(New SelectorValue With {.Key = lValue.InternalValue, .External = lValue.ExternalValueNC, .Text = lValue.DisplayText, _
                                                            .Display = lValue.DisplayText})
                    Next
                End If
                Return lValues
            End If
            Dim lKeys As New List(Of String)
            If iHierarchy <> "" Then
                For Each lNode As BackendStandIn.HierarchyNode In com.sap.bi.et.Communication.CommunicationFactory.Server().HierarchyNodes(iObject.Name, iHierarchy)
                    Dim lValue As SelectorValue = NewValue(lNode.Name, lNode.Text)
                    lValue.Display = New String(" "c, 4 * lNode.Level) & lValue.Display
                    If Not lNode.IsLeaf Then lValue.Node = "0HIER_NODE"
                    lValues.Add(lValue)
                    lKeys.Add(lNode.Name)
                Next
            End If
            For Each lPair As KeyValuePair(Of String, String) In com.sap.bi.et.Communication.CommunicationFactory.Server().CharacteristicValues(iObject.Name)
                If Not lKeys.Contains(lPair.Key) Then
                    lValues.Add(NewValue(lPair.Key, lPair.Value))
                    lKeys.Add(lPair.Key)
                End If
            Next
            Dim lTable As System.Data.DataTable = SelGetMetaData.lDtTable
            If lTable IsNot Nothing AndAlso lTable.Columns.Contains(iObject.Name) Then
                For Each lRow As System.Data.DataRow In lTable.Rows
                    Dim lKey As String = Convert.ToString(lRow(iObject.Name))
                    If lKey <> "" AndAlso Not lKeys.Contains(lKey) Then
                        lValues.Add(NewValue(lKey, lKey))
                        lKeys.Add(lKey)
                    End If
                Next
            End If
            Return lValues
        End Function

        Private Function NewValue(ByVal iKey As String, ByVal iText As String) As SelectorValue
            Dim lDisplay As String
            Select Case SelectorContext.DisplayFormat
                Case SELTPresentation.Text
                    lDisplay = iText
                Case SELTPresentation.KeyAndText
                    lDisplay = iKey & " - " & iText
                Case SELTPresentation.TextAndKey
                    lDisplay = iText & " - " & iKey
                Case Else
                    lDisplay = iKey
            End Select
            Return New SelectorValue With {.Key = iKey, .External = iKey, .Text = iText, .Display = lDisplay}
        End Function
    End Class

    ''' <summary>
    ''' A value the dialog lists: internal and external key, text, the line shown, and for a
    ''' hierarchy node the InfoObject of nodes (0HIER_NODE).
    ''' </summary>
    Friend Class SelectorValue
        Public Key As String
        Public External As String
        Public Text As String
        Public Display As String
        Public Node As String
    End Class

    ''' <summary>
    ''' The window: the list of values (lvValues, each item named by its key), OK (btnOK) and
    ''' Cancel (btnCancel).
    ''' </summary>
    Friend Class SelectorForm
        Inherits Form

        Private WithEvents pList As New ListView With {.Name = "lvValues", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, _
                                                       .HideSelection = False, .HeaderStyle = ColumnHeaderStyle.Nonclickable}
        Private pMultiple As Boolean

        Public Sub New(ByVal iName As String, ByVal iValues As List(Of SelectorValue), ByVal iMultiple As Boolean)
            pMultiple = iMultiple
            Name = "SelUIDialog"
            Text = "Select Values: " & iName
            ClientSize = New Size(360, 400)
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            pList.MultiSelect = iMultiple
            pList.Columns.Add(iName, 330)
            For Each lValue As SelectorValue In iValues
                pList.Items.Add(New ListViewItem(lValue.Display) With {.Name = lValue.Key, .Tag = lValue})
            Next
            Dim lOk As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK}
            Dim lCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim lButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
            lOk.Location = New Point(ClientSize.Width - 170, 8)
            lCancel.Location = New Point(ClientSize.Width - 85, 8)
            lButtons.Controls.AddRange(New Control() {lOk, lCancel})
            Controls.Add(pList)
            Controls.Add(lButtons)
            AcceptButton = lOk
            CancelButton = lCancel
        End Sub

        Public Sub Preselect(ByVal iKey As String)
            Dim lIndex As Integer = pList.Items.IndexOfKey(If(iKey, ""))
            If lIndex < 0 Then Return
            If Not pMultiple Then pList.SelectedItems.Clear()
            pList.Items(lIndex).Selected = True
        End Sub

        Public ReadOnly Property Picked() As List(Of SelectorValue)
            Get
                Dim lPicked As New List(Of SelectorValue)
                For Each lItem As ListViewItem In pList.Items
                    If lItem.Selected Then lPicked.Add(CType(lItem.Tag, SelectorValue))
                Next
                Return lPicked
            End Get
        End Property

        ''' <summary>
        ''' A double-click on a value confirms a single pick.
        ''' </summary>
        Private Sub pList_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles pList.ItemActivate
            If Not pMultiple Then DialogResult = DialogResult.OK
        End Sub
    End Class

End Namespace
