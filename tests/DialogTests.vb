''' <summary>
''' Value help and the open and save dialogs, driven as a user does: pick, OK, Cancel.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Opens the value help on 0COUNTRY four times in a row. Each round checks what the dialog
    ''' showed and the filters it left behind, then compares the cell value with FactSum over the
    ''' same countries.
    ''' </summary>
    <Fact>
    Public Sub FilterThroughValueHelpOnCharacteristic()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        ' The cell assertions after InvokeSelector read data with no FrontendUpdate in between.
        ' The direct filter calls further down are each followed by one.
        lApp.Synchronize = True
        ' The closures fill these. They start as Nothing, so if the steps never ran, the later
        ' Assert.Equal fails instead of comparing stale lists.
        Dim lListed As List(Of String) = Nothing
        Dim lPreselected As List(Of String) = Nothing

        ' The driver must exist before InvokeSelector opens the dialog, because its timer only
        ' ticks inside the dialog's modal loop. End Using then fails the test if the dialog never
        ' came.
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  lListed = Listed(f, "lvValues")
                                                  ' Pick selects exactly DE and US and deselects every
                                                  ' other entry.
                                                  Pick(f, "lvValues", "DE", "US")
                                                  Click(f, "btnOK")
                                              End Sub)
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        ' Listed gives item keys (Name) in list order, not display texts.
        Assert.Equal({"DE", "FR", "US"}, lListed)
        Assert.Equal(2, lDp.Request.Dimensions("0COUNTRY").Filters.Count)
        ' For example, if DE had 100 revenue and US 50, the cell must show 150.
        Assert.Equal(FactSum("0REVENUE", "0COUNTRY=DE") + FactSum("0REVENUE", "0COUNTRY=US"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_1"))

        ' Cancel keeps the filter; the dialog showed it picked.
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  ' Read before Cancel: the preselection proves the
                                                  ' dialog starts from the current filter.
                                                  lPreselected = Picked(f, "lvValues")
                                                  Click(f, "btnCancel")
                                              End Sub)
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        Assert.Equal({"DE", "US"}, lPreselected)
        Assert.Equal(2, lDp.Request.Dimensions("0COUNTRY").Filters.Count)

        ' OK with nothing picked removes the filter.
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  ' With no keys, Pick deselects everything, and its
                                                  ' own check expects zero picked.
                                                  Pick(f, "lvValues")
                                                  Click(f, "btnOK")
                                              End Sub)
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        Assert.Equal(0, lDp.Request.Dimensions("0COUNTRY").Filters.Count)
        ' With no filter left, the cell equals the unfiltered total.
        Assert.Equal(FactSum("0REVENUE"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_1"))

        ' With the hierarchy on, its nodes are listed: OK keeps a node filter, and a picked node
        ' filters by the values below it. OK keeps a range the list cannot show.
        lDp.Request.Dimensions("0COUNTRY").SetHierarchyState(True)
        ' The second argument marks the value as a hierarchy node. FrontendUpdate applies it
        ' before the dialog reads the filter.
        lDp.Request.Dimensions("0COUNTRY").Filters.SetFilterValue("EUROPE", "0HIER_NODE")
        lApp.FrontendUpdate()
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  lListed = Listed(f, "lvValues")
                                                  lPreselected = Picked(f, "lvValues")
                                                  Click(f, "btnOK")
                                              End Sub)
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        ' Entries come in tree order, each node followed by the values below it: WORLD, then
        ' EUROPE with DE and FR, then AMERICA with US.
        Assert.Equal({"WORLD", "EUROPE", "DE", "FR", "AMERICA", "US"}, lListed)
        Assert.Equal({"EUROPE"}, lPreselected)
        ' Single fails if OK turned the node into separate value filters; the node must stay one
        ' filter with Low EUROPE.
        Assert.Equal("EUROPE", lDp.Request.Dimensions("0COUNTRY").Filters.Cast(Of BExFilter)().Single().Low)
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  ' Picking AMERICA replaces EUROPE. In the listed
                                                  ' tree, US is the only value under AMERICA, so the
                                                  ' revenue is US alone.
                                                  Pick(f, "lvValues", "AMERICA")
                                                  Click(f, "btnOK")
                                              End Sub)
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        Assert.Equal(FactSum("0REVENUE", "0COUNTRY=US"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_1"))
        lDp.Request.Dimensions("0COUNTRY").Filters.SetFilterValuesExt(New String() {"DE-FR"}, False)
        lApp.FrontendUpdate()
        ' The steps only click OK and touch no entry, so the range has to survive a dialog that
        ' cannot show it as an entry.
        Using New DialogDriver("SelUIDialog", Sub(f) Click(f, "btnOK"))
            lDp.Request.Dimensions("0COUNTRY").Filters.InvokeSelector()
        End Using
        ' BT keeps it as a range. DE and FR fall between DE and FR, while US sorts after FR, so
        ' only DE plus FR count.
        Assert.Equal("BT", lDp.Request.Dimensions("0COUNTRY").Filters.Cast(Of BExFilter)().Single().OperatorString)
        Assert.Equal(FactSum("0REVENUE", "0COUNTRY=DE") + FactSum("0REVENUE", "0COUNTRY=FR"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_1"))
    End Sub

    ''' <summary>
    ''' Value help on the KEYFIGURES structure: unpicking a member hides it instead of adding a
    ''' filter.
    ''' </summary>
    <Fact>
    Public Sub FilterThroughValueHelpOnStructureAndStructureValueHelp()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lListed As List(Of String) = Nothing
        Dim lPreselected As List(Of String) = Nothing
        Dim lTexts As List(Of String) = Nothing

        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  lListed = Listed(f, "lvValues")
                                                  ' Reads the display texts, while Listed reads the
                                                  ' keys of the same items.
                                                  lTexts = Find(Of ListView)(f, "lvValues").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToList()
                                                  ' Both members start picked because both are visible
                                                  ' before the dialog.
                                                  lPreselected = Picked(f, "lvValues")
                                                  Pick(f, "lvValues", "QUANTITY")
                                                  Click(f, "btnOK")
                                              End Sub)
            lDp.Request.Dimensions("KEYFIGURES").Filters.InvokeSelector()
        End Using
        Assert.Equal({"REVENUE", "QUANTITY"}, lListed)
        Assert.Equal({"Revenue", "Quantity"}, lTexts)
        Assert.Equal({"REVENUE", "QUANTITY"}, lPreselected)
        ' Visiblity is spelled as the member property is.
        Assert.Equal(BExMember.BExVisibility.Hidden, lDp.Request.Dimensions("KEYFIGURES").Members("REVENUE").Visiblity)
        Assert.Equal(BExMember.BExVisibility.Visible, lDp.Request.Dimensions("KEYFIGURES").Members("QUANTITY").Visiblity)

        ' Stand-alone value help on the structure: one member, its text.
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  ' A failing assertion here is caught by the driver,
                                                  ' which cancels the dialog and rethrows the failure
                                                  ' when the Using block ends.
                                                  Assert.False(Find(Of ListView)(f, "lvValues").MultiSelect)
                                                  Pick(f, "lvValues", "REVENUE")
                                                  Click(f, "btnOK")
                                              End Sub)
            ' ValueHelp blocks until the dialog closes, so it runs inside the Using. In these
            ' tests a first Boolean True goes with a single-select list, and a second True returns
            ' texts instead of keys.
            Assert.Equal({"Revenue"}, BExHelpWindows.ValueHelp(lDp.Request.Dimensions("KEYFIGURES"), True, True))
        End Using
    End Sub

    <Fact>
    Public Sub StandAloneValueHelpReturnsPickedKeysOrTexts()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lListed As List(Of String) = Nothing
        ' The column is named after the dimension, and its one row adds 2026 to the offered
        ' values.
        Dim lPlanning As New DataTable
        lPlanning.Columns.Add("0CALYEAR")
        lPlanning.Rows.Add("2026")

        ' A single value of a dimension, offered with the planning values besides master data.
        BExHelpWindows.SetPlanningforF4(lPlanning)
        ' The Finally clears the planning table even when the dialog or an assertion fails, so it
        ' is not offered in later value helps.
        Try
            Using New DialogDriver("SelUIDialog", Sub(f)
                                                      lListed = Listed(f, "lvValues")
                                                      Assert.False(Find(Of ListView)(f, "lvValues").MultiSelect)
                                                      Pick(f, "lvValues", "2026")
                                                      Click(f, "btnOK")
                                                  End Sub)
                Assert.Equal({"2026"}, BExHelpWindows.ValueHelp(lDp.Request.Dimensions("0CALYEAR"), True, False))
            End Using
        Finally
            BExHelpWindows.SetPlanningforF4(Nothing)
        End Try
        ' Master data 2024 and 2025 come first, then the planning value 2026.
        Assert.Equal({"2024", "2025", "2026"}, lListed)

        ' Several values of an info object, as texts; Cancel gives none.
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  Pick(f, "lvValues", "DE", "US")
                                                  Click(f, "btnOK")
                                              End Sub)
            Assert.Equal({"Germany", "United States"}, BExHelpWindows.ValueHelp("0COUNTRY", False, True))
        End Using
        ' Cancel yields an empty collection, not Nothing; Assert.Empty needs a collection.
        Using New DialogDriver("SelUIDialog", Sub(f) Click(f, "btnCancel"))
            Assert.Empty(BExHelpWindows.ValueHelp("0COUNTRY", False, True))
        End Using
    End Sub

    <Fact>
    Public Sub VariableValueHelpThroughItsF4Parameters()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_BY_YEAR")
        lApp.FrontendUpdate()
        ' Single asserts that the query has exactly one variable.
        Dim lVariable As variables.BExVariable = lApp.VariableContainer.Cast(Of variables.BExVariable)().Single()
        Dim lHierarchy As variables.BExVariables.ActiveHierarchy = Nothing

        ' No hierarchy is passed. The returned parameters name the info object whose values the
        ' value help lists.
        Dim lParameters As com.sap.bi.et.selector.api.SelVHParameters = lApp.VariableContainer.GetF4Parameters(lVariable.VarKey, lHierarchy, False)
        Using New DialogDriver("SelUIDialog", Sub(f)
                                                  Pick(f, "lvValues", "2025")
                                                  Click(f, "btnOK")
                                              End Sub)
            Assert.Equal({"2025"}, BExHelpWindows.ValueHelp(lParameters.Parameters.IOBJNM, True, False))
        End Using
    End Sub

    ''' <summary>
    ''' The open dialog lists only objects of the requested type: functions for
    ''' OpenPlanningFunction, sequences for OpenPlanningSequence.
    ''' </summary>
    <Fact>
    Public Sub OpenPlanningFunctionAndSequence()
        Start()
        Dim lListed As List(Of String) = Nothing

        Using New DialogDriver("OSOpenDialog", Sub(f)
                                                   lListed = Listed(f, "lvObjects")
                                                   Pick(f, "lvObjects", "PF_COPY")
                                                   Click(f, "btnOK")
                                               End Sub)
            Dim lFunction As OSObjectInformation = BExHelpWindows.OpenPlanningFunction().ObjectInfo
            Assert.Equal("PF_COPY", lFunction.ObjTechName)
            Assert.Equal("Copy 2024 to 2025", lFunction.ObjText)
        End Using
        Assert.Equal({"PF_REVALUE", "PF_COPY"}, lListed)
        Using New DialogDriver("OSOpenDialog", Sub(f) Click(f, "btnCancel"))
            ' On Cancel the result itself is still returned; only its ObjectInfo is Nothing.
            Assert.Null(BExHelpWindows.OpenPlanningFunction().ObjectInfo)
        End Using

        Using New DialogDriver("OSOpenDialog", Sub(f)
                                                   lListed = Listed(f, "lvObjects")
                                                   Pick(f, "lvObjects", "PS_COPY_REVALUE")
                                                   Click(f, "btnOK")
                                               End Sub)
            Assert.Equal(BExObjectType.Sequence, BExHelpWindows.OpenPlanningSequence().ObjectInfo.ObjType)
        End Using
        Assert.Equal({"PS_COPY_REVALUE"}, lListed)
    End Sub

    <Fact>
    Public Sub OpenWorkbookDirectlyAndThroughProcess()
        Dim lApp As BExApplication = Start()
        Dim lListed As List(Of String) = Nothing

        Using New DialogDriver("OSOpenDialog", Sub(f)
                                                   lListed = Listed(f, "lvObjects")
                                                   Pick(f, "lvObjects", "WB_SALES")
                                                   Click(f, "btnOK")
                                               End Sub)
            Assert.Equal("WB_SALES", BExHelpWindows.OpenWorkbook().ObjectInfo.ObjTechName)
        End Using
        ' Contains instead of Equal, since the save test shows that saved workbooks join this
        ' list.
        Assert.Contains("WB_SALES", lListed)

        ' The OPEN_WORKBOOK command opens the same dialog. A Cancel there must leave no message
        ' behind.
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "OPEN_WORKBOOK")
        Using New DialogDriver("OSOpenDialog", Sub(f) Click(f, "btnCancel"))
            lApp.Process(lParameter)
        End Using
        Assert.Equal(0, lApp.Messages.Count)
    End Sub

    <Fact>
    Public Sub SaveWorkbookAsNewOrOverOneOrCancel()
        Start()
        Dim lCalls As New List(Of String)
        ' Records each physical save as "id|text|role" and reports success, so the tests can check
        ' what reached the host.
        Dim lSave As BExHelpWindows.DoPhysicalWorkbookSaving = Function(iId, iText, iRole)
                                                                   lCalls.Add(iId & "|" & iText & "|" & iRole)
                                                                   Return True
                                                               End Function
        Dim lNewName As String = ""
        Dim lListed As List(Of String) = Nothing

        Using New DialogDriver("OSSaveDialog", Sub(f)
                                                   TypeIn(f, "txtText", "Plan 2026")
                                                   Choose(f, "cboFolder", "FAVORITES")
                                                   Click(f, "btnOK")
                                               End Sub)
            Assert.Equal({"Workbook Plan 2026 saved in FAVORITES"}, BExHelpWindows.SaveWorkbook("Sales", lSave, lNewName))
        End Using
        ' The first field is the generated key. Its length of 25 is the only rule the test can fix
        ' about it.
        Dim lKey As String = lCalls.Single().Split("|"c)(0)
        Assert.Equal(25, lKey.Length)
        Assert.Equal(lKey & "|Plan 2026|FAVORITES", lCalls.Single())
        Assert.Equal("Plan 2026", lNewName)
        ' These steps only read the list and click nothing, so the driver cancels the dialog
        ' afterwards.
        Using New DialogDriver("OSOpenDialog", Sub(f) lListed = Listed(f, "lvObjects"))
            BExHelpWindows.OpenWorkbook()
        End Using
        Assert.Contains(lKey, lListed)

        ' Picking a saved workbook overwrites it under its key.
        Using New DialogDriver("OSSaveDialog", Sub(f)
                                                   ' Picking the existing key saves under it again with
                                                   ' the new text. The folder stays FAVORITES without
                                                   ' being chosen again.
                                                   Pick(f, "lvObjects", lKey)
                                                   TypeIn(f, "txtText", "Plan 2026, second")
                                                   Click(f, "btnOK")
                                               End Sub)
            BExHelpWindows.SaveWorkbook("Sales", lSave)
        End Using
        Assert.Equal(lKey & "|Plan 2026, second|FAVORITES", lCalls(1))

        Using New DialogDriver("OSSaveDialog", Sub(f) Click(f, "btnCancel"))
            ' Cancel returns Nothing, and the count below shows the save delegate was not called a
            ' third time.
            Assert.Null(BExHelpWindows.SaveWorkbook("Sales", lSave))
        End Using
        Assert.Equal(2, lCalls.Count)
    End Sub

    <Fact>
    Public Sub SaveViewHandsNameAndTextToTheHost()
        Start()
        Dim lCalls As New List(Of String)
        Dim lSave As BExHelpWindows.DoPhysicalViewSaving = Function(iName, iText, iOverwrite)
                                                               lCalls.Add(iName & "|" & iText & "|" & iOverwrite.ToString())
                                                               Return True
                                                           End Function

        Using New DialogDriver("OSSaveDialog", Sub(f)
                                                   ' The text box is prefilled from the text handed to
                                                   ' SaveView.
                                                   Assert.Equal("Sales view", Find(Of TextBox)(f, "txtText").Text)
                                                   TypeIn(f, "txtName", "SALES_VIEW_1")
                                                   Click(f, "btnOK")
                                               End Sub)
            BExHelpWindows.SaveView("Sales view", lSave)
        End Using
        Using New DialogDriver("OSSaveDialog", Sub(f) Click(f, "btnCancel"))
            BExHelpWindows.SaveView("Sales view", lSave)
        End Using
        ' One call only. The new name gives iOverwrite False, and Cancel makes no call.
        Assert.Equal({"SALES_VIEW_1|Sales view|False"}, lCalls)
    End Sub

    <Fact>
    Public Sub ResetDataproviderToObjectPickedInOpenDialog()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        ' Assigned inside the Using, because OpenObject blocks until the dialog closes.
        Dim lOpened As OSOpenResult

        Using New DialogDriver("OSOpenDialog", Sub(f)
                                                   Pick(f, "lvObjects", "SALES_PLAN")
                                                   Click(f, "btnOK")
                                               End Sub)
            lOpened = OSServicesFactory.GetOpenSaveServicesProvider(OSDataProvType.BEx).OpenObject(BExObjectType.Query, lDp.QueryDescription, Nothing, "")
        End Using
        ' The picked object replaces the query. FrontendUpdate runs before the query and cube
        ' texts are read.
        lDp.ResetDataprovider(lOpened.ObjectInfo)
        lApp.FrontendUpdate()

        Assert.Equal("SALES_PLAN", lDp.Request.Properties.Query)
        Assert.Equal("Sales Planning", lDp.QueryText)
        Assert.Equal("Sales", lDp.InfoCubeText)
    End Sub

End Class

''' <summary>
''' Plays the user of the next dialog. A Windows Forms timer of the test thread ticks in the
''' dialog's modal loop, finds the open form of the name and runs the steps on it. A dialog still
''' open after the steps is cancelled, and one that does not come within ten seconds closes every
''' open form, so no test hangs. Dispose stops it and fails the test when the dialog did not come
''' or a step failed.
''' </summary>
Friend Class DialogDriver
    Implements IDisposable

    ''' <summary>
    ''' A Windows Forms timer ticks on the test thread's message loop, so it fires while ShowDialog
    ''' pumps messages, polling about every 100 ms.
    ''' </summary>
    Private WithEvents pTimer As New Timer With {.Interval = 100}
    Private pFormName As String
    Private pSteps As Action(Of Form)
    ''' <summary>
    ''' The ten-second limit counts from construction, not from the first tick.
    ''' </summary>
    Private pStart As DateTime = DateTime.Now
    Private pShown As Boolean
    Private pError As Exception

    ''' <summary>
    ''' Starts polling at once, which is why the driver must exist before the call that shows the
    ''' dialog.
    ''' </summary>
    Public Sub New(ByVal iFormName As String, ByVal iSteps As Action(Of Form))
        pFormName = iFormName
        pSteps = iSteps
        pTimer.Start()
    End Sub

    Private Sub pTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles pTimer.Tick
        ' Matches by form Name and requires Visible, so a form not yet shown is picked up on a
        ' later tick.
        Dim lForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = pFormName AndAlso f.Visible)
        If lForm Is Nothing Then
            ' With no matching form after ten seconds (about 100 ticks), every open form is given
            ' Cancel, which ends any modal loop. pShown stays False, so Dispose fails.
            If (DateTime.Now - pStart).TotalSeconds > 10 Then
                pTimer.Stop()
                ' ToList copies the collection first, because forms closing during the loop change
                ' OpenForms.
                For Each lOpen As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    lOpen.DialogResult = DialogResult.Cancel
                Next
            End If
            Return
        End If
        ' Stopped before the steps, so they run once and cannot start again on a tick while the
        ' form is still open.
        pTimer.Stop()
        pShown = True
        Try
            ' An exception must not escape the tick handler into the dialog's message loop. It is
            ' kept and rethrown by Dispose.
            pSteps(lForm)
        Catch ex As Exception
            pError = ex
        End Try
        ' Steps that only read, or that threw, leave DialogResult at None. Setting Cancel closes
        ' the modal form, so the call under test returns.
        If lForm.DialogResult = DialogResult.None Then lForm.DialogResult = DialogResult.Cancel
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposed first, so no tick can run after the checks.
        pTimer.Dispose()
        ' A step error is reported before a missing dialog and carries the step's full exception
        ' text.
        If pError IsNot Nothing Then Throw New Xunit.Sdk.XunitException("A step in " & pFormName & " failed: " & pError.ToString())
        If Not pShown Then Throw New Xunit.Sdk.XunitException("The dialog " & pFormName & " did not open.")
    End Sub
End Class

''' <summary>
''' What a user does in a dialog: reads and picks entries of a list (by their key), types, chooses
''' and clicks.
''' </summary>
Friend Module DialogSteps

    ''' <summary>
    ''' Searches nested controls too. Single fails when the name matches none or several, and CType
    ''' fails on a control of another type.
    ''' </summary>
    Function Find(Of T As Control)(ByVal iForm As Form, ByVal iName As String) As T
        Return CType(iForm.Controls.Find(iName, True).Single(), T)
    End Function

    Function Listed(ByVal iForm As Form, ByVal iList As String) As List(Of String)
        Return Find(Of ListView)(iForm, iList).Items.Cast(Of ListViewItem)().Select(Function(i) i.Name).ToList()
    End Function

    Function Picked(ByVal iForm As Form, ByVal iList As String) As List(Of String)
        Return Find(Of ListView)(iForm, iList).Items.Cast(Of ListViewItem)().Where(Function(i) i.Selected).Select(Function(i) i.Name).ToList()
    End Function

    ''' <summary>
    ''' Sets Selected on every item: True for the given keys and False for the rest, so any earlier
    ''' selection is replaced.
    ''' </summary>
    Sub Pick(ByVal iForm As Form, ByVal iList As String, ByVal ParamArray iKeys As String())
        Dim lList As ListView = Find(Of ListView)(iForm, iList)
        For Each lItem As ListViewItem In lList.Items
            lItem.Selected = iKeys.Contains(lItem.Name)
        Next
        ' Fails when a key matches no item, or when the same key is given twice, since the count
        ' then exceeds the selected items.
        Assert.Equal(iKeys.Length, Picked(iForm, iList).Count)
    End Sub

    Sub TypeIn(ByVal iForm As Form, ByVal iBox As String, ByVal iText As String)
        Find(Of TextBox)(iForm, iBox).Text = iText
    End Sub

    Sub Choose(ByVal iForm As Form, ByVal iBox As String, ByVal iEntry As String)
        ' SelectedItem is set to the string itself, so it must equal one of the combo box's items.
        Find(Of ComboBox)(iForm, iBox).SelectedItem = iEntry
    End Sub

    Sub Click(ByVal iForm As Form, ByVal iButton As String)
        ' PerformClick raises Click as a user would, but does nothing if the button cannot be
        ' selected, for example when disabled.
        Find(Of Button)(iForm, iButton).PerformClick()
    End Sub

End Module
