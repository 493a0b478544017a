' The stand-in back-end server: a plain in-process replacement of the analytic back-end that
' the library's RFC calls reach (the real server cannot be had here). Its data comes from a data
' file (ServerData.xml, or the file a setting names); each logon opens a session that keeps the
' workbooks and data providers the front end sets, answers the commands the front end sends in
' the XML it reads, and computes result grids from the fact rows. The commands are handled by the
' parts of this class in the files beside it.

Namespace BackendStandIn

    Public Class BackendException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    ''' <summary>
    ''' What a command carries into its handler and gives back: the request, the answer and the
    ''' message table.
    ''' </summary>
    Public Class ServerCall
        Public Request As ServerRequest
        Public Output As String = ""
        Public Messages As BICS_PROV_T_MESSAGE
        Public Handled As Boolean

        Public ReadOnly Property Command() As String
            Get
                Return Request.Command
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The data of one data file, shared by all sessions on it: the model and what the sessions
    ''' saved (planning values, views, variants, workbooks).
    ''' </summary>
    Public Class ServerStore
        Private Shared psStores As New Dictionary(Of String, ServerStore)

        Public Model As ServerModel
        ''' <summary>
        ''' Objects saved on the server by kind (VIEW, VARIANT, WORKBOOK, ...) and name.
        ''' </summary>
        Public Saved As New Dictionary(Of String, Dictionary(Of String, Object))

        Public Shared Function ForFile(ByVal iDataFile As String) As ServerStore
            Dim lKey As String = If(iDataFile, "")
            SyncLock psStores
                Dim lStore As ServerStore = Nothing
                If Not psStores.TryGetValue(lKey, lStore) Then
                    Dim lDocument As XDocument
                    If lKey = "" Then
                        Using lStream As Stream = GetType(ServerStore).Assembly.GetManifestResourceStream("ServerData.xml")
                            lDocument = XDocument.Load(lStream)
                        End Using
                    ElseIf File.Exists(lKey) Then
                        lDocument = XDocument.Load(lKey)
                    Else
                        Throw New BackendException("The server's data file " & lKey & " does not exist.")
                    End If
                    lStore = New ServerStore With {.Model = ServerModel.Load(lDocument)}
                    psStores(lKey) = lStore
                End If
                Return lStore
            End SyncLock
        End Function

        Public Function Objects(ByVal iKind As String) As Dictionary(Of String, Object)
            If Not Saved.ContainsKey(iKind) Then Saved(iKind) = New Dictionary(Of String, Object)
            Return Saved(iKind)
        End Function
    End Class

    Partial Public Class BackendServer

        Private pStore As ServerStore
        Private pUser As String
        Private pOpen As Boolean
        Private pSids As New SidBuffer
        Private pWorkbooks As New Dictionary(Of String, WorkbookState)
        Private pNextHandle As Integer
        ''' <summary>
        ''' Statistics rows the front end sent with its calls.
        ''' </summary>
        Private pStatisticCount As Integer
        ''' <summary>
        ''' Values entered but not saved yet, per InfoProvider: fact rows added or changed.
        ''' </summary>
        Private pPlanBuffer As New Dictionary(Of String, List(Of FactRow))

        ''' <summary>
        ''' Opens a session for the user on the data of the file (the shipped data file when it is
        ''' empty). A user the data file does not list is refused.
        ''' </summary>
        Public Shared Function Open(ByVal iDataFile As String, ByVal iUser As String, ByVal iPassword As String) As BackendServer
            Dim lStore As ServerStore = ServerStore.ForFile(iDataFile)
            Dim lUser As String = If(iUser, "").ToUpperInvariant()
            If lStore.Model.Users.Count > 0 AndAlso Not lStore.Model.Users.Contains(lUser) Then
                Throw New BackendException("User " & iUser & " is not known on the server.")
            End If
            Return New BackendServer With {.pStore = lStore, .pUser = lUser, .pOpen = True}
        End Function

        Public Sub Close()
            pOpen = False
            pWorkbooks.Clear()
            pPlanBuffer.Clear()
        End Sub

        Friend ReadOnly Property Model() As ServerModel
            Get
                Return pStore.Model
            End Get
        End Property

        Friend ReadOnly Property Store() As ServerStore
            Get
                Return pStore
            End Get
        End Property

        Public ReadOnly Property User() As String
            Get
                Return pUser
            End Get
        End Property

        Public ReadOnly Property ServerVersion() As String
            Get
                Return Model.Version
            End Get
        End Property

        ''' <summary>
        ''' The rows of the statistics table the front end sent with its last call.
        ''' </summary>
        Public ReadOnly Property StatisticEvents() As Integer
            Get
                Return pStatisticCount
            End Get
        End Property

        Public Function CustomProperty(ByVal iName As String) As String
            Dim lValue As String = Nothing
            If Model.Properties.TryGetValue(iName, lValue) Then Return lValue
            Return Nothing
        End Function

        Public Function TextPoolEntry(ByVal iGroup As String, ByVal iKey As String) As String
            Dim lText As String = Nothing
            If Model.TextPool.TryGetValue(iGroup & "/" & iKey, lText) Then Return lText
            Return Nothing
        End Function

        Public Function MessageLongText(ByVal iMsgId As String, ByVal iMsgNo As String) As String
            Dim lMessage As XElement = Nothing
            If Model.MessageTexts.TryGetValue(iMsgId & "/" & iMsgNo, lMessage) Then Return lMessage.Value
            Return Nothing
        End Function

        Public ReadOnly Property Sids() As SidBuffer
            Get
                Return pSids
            End Get
        End Property

        Public Function InfoObjectProperties(ByVal iName As String) As com.sap.bi.et.Communication.RZX0.RSZ_X_COBPRO
            Dim lCha As Characteristic = Nothing
            If iName Is Nothing OrElse Not Model.Characteristics.TryGetValue(iName, lCha) Then Return Nothing
            ' The data file gives each value one text, which serves as short, medium and long text.
            Dim lTexts As String = If(lCha.Texts.Values.Any(Function(t) t <> ""), "X", "")
            Return New com.sap.bi.et.Communication.RZX0.RSZ_X_COBPRO With {.IOBJNM = iName, .TXTSHFL = lTexts, .TXTMDFL = lTexts, .TXTLGFL = lTexts}
        End Function

        Private Sub CheckOpen()
            If Not pOpen Then Throw New BackendException("The session has ended.")
        End Sub

        ''' <summary>
        ''' Adds a message of the server's message texts, its variables filled in.
        ''' </summary>
        Friend Sub AddMessage(ByVal tMessages As BICS_PROV_T_MESSAGE, ByVal iNumber As String, ByVal ParamArray iVariables As String())
            Dim lDefinition As XElement = Model.MessageTexts("BACKEND/" & iNumber)
            Dim lText As String = ServerModel.Attr(lDefinition, "text")
            Dim lValues(3) As String
            For i As Integer = 0 To 3
                lValues(i) = If(i < iVariables.Length, iVariables(i), "")
                lText = lText.Replace("&" & (i + 1).ToString(CultureInfo.InvariantCulture), lValues(i))
            Next
            tMessages.Add(New BICS_PROV_MESSAGE With {.Msgid = "BACKEND", .Msgno = iNumber, .Msgty = ServerModel.Attr(lDefinition, "type"), .Text = lText, _
                                                      .Msgv1 = lValues(0), .Msgv2 = lValues(1), .Msgv3 = lValues(2), .Msgv4 = lValues(3)})
        End Sub

        Friend Function Workbook(ByVal iName As String) As WorkbookState
            Dim lWorkbook As WorkbookState = Nothing
            If Not pWorkbooks.TryGetValue(If(iName, ""), lWorkbook) Then
                lWorkbook = New WorkbookState With {.Name = iName}
                pWorkbooks(If(iName, "")) = lWorkbook
            End If
            Return lWorkbook
        End Function

        Friend Sub FreeWorkbook(ByVal iName As String)
            pWorkbooks.Remove(If(iName, ""))
        End Sub

        ''' <summary>
        ''' The fact rows of an InfoProvider as this session sees them: the stored ones with the
        ''' session's unsaved planning values laid over.
        ''' </summary>
        Friend Function Facts(ByVal iInfoProvider As String) As List(Of FactRow)
            Dim lRows As New List(Of FactRow)(Model.InfoProviders(iInfoProvider).Facts)
            Dim lBuffer As List(Of FactRow) = Nothing
            If pPlanBuffer.TryGetValue(iInfoProvider, lBuffer) Then lRows.AddRange(lBuffer)
            Return lRows
        End Function

        Friend Function PlanBuffer(ByVal iInfoProvider As String) As List(Of FactRow)
            If Not pPlanBuffer.ContainsKey(iInfoProvider) Then pPlanBuffer(iInfoProvider) = New List(Of FactRow)
            Return pPlanBuffer(iInfoProvider)
        End Function

        Friend Function BufferContainsData(ByVal iWorkbook As WorkbookState) As Boolean
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                Dim lBuffer As List(Of FactRow) = Nothing
                If pPlanBuffer.TryGetValue(lDp.Query.InfoProvider, lBuffer) AndAlso lBuffer.Count > 0 Then Return True
                If lDp.Query.InputReady Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' RSR_NET_INTERFACE: one command, its answer, and its messages in the table.
        ''' </summary>
        Public Function NetInterface(ByVal iInput As String, ByRef eRaw As Byte(), ByVal tMessages As BICS_PROV_T_MESSAGE, ByVal tStatistic As RSSTA_S_EVENTINPUTTable) As String
            CheckOpen()
            If tStatistic IsNot Nothing Then pStatisticCount = tStatistic.Count
            Dim lCall As New ServerCall With {.Request = ServerRequest.Parse(iInput), .Messages = tMessages}
            Try
                HandleCore(lCall)
                If Not lCall.Handled Then HandleNavigation(lCall)
                If Not lCall.Handled Then HandleVariables(lCall)
                If Not lCall.Handled Then HandleDefinitions(lCall)
                If Not lCall.Handled Then HandlePlanning(lCall)
                If Not lCall.Handled Then HandleJumps(lCall)
                If Not lCall.Handled Then HandleObjects(lCall)
            Catch ex As BackendException
                Throw
            Catch ex As Exception
                ' A fault inside the server aborts the call, as a server's runtime error does.
                Throw New BackendException("The server aborted " & lCall.Command & ": " & ex.Message)
            End Try
            If Not lCall.Handled Then
                AddMessage(tMessages, "007", If(lCall.Request("APPLICATION") <> "", lCall.Request("APPLICATION") & "/", "") & lCall.Command)
            End If
            eRaw = New Byte() {}
            Return lCall.Output
        End Function

        Partial Private Sub HandleNavigation(ByVal iCall As ServerCall)
        End Sub
        Partial Private Sub HandleVariables(ByVal iCall As ServerCall)
        End Sub
        Partial Private Sub HandleDefinitions(ByVal iCall As ServerCall)
        End Sub
        Partial Private Sub HandlePlanning(ByVal iCall As ServerCall)
        End Sub
        Partial Private Sub HandleJumps(ByVal iCall As ServerCall)
        End Sub
        Partial Private Sub HandleObjects(ByVal iCall As ServerCall)
        End Sub

        ''' <summary>
        ''' Rsr_Net_Buffer: the strings of the ids the front end has not received yet.
        ''' </summary>
        Public Function Buffer(ByVal tDelta As RRS_NET_S_DELTATable) As Boolean
            CheckOpen()
            pSids.TakeDelta(tDelta)
            Return True
        End Function

        ''' <summary>
        ''' The result of a data provider, Nothing with a message when the workbook or data
        ''' provider is unknown.
        ''' </summary>
        Public Function ResultSet(ByVal iWorkbook As String, ByVal iDataProvider As String, ByVal tMessages As BICS_PROV_T_MESSAGE) As ResultSet
            CheckOpen()
            Dim lWorkbook As WorkbookState = Workbook(iWorkbook)
            Dim lDp As DataProviderState = lWorkbook.DataProvider(iDataProvider)
            If lDp Is Nothing Then
                AddMessage(tMessages, "008", iDataProvider)
                Return Nothing
            End If
            Return ComputeResult(lWorkbook, lDp)
        End Function

    End Class

End Namespace
