''' <summary>
''' The host's workbook: its item classes live in this assembly, and it keeps the workbook state
''' the library writes for local storage.
''' </summary>
Public Class HostWorkbook
    Inherits BExApplication

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Rebuilds a workbook from the text Keep returned, without calling the server: a corrupted
    ''' text yields no data providers and an error message instead.
    ''' </summary>
    Public Sub New(ByVal iStoredState As String)
        MyBase.New(iStoredState)
    End Sub

    ''' <summary>
    ''' Points the library at this assembly, where the class named by RENDER_CLASS, GridItem, is
    ''' looked up.
    ''' </summary>
    Public Overrides ReadOnly Property ExecutingAssembly() As Assembly
        Get
            Return GetType(HostWorkbook).Assembly
        End Get
    End Property

    Public Function Keep() As String
        ' Compressed unless UseCompression is False; uncompressed, the text starts with an XML
        ' declaration.
        Return SerializeApplication(Me, True, False, True)
    End Function
End Class

''' <summary>
''' The host's item: renders the grids of its target data providers into lines, as into a sheet.
''' </summary>
Public Class GridItem
    Inherits BExItem

    ''' <summary>
    ''' Lines grows with every render until OnRenderClearOldRange empties it. NewResults counts the
    ''' OnNewResultSet calls, and Deleted records OnDelete.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)
    Public NewResults As Integer
    Public Deleted As Boolean

    Protected Overrides Sub OnRender(Optional ByVal iForceRendering As Boolean = False)
        ' Each target data provider adds a block: its name line, then its grid lines. An item with
        ' two targets therefore holds two blocks.
        For Each lDp As BExDataProvider In TargetDataProviders
            Lines.Add(lDp.Name)
            Lines.AddRange(GridLines(lDp))
        Next
    End Sub

    Protected Overrides Sub OnRenderClearOldRange()
        Lines.Clear()
    End Sub

    Protected Overrides Sub OnNewResultSet()
        NewResults += 1
    End Sub

    Protected Overrides Sub OnDelete()
        Deleted = True
    End Sub

    Protected Overrides Sub OnDispose()
    End Sub

    Public Function CopyAs(ByVal iName As String) As BExItem
        ' Copies under a new name, passing an empty Hashtable.
        Return Copy(iName, New Hashtable)
    End Function
End Class

