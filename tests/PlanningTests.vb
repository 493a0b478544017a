''' <summary>
''' Planning on the input-ready query: values entered, checked and transferred, the planning
''' area, planning functions and sequences, new lines and the transfer modes.
''' </summary>
Public Class PlanningTests

    Private Shared ReadOnly psBike As String() = {"REVENUE", "DE", "BIKE"}

    Private Shared Function Planning(ByVal ParamArray iProperties As String()) As BExDataProvider
        Dim lApp As BExApplication = Start(iProperties)
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.Synchronize = True
        Return lDp
    End Function

    Private Shared Function Plan2025(ByVal iKeyFigure As String, ByVal ParamArray iKeys As String()) As Double
        Return FactSum(iKeyFigure, New String() {"0CALYEAR=2025"}.Concat(iKeys).ToArray())
    End Function

    ''' <summary>
    ''' The grid row of a country and product text.
    ''' </summary>
    Private Shared Function RowOf(ByVal iGrid As BExGrid, ByVal iCountry As String, ByVal iProduct As String) As Integer
        For y As Integer = 0 To iGrid.Rows - 1
            If iGrid.Data(0, y).Equals(iCountry) AndAlso iGrid.Data(1, y).Equals(iProduct) Then Return y
        Next
        Return -1
    End Function

    Private Shared Sub Command(ByVal iApp As BExApplication, ByVal ParamArray iNamesAndValues As String())
        Dim lParameter As New BExParameter
        lParameter.Add("WORKBOOK_NAME", iApp.Name)
        For i As Integer = 0 To iNamesAndValues.Length - 1 Step 2
            lParameter.Add(iNamesAndValues(i), iNamesAndValues(i + 1))
        Next
        iApp.Process(lParameter)
        iApp.FrontendUpdate()
    End Sub

    Private Shared Function MessageTexts(ByVal iApp As BExApplication) As List(Of String)
        Return iApp.Messages.Cast(Of BExMessage)().Select(Function(m) m.Text).ToList()
    End Function

    <Fact>
    Public Sub EnteredValuesAreCheckedAndTransferred()
        Dim lDp As BExDataProvider = Planning()
        Dim lApp As BExApplication = lDp.Application
        Dim lGrid As BExGrid = lDp.Result.Grid

        Assert.Equal(2000.0, lGrid.SetData(2000, psBike))
        Assert.False(lApp.CheckPlanValuesTransferred(False))
        Command(lApp, "CMD", "VALUE_CHECK", "DATA_PROVIDER", "DP_1")
        Assert.True(lApp.CheckPlanValuesTransferred())
        lApp.FrontendUpdate()
        lGrid = lDp.Result.Grid
        Assert.Equal(2000.0, lGrid.GetData(psBike))
        Assert.Equal(Plan2025("0REVENUE", "0COUNTRY=DE") - Plan2025("0REVENUE", "0COUNTRY=DE", "0PRODUCT=BIKE") + 2000, lDp.GetCellDataFromXY("REVENUE", "DE;SUMME"))

        ' A host writes into the change log by result column and row, then submits the buffer.
        Dim y As Integer = RowOf(lGrid, "France", "Bicycle")
        Assert.True(lDp.ChangeLog.AddChange(12.0, lDp.ChangeLog(3, y), lGrid.Data(3, y), lGrid.CellColumn(3, y), lGrid.CellRow(3, y), "F"c).nChangeAdded)
        lApp.SubmitBuffer()
        lApp.FrontendUpdate()
        Assert.Equal(12.0, lDp.Result.Grid.GetData(New String() {"QUANTITY", "FR", "BIKE"}))
        Assert.Equal(Plan2025("0QUANTITY") - Plan2025("0QUANTITY", "0COUNTRY=FR", "0PRODUCT=BIKE") + 12, lDp.GetCellDataFromXY("QUANTITY", "SUMME"))
    End Sub

    <Fact>
    Public Sub TextInANumberCellComesBackAsAnError()
        Dim lDp As BExDataProvider = Planning()
        Dim lGrid As BExGrid = lDp.Result.Grid
        Dim y As Integer = RowOf(lGrid, "Germany", "Bicycle")

        ' A date is sent as text ("DATE:20250301"), which the number cell does not take.
        Assert.True(lDp.ChangeLog.AddChange(New DateTime(2025, 3, 1), lDp.ChangeLog(2, y), lGrid.Data(2, y), lGrid.CellColumn(2, y), lGrid.CellRow(2, y), "F"c).nValueSyntaxCorrect)
        lDp.CheckValues()

        Assert.Equal(BExMessage.MessageType.Error, lDp.Application.Messages.WorstMessageType)
        Assert.Contains("Value DATE:20250301 is not a number", MessageTexts(lDp.Application))
        Assert.False(lDp.Application.CheckPlanValuesTransferred(False))
        ' Nothing was written: dropped and read again, the cell has its stored value.
        lDp.ChangeLog.Clear(True)
        lDp.Application.Messages.ClearAll()
        lDp.Application.FrontendUpdate()
        Assert.Equal(Plan2025("0REVENUE", "0COUNTRY=DE", "0PRODUCT=BIKE"), lDp.Result.Grid.GetData(psBike))
    End Sub

    <Fact>
    Public Sub PlanningAreaIsSavedResetAndRefreshed()
        ' Saved values stay in the server's data for the process, so this test has its own copy.
        Dim lDp As BExDataProvider = Planning("PLANNING_AREA=SAVE")
        Dim lApp As BExApplication = lDp.Application
        Dim lStored As Double = Plan2025("0REVENUE", "0COUNTRY=DE", "0PRODUCT=BIKE")

        lDp.Result.Grid.SetData(2000, psBike)
        lApp.SubmitBuffer()
        Assert.True(lApp.BufferContainsData)
        lApp.ResetArea()
        Assert.Equal(lStored, lDp.Result.Grid.GetData(psBike))

        ' Saving transfers the pending value first.
        lDp.Result.Grid.SetData(2000, psBike)
        lApp.SaveArea()
        Assert.Contains("Data saved", MessageTexts(lApp))
        lDp.Result.Grid.SetData(2100, psBike)
        lApp.SubmitBuffer()
        lApp.RefreshArea()
        Assert.Equal(2100.0, lDp.Result.Grid.GetData(psBike))
        Command(lApp, "CMD", "RESET_AREA")
        Assert.Equal(2000.0, lDp.Result.Grid.GetData(psBike))

        ' Another session on the same data reads the saved value.
        Assert.Equal(2000.0, Planning("PLANNING_AREA=SAVE").Result.Grid.GetData(psBike))
    End Sub

    <Fact>
    Public Sub PlanningFunctionsAndSequencesRun()
        Dim lDp As BExDataProvider = Planning()
        Dim lApp As BExApplication = lDp.Application

        Command(lApp, "CMD", "EXECUTE_PLANNING_FUNCTION", "PLANNING_FUNCTION_NAME", "PF_REVALUE", "DATA_PROVIDER", "DP_1")
        Assert.Equal(Plan2025("0REVENUE", "0COUNTRY=DE", "0PRODUCT=BIKE") * 1.1, CDbl(lDp.Result.Grid.GetData(psBike)), 6)
        Assert.Equal(Plan2025("0QUANTITY", "0COUNTRY=DE", "0PRODUCT=BIKE"), lDp.Result.Grid.GetData(New String() {"QUANTITY", "DE", "BIKE"}))

        ' Copy 2024 to 2025, then revalue: Germany's gloves are planned for 2025 now.
        Command(lApp, "CMD", "EXECUTE_PLANNING_SEQUENCE", "PLANNING_SEQUENCE_NAME", "PS_COPY_REVALUE")
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024", "0COUNTRY=DE", "0PRODUCT=GLOVES") * 1.1, CDbl(lDp.Result.Grid.GetData(New String() {"REVENUE", "DE", "GLOVES"})), 6)
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024") * 1.1, CDbl(lDp.GetCellDataFromXY("REVENUE", "SUMME")), 6)

        Command(lApp, "CMD", "EXECUTE_PLANNING_FUNCTION", "PLANNING_FUNCTION_NAME", "PF_NONE")
        Assert.Contains("Planning function PF_NONE does not exist", MessageTexts(lApp))
    End Sub

    <Fact>
    Public Sub NewLinesCopyTheTemplateLine()
        Dim lDp As BExDataProvider = Planning()
        Dim lGrid As BExGrid = lDp.Result.Grid
        Dim lRows As Integer = lGrid.Rows
        Dim lColumns As Integer = lGrid.Columns
        Dim lFormats As Integer = lDp.Result.Formats.Count

        ' The server sends an empty input-ready line last, the template of new lines.
        Assert.Equal(lRows, lGrid.RefRow)
        lDp.AppendRows(2)
        Assert.Equal(lRows + 2, lGrid.Rows)
        Assert.True(lGrid.Inputable(2, lRows + 1))
        Assert.Equal("", lGrid.Data(3, lRows + 1))
        Dim lCopied As BExFormat = lDp.Result.Formats.Cast(Of BExFormat)().Last()
        Assert.Equal(lFormats + 2, lDp.Result.Formats.Count)
        Assert.Equal(lRows + 1, lCopied.Y1)
        Assert.Equal(lRows + 2, lCopied.Y2)

        ' An inserted line pushes the lines below down, the template line too.
        lDp.InsertRows(1, 1)
        Assert.Equal(lRows + 3, lGrid.Rows)
        Assert.True(lGrid.Inputable(2, 1))
        Assert.Equal("Germany | Bicycle", String.Join(" | ", lGrid.Data(0, 2), lGrid.Data(1, 2)))
        Assert.Equal(lRows + 1, lGrid.RefRow)
        Assert.Equal(Plan2025("0QUANTITY", "0COUNTRY=DE", "0PRODUCT=BIKE"), lGrid.GetData(New String() {"QUANTITY", "DE", "BIKE"}))
        Assert.Equal("DE;BIKE", lGrid.MemberY(2))

        ' New columns copy the first data column.
        lDp.AppendColumns(1)
        lDp.InsertColumns(2, 1)
        Assert.Equal(lColumns + 2, lGrid.Columns)
        Assert.Equal(lGrid.Cell(New Drawing.Point(3, 2)), lGrid.Cell(New Drawing.Point(2, 2)))
        Assert.True(lGrid.Inputable(lColumns + 1, 3))
        Assert.Equal(Plan2025("0REVENUE", "0COUNTRY=DE", "0PRODUCT=BIKE"), lGrid.GetData(psBike))
    End Sub

    <Fact>
    Public Sub TransferModesDecideOnPendingValuesBeforeNavigation()
        Dim lDp As BExDataProvider = Planning()
        Dim lApp As BExApplication = lDp.Application
        ' SET_INPUT_MODE keeping input stands for any navigation.
        Dim lNavigate As Action = Sub()
                                      lDp.Request.Properties.SetAllowInput(False)
                                      lApp.FrontendUpdate()
                                  End Sub

        lDp.Result.Grid.SetData(1600, psBike)
        lNavigate()
        Assert.Equal(1600.0, lDp.Result.Grid.GetData(psBike))

        lApp.Properties.TransferMode = BExApplication.BExTransferMode.DoNotTransferBeforeNavigation
        lDp.Result.Grid.SetData(1700, psBike)
        lNavigate()
        Assert.Equal(1600.0, lDp.Result.Grid.GetData(psBike))
        Assert.True(lApp.CheckPlanValuesTransferred(False))

        ' Confirm asks in a message box, answered here by a timer.
        lApp.Properties.TransferMode = BExApplication.BExTransferMode.ConfirmTransferBeforeNavigation
        lDp.Result.Grid.SetData(1800, psBike)
        Answer(DialogResult.Yes, lNavigate)
        Assert.Equal(1800.0, lDp.Result.Grid.GetData(psBike))
        lDp.Result.Grid.SetData(1900, psBike)
        Answer(DialogResult.No, lNavigate)
        Assert.Equal(1800.0, lDp.Result.Grid.GetData(psBike))

        ' Input switched off: no cell takes a value.
        lDp.Request.Properties.SetAllowInput(True)
        lApp.FrontendUpdate()
        Assert.False(lDp.Request.Properties.AllowInput)
        Assert.Equal("#NI", lDp.Result.Grid.SetData(2000, psBike))
    End Sub

    ''' <summary>
    ''' Runs the action and answers the message box it shows by the button of the answer (its
    ''' text, "Yes" or "No"). A box still open after some seconds is closed unanswered.
    ''' </summary>
    Private Shared Sub Answer(ByVal iAnswer As DialogResult, ByVal iAction As Action)
        Dim lAsked As Boolean = False
        Dim lTicks As Integer = 0
        Using lTimer As New Timer With {.Interval = 100}
            AddHandler lTimer.Tick, Sub()
                                        lTicks += 1
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            For Each lButton As Button In lForm.Controls.OfType(Of Button)().ToList()
                                                If lButton.Text.Replace("&", "") = iAnswer.ToString() Then
                                                    lAsked = True
                                                    lButton.PerformClick()
                                                End If
                                            Next
                                            If lTicks > 50 Then lForm.Close()
                                        Next
                                    End Sub
            lTimer.Start()
            iAction()
            lTimer.Stop()
        End Using
        Assert.True(lAsked)
    End Sub

End Class