''' <summary>
''' Runs a flow in an application domain of its own, where the library's once-per-process state
''' (the temporary folder, the trace options) starts fresh.
''' </summary>
Public Class TraceRun
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Refreshes a workbook on a server whose TracePerformance flag is on; returns the trace file.
    ''' </summary>
    Public Function Refresh() As String
        ' Start runs inside the separate domain, so its culture settings, data file and logon
        ' apply there. The returned string is the trace path as the library in that domain knows
        ' it.
        Start("TracePerformance=X")
        Dim lApp As New HostWorkbook()
        SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        CommunicationFactory.LogOff()
        Return BExUtil.BExTrace.TraceFullFileName
    End Function
End Class

''' <summary>
''' Workbook state, items, settings, the session's lifecycle, trace and feature flags.
''' </summary>
Public Class WorkbookTests

    ''' <summary>
    ''' This helper adds no WORKBOOK_NAME and calls no FrontendUpdate; callers update when they need
    ''' to.
    ''' </summary>
    Private Shared Sub Command(ByVal iApp As BExApplication, ByVal ParamArray iNamesAndValues As String())
        Dim lParameter As New BExParameter
        For i As Integer = 0 To iNamesAndValues.Length - 1 Step 2
            lParameter.Add(iNamesAndValues(i), iNamesAndValues(i + 1))
        Next
        iApp.Process(lParameter)
    End Sub

    ''' <summary>
    ''' The workbook is kept once compressed and once as plain text.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub KeptWorkbookReopensWithItsStateAndOfflineResultWithoutTheServer(ByVal iCompressed As Boolean)
        Start()
        Dim lApp As New HostWorkbook()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        SetDataProvider(lApp, "DP_2", "SALES_PLAN")
        Dim lYearDp As BExDataProvider = SetDataProvider(lApp, "DP_3", "SALES_BY_YEAR")
        lApp.DisplayObject = New ConsoleDisplay
        ' DP_3's query asks for the year on the screen, and "2024" answers it during Synchronize.
        Console.SetIn(New StringReader("2024" & vbLf))
        lApp.Synchronize = True
        lDp.Request.Dimensions("0CALYEAR").Filters.SetFilterValue("2024")
        ' Only DP_1 provides its result offline. After reopening without the server, only its grid
        ' has lines, while DP_2's grid is empty.
        lDp.SetProvideResultOffline(True)
        lApp.FrontendUpdate()
        Command(lApp, "CMD", "SET_ITEM", "ITEM_NAME", "GRID_1", "RENDER_CLASS", GetType(GridItem).FullName, "DATA_PROVIDER", "DP_1")
        lApp.Description = "Sales"
        lApp.UseCompression = iCompressed

        ' DP_2's lines are taken before keeping, to be compared once the reopened workbook is
        ' synchronized on a new session.
        Dim lLines2 As List(Of String) = GridLines(lApp.DataProviders("DP_2"))
        Dim lText As String = lApp.Keep()
        ' Logging off before reopening shows that the kept text alone rebuilds the workbook.
        CommunicationFactory.LogOff()
        Dim lKept As New HostWorkbook(lText)

        Assert.Equal(Not iCompressed, lText.StartsWith("<?xml"))
        Assert.Equal("Sales", lKept.Description)
        Assert.Equal(3, lKept.DataProviders.Count)
        Dim lKeptDp As BExDataProvider = lKept.DataProviders("DP_1")
        ' DP_1 comes back offline, yet its request, filter, exception, cell values and grid are
        ' all restored from the text.
        Assert.False(lKeptDp.Online)
        Assert.True(lKeptDp.ProvideResultOffline)
        Assert.Equal("Sales Overview", lKeptDp.Request.Properties.QueryDescription)
        Assert.Equal(BExDimension.BExAxis.Rows, lKeptDp.Request.Dimensions("0COUNTRY").Axis)
        Assert.Equal("Revenue", lKeptDp.Request.Dimensions("KEYFIGURES").Members("REVENUE").Text)
        Assert.Equal("2024", lKeptDp.Request.Dimensions("0CALYEAR").Filters.Cast(Of BExFilter)().Single().Low)
        Assert.Equal(1, lKeptDp.Request.Exceptions.Count)
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), lKeptDp.GetCellDataFromXY("REVENUE", "SUMME"))
        Assert.Equal(GridLines(lDp), GridLines(lKeptDp))
        Assert.Empty(GridLines(lKept.DataProviders("DP_2")))
        ' The item is rebuilt as a GridItem from its kept class name and linked to the same data
        ' provider object.
        Assert.IsType(Of GridItem)(lKept.Items("GRID_1"))
        Assert.Same(lKeptDp, lKept.Items("GRID_1").DataProvider)

        ' On a new session the workbook's refresh sets it up again on the server.
        CommunicationFactory.LogOn("ANALYST", "secret")
        ' Synchronize on the new session brings DP_1 online, and all three grids match their state
        ' from before keeping.
        lKept.Synchronize = True
        Assert.True(lKeptDp.Online)
        Assert.Equal(GridLines(lDp), GridLines(lKeptDp))
        Assert.Equal(lLines2, GridLines(lKept.DataProviders("DP_2")))
        Assert.Equal(GridLines(lYearDp), GridLines(lKept.DataProviders("DP_3")))
        lKept.DataProviders("DP_2").Delete()
        ' After Delete, the collection's indexer returns Nothing for DP_2.
        Assert.Null(lKept.DataProviders("DP_2"))
    End Sub

    <Fact>
    Public Sub CorruptedWorkbookTextOpensAsTheCorruptedMessage()
        Start()
        Dim lApp As New HostWorkbook()
        SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        ' The workbook is kept twice: once as it stands, and once with compression off, which
        ' gives XML text.
        Dim lCompressed As String = lApp.Keep()
        lApp.UseCompression = False
        Dim lPlain As String = lApp.Keep()

        ' Cut short: the compressed text at a whole Base64 group, so it still decompresses; and
        ' Base64 of text that is not compressed.
        For Each lText As String In New String() {lCompressed.Substring(0, (lCompressed.Length \ 8) * 4), lPlain.Substring(0, lPlain.Length \ 2), _
                                                  Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(lPlain))}
            ' Each of the three texts opens as a workbook with no data providers and exactly one
            ' error message, rather than throwing. The first text cuts the compressed text to a
            ' whole Base64 group: a length of 1002 gives 1002 \ 8 = 125, times 4 = 500 characters.
            Dim lKept As New HostWorkbook(lText)

            Assert.Equal(0, lKept.DataProviders.Count)
            Dim lMessage As BExMessage = lKept.Messages.Cast(Of BExMessage)().Single()
            Assert.Equal(BExMessage.MessageType.Error, lMessage.MsgTy)
            Assert.Equal("Workbook is corrupted.", lMessage.Text)
        Next
    End Sub

    <Fact>
    Public Sub ItemsRenderTheirDataProvidersAfterEachNewResult()
        Start()
        Dim lApp As New HostWorkbook()
        Dim lDp1 As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        Dim lDp2 As BExDataProvider = SetDataProvider(lApp, "DP_2", "SALES_PLAN")
        lApp.Synchronize = True
        ' Both items are created through Process, and RENDER_CLASS names GridItem by its full type
        ' name.
        Command(lApp, "CMD", "SET_ITEM", "ITEM_NAME", "GRID_1", "RENDER_CLASS", GetType(GridItem).FullName, "DATA_PROVIDER", "DP_1")
        Command(lApp, "CMD", "SET_ITEM", "ITEM_NAME", "GRID_2", "RENDER_CLASS", GetType(GridItem).FullName, "DATA_PROVIDER", "DP_2")
        Dim lGrid1 As GridItem = CType(lApp.Items("GRID_1"), GridItem)
        Dim lGrid2 As GridItem = CType(lApp.Items("GRID_2"), GridItem)

        ' Render without arguments renders every item.
        lApp.Render()
        Dim lOldLines As String() = lGrid1.Lines.ToArray()
        Assert.Equal(New String() {"DP_1"}.Concat(GridLines(lDp1)), lOldLines)
        Assert.Equal(New String() {"DP_2"}.Concat(GridLines(lDp2)), lGrid2.Lines)

        ' GRID_2 moves to DP_1, GRID_1 shows DP_2 besides; then DP_1 gets a new result.
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "SET_PROPERTIES")
        lParameter.Add("ITEM_NAME", "GRID_2")
        lParameter.Add("DATA_PROVIDER", "DP_1")
        ' Besides the name, the target parameter carries an index. GRID_2's data provider and
        ' target both become DP_1.
        lParameter.Add("TARGET_DATA_PROVIDER", 1, "DP_1")
        lApp.Process(lParameter)
        ' SetTargetDataProvider adds DP_2 to GRID_1's targets; its later render shows blocks for
        ' both DP_1 and DP_2.
        lGrid1.SetTargetDataProvider(lDp2)
        ' Assigning the InfoProvider again gives DP_1 a new result set, whose grid then starts
        ' with a Calendar Year column.
        lDp1.AssignInfoProvider("SALES")
        lApp.FrontendUpdate()
        ' Only GRID_2 is rendered here. GRID_1 keeps its old lines although DP_1 changed.
        lApp.Render(New ArrayList({lGrid2}))

        Assert.Equal(1, lGrid2.NewResults)
        Assert.Equal(New String() {"DP_1"}.Concat(GridLines(lDp1)), lGrid2.Lines)
        Assert.StartsWith("Calendar Year |", lGrid2.Lines(1))
        Assert.Equal(lOldLines, lGrid1.Lines)
        ' Rendering by data provider redraws every item that targets DP_1, GRID_1 included.
        lApp.Render(iDataProviders:=New ArrayList({lDp1}))
        Assert.Equal(New String() {"DP_1", "DP_2"}, lGrid1.Lines.Where(Function(l) l.StartsWith("DP_")).OrderBy(Function(l) l))
        ' GRID_1 holds two name lines plus both grids. Because the old lines were cleared first,
        ' the total is exactly the two grid line counts plus 2.
        Assert.Equal(GridLines(lDp1).Concat(GridLines(lDp2)).Count() + 2, lGrid1.Lines.Count)
        Command(lApp, "CMD", "REMOVE_ITEM", "ITEM_NAME", "GRID_1")
        Assert.True(lGrid1.Deleted)
        Assert.Null(lApp.Items("GRID_1"))
        Assert.Equal(1, lApp.Items.Count)
        ' An item whose data provider was removed is copied too.
        Command(lApp, "CMD", "SET_ITEM", "ITEM_NAME", "TEXT_1", "RENDER_CLASS", GetType(GridItem).FullName, "DATA_PROVIDER", "DP_2", "TARGET_DATA_PROVIDER", "DP_1")
        ' TEXT_1's data provider, DP_2, is removed before the copy, and the copy still takes the
        ' new name.
        Command(lApp, "CMD", "REMOVE_DATA_PROVIDER", "DATA_PROVIDER", "DP_2")
        Assert.Equal("TEXT_2", CType(lApp.Items("TEXT_1"), GridItem).CopyAs("TEXT_2").Name)
    End Sub

    <Fact>
    Public Sub WorkbookSettingsAreKeptInTheWorkbookState()
        Start()
        Dim lApp As New HostWorkbook()
        SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lChanges As Integer
        ' Four drag-and-drop commands follow, and four events are counted. ALLOW_DRAGDROP
        ' therefore raises the event even though drag and drop is already allowed at that point.
        AddHandler lApp.Properties.DragAndDropChanged, Sub() lChanges += 1

        Command(lApp, "CMD", "DISABLE_DRAGDROP")
        Assert.False(lApp.Properties.AllowDragAndDrop)
        Command(lApp, "CMD", "TOGGLE_DRAGDROP")
        Assert.True(lApp.Properties.AllowDragAndDrop)
        Command(lApp, "CMD", "ALLOW_DRAGDROP")
        Command(lApp, "CMD", "TOGGLE_DRAGDROP")
        lApp.Properties.NotExistsValue = "n/a"
        lApp.Properties.TransferMode = BExApplication.BExTransferMode.DoNotTransferBeforeNavigation
        lApp.Properties.StyleUpdateMode = BExApplicationProperties.BExStyleUpdateMode.Never
        ' With ParentMode set to DataProvider and ParentValue "DP_1", the reopened workbook's
        ' ParentName is DP_1's query, "SALES_OVERVIEW".
        lApp.Properties.ParentMode = BExApplicationProperties.BExParentMode.DataProvider
        lApp.Properties.ParentValue = "DP_1"
        lApp.Properties.Theme = "Blue"
        lApp.Properties.RefreshWBOnOpen = True
        lApp.Properties.UseOptimizeStorage = False
        ' Every setting is read back from the one kept text.
        Dim lKept As New HostWorkbook(lApp.Keep())

        Assert.Equal(4, lChanges)
        Assert.False(lKept.Properties.AllowDragAndDrop)
        Assert.Equal("n/a", lKept.Properties.NotExistsValue)
        Assert.Equal(BExApplication.BExTransferMode.DoNotTransferBeforeNavigation, lKept.Properties.TransferMode)
        Assert.Equal(BExApplicationProperties.BExStyleUpdateMode.Never, lKept.Properties.StyleUpdateMode)
        Assert.Equal("SALES_OVERVIEW", lKept.ParentName)
        Assert.Equal("Blue", lKept.Properties.Theme)
        Assert.True(lKept.Properties.RefreshWBOnOpen)
        Assert.False(lKept.Properties.UseOptimizeStorage)
    End Sub

    <Fact>
    Public Sub DisposeFreesThePageAndRemovesTheDataProviders()
        Start()
        Dim lApp As New HostWorkbook()
        SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lRemoved As New List(Of String)
        AddHandler lApp.DataProviders("DP_1").Remove, Sub(d) lRemoved.Add(d.Name)
        Dim lGrid As RRX_XLS_GRIDTable = Nothing
        ' lGrid, lMessages and the three integers receive the outputs of the direct server call
        ' below.
        Dim lMessages As New BICS_PROV_T_MESSAGE
        Dim lMaxX, lMaxY, lEditable As Integer

        ' Dispose removes DP_1, which raises its Remove event. Afterwards, reading DataProviders
        ' throws DeleteMe.
        lApp.Dispose()

        Assert.Equal(New String() {"DP_1"}, lRemoved)
        Assert.Throws(Of BExApplication.DeleteMe)(Function() lApp.DataProviders)
        ' The freed page is seen on the server: the result call the library made before now
        ' finds no data provider.
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET(lApp.Name, "DP_1", lMaxX, lMaxY, lEditable, lGrid, Nothing, Nothing, Nothing, Nothing, lMessages, Nothing)
        Assert.Empty(lGrid)
        Assert.Equal("008", lMessages.Single().Msgno)
    End Sub

    <Fact>
    Public Sub LogOffTakesTheWorkbookOfflineAndANewLogOnStartsAfresh()
        Start()
        Dim lApp As New HostWorkbook()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lLines As List(Of String) = GridLines(lDp)

        ' LogOff takes the data provider offline, clears the server state and resets LastRefreshed
        ' to Date.MinValue.
        CommunicationFactory.LogOff()
        Assert.False(lDp.Online)
        Assert.False(lApp.ServerStateExists)
        Assert.Equal(Date.MinValue, lApp.LastRefreshed)

        ' The new session hands out its ids afresh; the cleared buffer takes them again.
        CommunicationFactory.LogOn("ANALYST", "secret")
        ' Synchronize sets the workbook up again on the new session, and the grid matches the one
        ' from before the logoff.
        lApp.Synchronize = True
        Assert.True(lDp.Online)
        Assert.True(lApp.ServerStateExists)
        Assert.Equal(lLines, GridLines(lDp))
    End Sub

    <Fact>
    Public Sub IdleTimeoutCutsTheBackendConnection()
        ' The timer counts idle minutes; its tick is shortened here so that one "minute" passes
        ' at once. A timeout of 1 then cuts the connection on the first tick after the last call.
        Dim lTimer As Timers.Timer = CType(GetType(BExApplication).GetField("pTimer", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Timers.Timer)
        ' The handler sets the event on the timer's thread, and WaitOne waits at most 5000 ms for
        ' it.
        Dim lCut As New Threading.ManualResetEvent(False)
        Dim lHandler As BExApplication.BackendConnectionCutEventHandler = Sub() lCut.Set()
        Dim lApp As BExApplication = Start("ANA_IDLE_TIMEOUT=1")
        ' The event is shared, so the handler is removed in Finally and the interval is set back
        ' to 60000 ms, one minute, for later sessions.
        AddHandler BExApplication.BackendConnectionCut, lHandler
        Try
            lTimer.Interval = 50
            ' This call is the last backend call, so the idle count starts after it.
            SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")

            Assert.True(lCut.WaitOne(5000))
        Finally
            RemoveHandler BExApplication.BackendConnectionCut, lHandler
            lTimer.Interval = 60000
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsGoToTheServerWithTheNextCall()
        Start()
        Dim lApp As New HostWorkbook()
        SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Command(lApp, "CMD", "SET_ITEM", "ITEM_NAME", "GRID_1", "RENDER_CLASS", GetType(GridItem).FullName, "DATA_PROVIDER", "DP_1")
        lApp.Render()
        ' The number of statistic rows gathered before the dialog event.
        Dim lRows As Integer = BExApplication.StatisticInfo.Count

        BExApplication.SendProcessDialogStartEvent("SELECTOR")

        Assert.Contains(BExApplication.StatisticInfo, Function(r) r.Eventid = "15004" AndAlso r.Handletp = "ITEM" AndAlso r.Objname = "GRID_1")
        Assert.Contains(BExApplication.StatisticInfo, Function(r) r.Eventid = "15101" AndAlso r.Objname = lApp.Name)
        ' The server has received as many statistic events as there were rows before the dialog
        ' event, so the gathered rows went out with that event's call.
        Assert.Equal(lRows, CommunicationFactory.SAPConnection.Server.StatisticEvents)
    End Sub

    <Fact>
    Public Sub FeatureFlagsComeFromTheServerUnlessTheRegistryOverrides()
        ' The server sets ANA_SAVE_VAR_VALUES on and leaves ANA_ALLOW_DP_SORT and ANA_USE_SIDGRID
        ' off.
        Start("ANA_SAVE_VAR_VALUES=X")
        Assert.True(BExUtil.isActiveANA_SAVE_VAR_VALUES)
        Assert.False(BExUtil.isActiveANA_ALLOW_DP_SORT)
        Assert.False(BExUtil.CheckServerFlag("ANA_USE_SIDGRID", "Y"))

        Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\SAP\BEx\Analyzer")
            Try
                ' Registry values alone change nothing: ANA_ALLOW_DP_SORT stays off.
                lKey.SetValue("ANA_ALLOW_DP_SORT", "true")
                lKey.SetValue("ANA_SAVE_VAR_VALUES", "")
                Assert.False(BExUtil.isActiveANA_ALLOW_DP_SORT)

                ' Once DEBUG_FEATURE is set, the registry overrides the server. The value given
                ' turns ANA_ALLOW_DP_SORT on and ANA_SAVE_VAR_VALUES off, and ANA_USE_SIDGRID,
                ' which has no registry value, reads as on.
                lKey.SetValue("DEBUG_FEATURE", "X")
                Assert.True(BExUtil.isActiveANA_ALLOW_DP_SORT)
                Assert.False(BExUtil.isActiveANA_SAVE_VAR_VALUES)
                Assert.True(BExUtil.isActiveANA_USE_SIDGRID)
            Finally
                For Each lName As String In New String() {"DEBUG_FEATURE", "ANA_ALLOW_DP_SORT", "ANA_SAVE_VAR_VALUES"}
                    ' DeleteValue with False does not throw for a missing value. The key itself is
                    ' left in place.
                    lKey.DeleteValue(lName, False)
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TraceFilesAreWrittenUnderTheTemporaryFolder()
        ' A unique folder under the temporary path, with BW\Analyzer\Traces created in advance.
        Dim lTemp As String = Path.Combine(Path.GetTempPath(), "trace_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(lTemp, "BW", "Analyzer", "Traces"))
        Dim lOldTemp As String = Environment.GetEnvironmentVariable("TEMP")
        ' The new domain copies the current setup, so it finds this assembly and the library. TEMP
        ' is changed before TraceRun is created there, and environment variables are shared by the
        ' whole process.
        Dim lDomain As AppDomain = AppDomain.CreateDomain("Trace", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Environment.SetEnvironmentVariable("TEMP", lTemp)
            Dim lRun As TraceRun = CType(lDomain.CreateInstanceAndUnwrap(GetType(TraceRun).Assembly.FullName, GetType(TraceRun).FullName), TraceRun)
            Dim lFile As String = lRun.Refresh()

            Dim lTraces As String() = Directory.GetFiles(Path.Combine(lTemp, "BW", "Analyzer", "Traces"))
            ' Exactly one trace file exists, and it is the file the run reported.
            Assert.Equal(Path.GetFileName(lFile.Replace("\", "/")), Path.GetFileName(lTraces.Single()))
            Dim lLines As String() = File.ReadAllLines(lTraces.Single())
            ' A header line comes first; each later line starts with the trace level, then class
            ' and method.
            Assert.StartsWith("TraceLevel;Class;Method;", lLines(0))
            Assert.Contains(lLines, Function(l) l.StartsWith("2;BExApplication.Refresh - Backend Call;"))
            Assert.Contains(lLines, Function(l) l.StartsWith("3;BExApplication.GetTemplate;"))
            Assert.Contains(lLines, Function(l) l.StartsWith("2;BExApplication.Refresh - Synchronize with Backend;"))
            Assert.Contains(lLines, Function(l) l.StartsWith("1;BExApplication.Refresh;"))
        Finally
            ' TEMP is restored, the domain unloaded and the folder deleted, even when an assert
            ' fails.
            Environment.SetEnvironmentVariable("TEMP", lOldTemp)
            AppDomain.Unload(lDomain)
            Directory.Delete(lTemp, True)
        End Try
    End Sub

End Class
