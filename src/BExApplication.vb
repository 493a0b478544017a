' Manages one workbook session against a BI backend and exposes it to COM. It owns the data
' providers, items, messages, properties and variable container. Each round trip builds a
' BExParameter set, sends it through BackendCall, and loads the returned XML page back into those
' collections. Refresh sends INIT with the serialized page; FrontendUpdate then calls GetTemplate
' while the server state is flagged as changed, which parses the reply either as an XmlDocument or
' by streaming through Deserialize_Data; Render finally redraws the items. The flags
' pServerStateChanged, pRefreshed and pSynchronize link these steps, so SetServerStateChanged must
' come before FrontendUpdate for new data to be fetched. Shared state includes the statistic table
' filled by AddStatisticInfo1, an idle timer that raises BackendConnectionCut, and several public
' shared flags read across instances.
Imports System.Configuration

Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication
Imports BExCommunication = com.sap.bi.et.Communication

Imports System.Net.Security
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Timers

Imports System.Text
Imports System.IO

Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading
Imports com.sap.bi.et.analyzer.api.variables
Imports System.Data.Common

''' <summary>
''' The three GUID constants give the COM class, interface and events identifiers that the ComClass
''' attribute registers. Changing them breaks COM clients already bound to this class.
''' </summary>
<ComClass(BExApplication.ClassId, BExApplication.InterfaceId, BExApplication.EventsId)> _
Public Class BExApplication
    Implements IDisposable

#Region "ClassMember"
    Public Const ClassId As String = "D8B7BAE5-160A-4411-A179-5D740D4FCD2F"
    Public Const InterfaceId As String = "BC05229C-EF26-4A74-AA38-AA3C61A2B407"
    Public Const EventsId As String = "6112E71C-26D2-4FDC-B97A-781E562BE426"
#End Region

#Region "Configuration- Parameter"
    ''' <summary>
    ''' Consumed only by SynchronizeApplication. Standard refreshes whatever has no server state.
    ''' CompleteWorkbook judges by the all-providers state and drops the provider subset when single
    ''' provider refresh is supported. OnlyWorkbook passes iNoDataProvider to Refresh. CurrentState
    ''' only updates the frontend when server state already exists. None returns at once after
    ''' storing the flag.
    ''' </summary>
    Public Enum BExSynchronizationMode
        Standard = 0
        CompleteWorkbook = 1
        OnlyWorkbook = 2
        CurrentState = 3
        None = 4
    End Enum
#End Region

#Region "Events"
    'Event erzeugt zum gleichzeitigen Abfuellen der AdditionalInfos (Postproc)
    'Informiert geerbte Klasse, ob weitere Daten- die nicht statistisches
    'Merkmal, mit gelesen werden sollen.
    'Da sonst nur jeweils einzeln die Daten abgeholt werden
    Friend Event AdditionalDataFetch()
    ''' <summary>
    ''' Raised by GetTemplate when mass result retrieval is off; the argument is the provider subset
    ''' FrontendUpdate was given, or Nothing for the whole workbook.
    ''' </summary>
    Friend Event NewResultSet(ByVal iDataProviders As ArrayList)
    ''' <summary>
    ''' Raised by Process for commands it does not handle itself and for VALUE_CHECK with a
    ''' DATA_PROVIDER. ProcessCmdVarForWB in this class handles it too, so it runs alongside any
    ''' external subscribers.
    ''' </summary>
    Public Event ProcessCmd(ByVal iParameter As BExParameter)
    ''' <summary>
    ''' Raised by SaveArea before SAVE_AREA is sent, so listeners can move entered values into the
    ''' providers before the backend stores them.
    ''' </summary>
    Friend Event TransferValuesToBuffer()

    ''' <summary>
    ''' Shared across all instances and raised from OnIdleElapsed. Because System.Timers.Timer
    ''' raises Elapsed on a thread-pool thread when no synchronizing object is set, handlers run off
    ''' the UI thread.
    ''' </summary>
    Public Shared Event BackendConnectionCut()
#End Region


#Region "Internal Member"
    ''' <summary>
    ''' Replaced by a new BExVariables instance whenever GetTemplate or Deserialize_Data reads a
    ''' template. Callers should read VariableContainer again after a refresh rather than keep the
    ''' old reference.
    ''' </summary>
    Private pVariableContainer As BExVariables
    Private pDataProviders As BExDataProviders
    Private pHelpWindows As BExHelpWindows
    ''' <summary>
    ''' Copied from the shared counter in Init, so each instance in the process gets its own number;
    ''' for example, the third instance created gets 3. Render passes it as the handle id of its
    ''' statistic rows.
    ''' </summary>
    Private pHandle As Integer
    Private Shared psHandle As Integer
    Private pMessages As BExMessages
    Private pName As String
    Private pItems As BExItems
    ''' <summary>
    ''' Declared WithEvents, so the Handles clause on ThemeChanged follows whatever object is
    ''' assigned to this field.
    ''' </summary>
    Private WithEvents pProperties As BExApplicationProperties
    Private Shared psPageCounter As Integer
    ''' <summary>
    ''' Set by SetServerStateChanged and by SynchronizeApplication. FrontendUpdate calls GetTemplate
    ''' only while it is True, and GetTemplate clears it only after it has read data.
    ''' </summary>
    Private pServerStateChanged As Boolean
    ''' <summary>
    ''' Set True at the end of GetTemplate and cleared when the main connection drops or
    ''' FrontendUpdate sees a lost connection. It backs ServerStateExists and decides whether
    ''' LastRefreshed returns a date.
    ''' </summary>
    Private pRefreshed As Boolean                'Kennzeichen ob in Workbook Buffer vorhanden
    Private pLastRefreshed As Date
    Private pDisplay As IBExDisplay
    ''' <summary>
    ''' One table shared by every instance. AddStatisticInfo1 appends rows to it, and it is handed
    ''' to every RSR_NET_INTERFACE call made here.
    ''' </summary>
    Private Shared pstStatisticInfo As New BExCommunication.RSR_XLS_RFC.RSSTA_S_EVENTINPUTTable
    Private pSynchronize As Boolean
    ''' <summary>
    ''' True from Init until OnDispose. CheckValid throws DeleteMe once it is False, and Dispose
    ''' returns at once, so a second Dispose does nothing.
    ''' </summary>
    Private pValid As Boolean
    Private pDescription As String
    Private pTransferConfirmed As Boolean
    Private pUseCompression As Boolean
    Private pParentType As BExVariables.BExParentType
    Private pParentName As String
    ''' <summary>
    ''' Parsed from the page VERSION by _parseVersion, with 0 for missing or non-numeric text.
    ''' Serialize includes the workbook variable container only while it is 0, and SetVariables
    ''' raises 0 to 1.
    ''' </summary>
    Private pVersion As Integer
    Private pVariantUseDefault As Boolean
    Private pVariantToUse As String
    ''' <summary>
    ''' True only when the last template reported BUFFER_CONTAINS_DATA as X. ResetArea and
    ''' RefreshArea do nothing while it is False, and SaveArea clears it after saving.
    ''' </summary>
    Private pBufferContainsData As Boolean
    ''' <summary>
    ''' Holds the state mode last passed to SetVariables; Serialize turns it into the one-letter
    ''' STATE_MODE.
    ''' </summary>
    Private pStateMode As BExVariables.BExStateMode
    ''' <summary>
    ''' One timer for all instances, firing every 60000 ms, so pIdleCounter counts whole minutes.
    ''' Any instance's backend call or connection change resets the shared count.
    ''' </summary>
    Private Shared pTimer As New Timers.Timer
    Private Shared pIdleCounter As Integer
    Private pRevision As Integer
    Private pFrontendVersionInfo As String
#End Region

#Region "Public Member"
    ''' <summary>
    ''' Every constructor call with a Boolean overwrites this shared value, so it reflects the
    ''' instance created last.
    ''' </summary>
    Public Shared pWorkbookTrusted As Boolean
    ''' <summary>
    ''' Render works while Synchronize is False only when both pause flags are True. Render resets
    ''' bPauseRefreshSelector afterwards, so the bypass lasts for one render.
    ''' </summary>
    Public Shared bPauseRefresh As Boolean = False
    Public Shared bPauseRefreshSelector As Boolean = False
    ''' <summary>
    ''' When Process receives SHOW_VARIABLE_SCREEN and both flags are True, it clears them instead
    ''' of showing the screen again. ShowVariableScreen sets bVariableScreenDisplayed from its own
    ''' result.
    ''' </summary>
    Public Shared bButtonClickProcess As Boolean = False
    Public Shared bVariableScreenDisplayed As Boolean = False
    ''' <summary>
    ''' SetVariables copies its table into pRRMXVartable only when bRRMQyery is True and the table
    ''' has at least one row.
    ''' </summary>
    Public Shared bRRMQyery As Boolean = False
    Public Shared pRRMXVartable As DataTable
    ''' <summary>
    ''' Used by ParentName in DataProvider parent mode when Properties.ParentValue is empty.
    ''' </summary>
    Private pActiveDataProv As BExDataProvider
#End Region

#Region "Public Property"
    ''' <summary>
    ''' Variants need a parent to attach to, so this is False when ParentName is empty. In Visual
    ''' Basic, comparing a string to Nothing with = is also True for an empty string, so Nothing and
    ''' empty both give False.
    ''' </summary>
    Public ReadOnly Property areVariantsPossible() As Boolean
        Get
            If ParentName = Nothing OrElse ParentName.Equals("") Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reports the BUFFER_CONTAINS_DATA flag from the last template read.
    ''' </summary>
    Public ReadOnly Property BufferContainsData() As Boolean
        Get
            Return pBufferContainsData
        End Get
    End Property

    ''' <summary>
    ''' The overridable members below return fixed defaults; derived classes replace them for their
    ''' host.
    ''' </summary>
    Public Overridable ReadOnly Property Connect() As Object
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DataProviders() As BExDataProviders
        Get
            ' Throws DeleteMe after disposal, so code that reaches the providers through this
            ' property fails early instead of getting Nothing.
            CheckValid()
            Return (pDataProviders)
        End Get
    End Property

    ''' <summary>
    ''' The setter is empty, so assignments have no effect. GetTemplate takes the separator from the
    ''' current thread culture.
    ''' </summary>
    Protected Shared WriteOnly Property DecimalSeparator() As BExApplication.AllowedDecimalSeparators
        Set(ByVal Value As BExApplication.AllowedDecimalSeparators)
        End Set
    End Property

    ''' <summary>
    ''' The base returns empty, so GetTemplate sends an empty DATE_MASK unless a derived class
    ''' overrides this. TimeMask below works the same way.
    ''' </summary>
    Public Overridable ReadOnly Property DateMask() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property TimeMask() As String
        Get
            Return ""
        End Get
    End Property

    Public Property Description() As String
        Get
            Return pDescription
        End Get
        Set(ByVal Value As String)
            pDescription = Value
        End Set
    End Property

    Public Property FrontendVersionInfo() As String
        Get
            Return pFrontendVersionInfo
        End Get
        Set(value As String)
            pFrontendVersionInfo = value
        End Set
    End Property

    ''' <summary>
    ''' GetExecutingAssembly returns the assembly that contains this code, so a derived class in
    ''' another assembly still gets this one unless it overrides the property.
    ''' </summary>
    Public Overridable ReadOnly Property ExecutingAssembly() As System.Reflection.Assembly
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly
        End Get
    End Property

    Protected Overridable ReadOnly Property PageDefinition() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Handle() As Integer
        Get
            Return pHandle
        End Get
    End Property

    Public ReadOnly Property Items() As BExItems
        Get
            Return pItems
        End Get
    End Property

    ''' <summary>
    ''' Without server state the stored date is reset to Nothing, which for a Date means
    ''' DateTime.MinValue. It stays reset until GetTemplate sets both the flag and the date again;
    ''' setting ServerStateExists to True does not restore it.
    ''' </summary>
    Public ReadOnly Property LastRefreshed() As System.DateTime
        Get
            If Not pRefreshed Then
                pLastRefreshed = Nothing
            End If

            Return pLastRefreshed
        End Get
    End Property

    Public ReadOnly Property Messages() As BExMessages
        Get
            Return pMessages
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' Worked cases. In WorkbookId mode it returns WorkbookId. In DataProvider mode it returns the
    ''' named provider's Query, or the active provider's Query when ParentValue is empty, or "" when
    ''' that provider or its Query is missing. Otherwise two or more providers give WorkbookId,
    ''' exactly one gives its Query or "", and zero providers give "". The loop always returns on
    ''' its first pass.
    ''' </summary>
    Public ReadOnly Property ParentName() As String
        Get
            If Properties.ParentMode = API.BExApplicationProperties.BExParentMode.WorkbookId Then
                Return Properties.WorkbookId
            ElseIf Properties.ParentMode = API.BExApplicationProperties.BExParentMode.DataProvider Then
                Dim lDataProvider As BExDataProvider
                If Not Properties.ParentValue = "" Then
                    lDataProvider = DataProviders.Item(Properties.ParentValue)
                Else
                    lDataProvider = Me.ActiveDataProv
                End If
                If Not lDataProvider Is Nothing AndAlso Not lDataProvider.Query Is Nothing Then
                    Return lDataProvider.Query
                Else
                    Return ""
                End If
            Else
                If Me.DataProviders.Count > 1 Then
                    Return Properties.WorkbookId
                Else
                    For Each lDataProvider As BExDataProvider In Me.DataProviders
                        If Not lDataProvider.Query Is Nothing Then
                            Return lDataProvider.Query
                        Else
                            Return ""
                        End If
                    Next
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same mode choice as ParentName, but in default mode the count is checked against
    ''' exactly 1. With zero providers, ParentName gives "" while ParentType gives Workbook.
    ''' </summary>
    Public ReadOnly Property ParentType() As BExVariables.BExParentType
        Get
            If Properties.ParentMode = API.BExApplicationProperties.BExParentMode.WorkbookId Then
                Return BExVariables.BExParentType.Workbook
            ElseIf Properties.ParentMode = API.BExApplicationProperties.BExParentMode.DataProvider Then
                Return BExVariables.BExParentType.Query
            Else
                If Me.DataProviders.Count = 1 Then
                    Return BExVariables.BExParentType.Query
                Else
                    Return BExVariables.BExParentType.Workbook
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Moves the ThemeChanged subscription from the old properties object to the new one, so a
    ''' replaced object no longer calls back into this instance.
    ''' </summary>
    Public Overridable Property Properties() As BExApplicationProperties
        Get
            Return pProperties
        End Get
        Set(ByVal Value As BExApplicationProperties)
            If Not pProperties Is Nothing Then
                RemoveHandler pProperties.ThemeChanged, AddressOf ThemeChanged
            End If
            pProperties = Value
            If Not pProperties Is Nothing Then
                AddHandler pProperties.ThemeChanged, AddressOf ThemeChanged
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property Precalculation() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lets callers mark or clear the server state directly; the setter does not touch the
    ''' LastRefreshed date.
    ''' </summary>
    Public Property ServerStateExists() As Boolean
        Get
            Return pRefreshed
        End Get
        Set(ByVal value As Boolean)
            pRefreshed = value
        End Set
    End Property

    ''' <summary>
    ''' True only when workbook-level state exists and every provider is Online. With no providers
    ''' it equals ServerStateExists.
    ''' </summary>
    Public ReadOnly Property ServerStateExistsForAllDataProviders() As Boolean
        Get
            Dim lExists As Boolean
            lExists = ServerStateExists
            For Each lDataProvider As BExDataProvider In DataProviders
                If Not lDataProvider.Online Then
                    lExists = False
                    Exit For
                End If
            Next
            Return lExists
        End Get
    End Property

    ''' <summary>
    ''' Ignores the workbook-level flag. It is True as soon as one provider is Online, and False
    ''' when there are no providers.
    ''' </summary>
    Public ReadOnly Property ServerStateExistsForADataProvider() As Boolean
        Get
            Dim lExists As Boolean
            lExists = False
            For Each lDataProvider As BExDataProvider In DataProviders
                If lDataProvider.Online Then
                    lExists = True
                    Exit For
                End If
            Next
            Return lExists
        End Get
    End Property

    Public Shared ReadOnly Property StatisticInfo() As BExCommunication.RSR_XLS_RFC.RSSTA_S_EVENTINPUTTable
        Get
            Return (pstStatisticInfo)
        End Get
    End Property

    ''' <summary>
    ''' The setter does more than store the value: it runs SynchronizeApplication in Standard mode,
    ''' which may call the backend. While disconnected, the value is not even stored.
    ''' </summary>
    Public Property Synchronize() As Boolean
        Get
            Return (pSynchronize)
        End Get
        Set(ByVal Value As Boolean)
            SynchronizeApplication(Value)
        End Set
    End Property

    Public ReadOnly Property TransferConfirmed() As Boolean
        Get
            Return pTransferConfirmed
        End Get
    End Property

    Public ReadOnly Property VariableContainer() As BExVariables
        Get
            Return pVariableContainer
        End Get
    End Property

    Public Property VariantUseDefault() As Boolean
        Get
            Return (pVariantUseDefault)
        End Get
        Set(ByVal Value As Boolean)
            pVariantUseDefault = Value
        End Set
    End Property

    Public Property VariantToUse() As String
        Get
            Return (pVariantToUse)
        End Get
        Set(ByVal Value As String)
            pVariantToUse = Value
        End Set
    End Property

    Public Property UseCompression() As Boolean
        Get
            Return pUseCompression
        End Get
        Set(ByVal value As Boolean)
            pUseCompression = value
        End Set
    End Property

    Overridable ReadOnly Property Hwnd() As Integer
        Get
            Return 1
        End Get
    End Property

    Public Property WorkbookRevision() As Integer
        Get
            Return (pRevision)
        End Get
        Set(ByVal Value As Integer)
            pRevision = Value
        End Set
    End Property

    Public Property ActiveDataProv() As BExDataProvider
        Get
            Return (pActiveDataProv)
        End Get
        Set(ByVal Value As BExDataProvider)
            pActiveDataProv = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Assembly Initialisierung
    ''' </summary>
    Shared Sub New()
        ' The shared constructor runs once per AppDomain. It only sets the interval and handler;
        ' the timer starts on connect or after a backend call.
        pTimer.Interval = 60000
        AddHandler pTimer.Elapsed, AddressOf OnIdleElapsed
    End Sub

    ''' <summary>
    ''' Init sets up the collections before the trust flag is stored in the shared field.
    ''' </summary>
    Public Sub New(Optional ByVal iWorkbookTrusted As Boolean = False)
        MyBase.New()
        Init()
        pWorkbookTrusted = iWorkbookTrusted
    End Sub

    ''' <summary>
    ''' DeSerializeApplication never throws for malformed XML; it returns a page holding only an
    ''' error message, which CreateFromDeSer then loads. This constructor leaves pWorkbookTrusted
    ''' unchanged.
    ''' </summary>
    Public Sub New(ByVal iXMLString As String)
        MyBase.New()
        Init()
        CreateFromDeSer(DeSerializeApplication(iXMLString))
    End Sub

    Private Sub Init()
        pValid = True

        ' Not tied to pName; this gives a small per-process number for statistics, while pName is
        ' what the backend uses as the key.
        psHandle += 1
        pHandle = psHandle

        ' The shared event holds a reference to this instance until OnDispose removes the handler,
        ' so an instance that is never disposed stays reachable.
        AddHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, New com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChangedEventHandler(AddressOf Me.CommunicationFactory_MainConnectionChanged)
        pDataProviders = New BExDataProviders(Me)
        pItems = New BExItems(Me)

        pServerStateChanged = False

        ' Every command sends this GUID-based name as WORKBOOK_NAME, so the backend keeps one page
        ' state per instance.
        pName = BExGUID.GetGuid25()
        pMessages = New BExMessages(Me)
        pProperties = New BExApplicationProperties(Me)
        pHelpWindows = New BExHelpWindows(Me)

        ' Matters only for local-storage serialization in SerializeApplication; server requests
        ' are never compressed.
        UseCompression = True
        pParentName = pName
        pParentType = BExVariables.BExParentType.None

        pVariableContainer = New BExVariables(Me)

        ' With VariantUseDefault True, Refresh asks the variable container for its default variant
        ' instead of using VariantToUse.
        pVariantUseDefault = True
        pVariantToUse = ""
    End Sub

    ''' <summary>
    ''' Synchornziert den Related BEx mit dem Server
    ''' </summary>
    ''' <param name="iValue"></param>
    ''' <remarks></remarks>
    Public Sub SynchronizeApplication(ByVal iValue As Boolean, Optional ByVal iSynchronizationMode As BExSynchronizationMode = BExSynchronizationMode.Standard)
        ' While disconnected nothing happens, and pSynchronize keeps its old value.
        If Not CommunicationFactory.Connected Then
            Exit Sub
        End If
        pSynchronize = iValue
        ' Passing False only records the flag. Render then skips its work unless both pause flags
        ' bypass it.
        If Not pSynchronize Then
            Exit Sub
        End If
        If iSynchronizationMode = BExSynchronizationMode.None Then
            Exit Sub
        End If
        Dim lServerStateExists, lServerStateExistsForAllDataProviders As Boolean
        ' Online providers are collected first. If all are online, the list becomes Nothing, which
        ' later calls treat as the whole workbook. For example, with 3 providers and 2 online,
        ' those 2 are passed; with all 3 online, Nothing is passed.
        Dim lDataProviders As New ArrayList
        lServerStateExists = ServerStateExists
        lServerStateExistsForAllDataProviders = ServerStateExistsForAllDataProviders
        Dim lAllExists As Boolean = lServerStateExists
        For Each lDataProvider As BExDataProvider In DataProviders
            If lDataProvider.Online Then
                lDataProviders.Add(lDataProvider)
            End If
        Next

        If lDataProviders.Count = DataProviders.Count Then
            lDataProviders = Nothing
        End If

        ' When single provider refresh is supported, Standard and OnlyWorkbook keep the partial
        ' list and judge by the workbook-level flag alone. When it is not supported, the list is
        ' always dropped, and only OnlyWorkbook uses the workbook-level flag instead of the
        ' all-providers flag.
        If Properties.SupportSingleDataProviderRefresh Then
            If iSynchronizationMode = BExSynchronizationMode.CompleteWorkbook Then
                lAllExists = lServerStateExistsForAllDataProviders
                lDataProviders = Nothing
            End If
        Else
            lDataProviders = Nothing
            If iSynchronizationMode = BExSynchronizationMode.OnlyWorkbook Then
                lAllExists = lServerStateExists
            Else
                lAllExists = lServerStateExistsForAllDataProviders
            End If
        End If

        If lAllExists Then
            ' Flagging the state as changed makes the following FrontendUpdate fetch a new
            ' template, without first sending INIT.
            pServerStateChanged = True
            'refresh only in case serverstate dont exist--> else other part of refresh will be done in FrontendUpdate
            FrontendUpdate(False, False, lDataProviders)
        Else
            ' Without usable server state, INIT is sent through Refresh and the frontend is then
            ' updated. CurrentState never starts a new server state.
            If iSynchronizationMode <> BExSynchronizationMode.CurrentState Then
                Dim lOnlyWorkbook As Boolean = False
                If iSynchronizationMode = BExSynchronizationMode.OnlyWorkbook Then
                    lOnlyWorkbook = True
                End If
                Refresh(False, False, lOnlyWorkbook, lDataProviders)
                FrontendUpdate(False, False, lDataProviders)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Integer.TryParse leaves 0 on failure; for example, "2" gives 2, while "" or "v2" give 0,
    ''' which makes Serialize send the variable container again.
    ''' </summary>
    Private Sub _parseVersion(ByVal version As String)
        If Not Integer.TryParse(version, pVersion) Then
            pVersion = 0
        End If
    End Sub

    ''' <summary>
    ''' Used by Render to pick items: all items, only those whose provider is Online, or only those
    ''' whose provider is offline.
    ''' </summary>
    Public Enum BExRenderMode
        Standard = 0
        ActiveItems = 1
        InactiveItems = 2
    End Enum

    Protected Enum AllowedDecimalSeparators
        Comma
        Dot
    End Enum

    ''' <summary>
    ''' Read by Process and ShowVariableScreen to decide whether pending planning values are
    ''' committed silently, after a Yes/No prompt, or not at all before navigation.
    ''' </summary>
    Public Enum BExTransferMode
        TransferBeforeNavigation = 0
        ConfirmTransferBeforeNavigation = 1
        DoNotTransferBeforeNavigation = 2
    End Enum


    ''' <summary>
    ''' The names are sent through ToString as the Objname of statistic rows.
    ''' </summary>
    Public Enum BExStatisticHandle
        RSR_NET_INTERFACE
        RSR_NET_RESULTSET_GET
        RSR_NET_RESULTSET_GET_S
        RSR_NET_BUFFER
    End Enum

    ''' <summary>
    ''' AddStatisticInfo1 sends these values to the backend as decimal text, so the numbers must
    ''' stay as they are.
    ''' </summary>
    Public Enum BExStatisticEventID
        ItemRendering = 15004
        ExcelFormatting = 15005
        ExcelShapeDrawing = 15006
        DeserializingMetaData = 15007
        DeserializingResult = 15008
        CopySheet = 15030
        OpenLocalWorkbook = 15031
        StoreMimeAsWorkbook = 15032
        UserInteraction = 15100

        AfterRender = 15101
        BeforeRender = 15102
        BytesTransferred = 15103
        PeakVirtualClientMemory = 15104
        ExitMacro = 15105
    End Enum

    Public Enum BExStatisticHandleType
        Application
        Item
        DataProvider
        NetConnector
        Excel
    End Enum

    Private Delegate Sub dDPProcess(ByVal lDataProvider As BExDataProvider, ByVal lItem As Object)

    ''' <summary>
    ''' Builds one statistic row and appends it to the shared table. For example, (BytesTransferred,
    ''' NetConnector, 0, "RSR_NET_INTERFACE", 0, n) gives Eventid "15103", Handletp "NCO ", Evcount
    ''' n and Handleid "0". Nothing guards the shared table against calls from several threads at
    ''' once.
    ''' </summary>
    Public Shared Sub AddStatisticInfo1(ByVal iEventID As BExStatisticEventID, _
                                       ByVal iHandleType As BExStatisticHandleType, _
                                       ByVal iEventTime As Decimal, _
                                       ByVal iObjName As String, _
                                       ByVal iHandleId As Integer, _
                                       Optional ByVal iCounter As Integer = 0)
        Dim lRow As New BExCommunication.RSR_XLS_RFC.RSSTA_S_EVENTINPUT

        lRow.Eventid = CInt(iEventID).ToString
        lRow.Evtime = iEventTime
        lRow.Evcount = iCounter
        lRow.Objname = iObjName
        Select Case iHandleType
            Case BExStatisticHandleType.Application
                lRow.Handletp = "APPL"
            Case BExStatisticHandleType.DataProvider
                lRow.Handletp = "DP"
            Case BExStatisticHandleType.Item
                lRow.Handletp = "ITEM"
            Case BExStatisticHandleType.NetConnector
                ' NCO and XLS carry a trailing space, which makes them four characters wide.
                lRow.Handletp = "NCO "
            Case BExStatisticHandleType.Excel
                lRow.Handletp = "XLS "
        End Select
        lRow.Handleid = iHandleId.ToString

        pstStatisticInfo.Add(lRow)

    End Sub

#Region "Protected Member Functions"
    ''' <summary>
    ''' The base only validates. Render starts its AfterRender timing just before this hook, so time
    ''' spent in overrides counts toward the AfterRender statistic.
    ''' </summary>
    Protected Overridable Sub AfterRender()
        CheckValid()
    End Sub

    ''' <summary>
    ''' After OnDispose, pValid is False, and every member that starts with CheckValid throws
    ''' DeleteMe.
    ''' </summary>
    Private Sub CheckValid()
        If Not pValid Then
            Throw New DeleteMe
        End If
    End Sub
#End Region

#Region "Friend Member Functions"
    ''' <summary>
    ''' Calls the Backend.
    ''' </summary>
    ''' <param name="iInput"></param>
    ''' <param name="eOutput"></param>
    ''' <param name="eRaw"></param>
    ''' <param name="iSubmitBuffer"></param>
    ''' <remarks>Before calling the backend, pending changes are checked</remarks>
    Friend Sub BackendCall(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw As Byte(), Optional ByVal iSubmitBuffer As Boolean = True)
        Dim lStartTime As Long
        Dim lResultSet As BExDataProvider
        Dim lMessages As New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
        Dim lError As Boolean
        Try
            CheckValid()
            lStartTime = DateTime.Now.Ticks
            ' With iSubmitBuffer set, each provider with a pending change validates its values. As
            ' soon as the worst message is an Error, the loop stops and the backend call is
            ' skipped, so bad planning input is not sent.
            If iSubmitBuffer Then
                For Each lResultSet In Me.DataProviders
                    If (Not lResultSet.ChangeLog Is Nothing AndAlso lResultSet.ChangeLog.PendingChange) Then
                        lResultSet.CheckValues()
                        If Me.Messages.WorstMessageType = BExMessage.MessageType.Error Then
                            lError = True
                        End If
                        If lError = True Then
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Only if Connected, do the BackendCall
            If Not CommunicationFactory.Connected Then
                Exit Sub
            Else
                If lError Then
                    Exit Sub
                End If
            End If
            ' The idle timer is paused during the call, so a long request does not count as idle
            ' time. The counter is then reset, so idle time is measured from the end of the last
            ' call.
            pTimer.Enabled = False
            pTimer.Stop()
            ' eOutput and eRaw are filled by the interface. When this method exits early
            ' (disconnected or validation error), they are left as the caller passed them.
            CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(iInput, eOutput, eRaw, lMessages, StatisticInfo)
            ' The connection's byte count is recorded as the Evcount of a BytesTransferred row.
            AddStatisticInfo1(BExStatisticEventID.BytesTransferred, BExStatisticHandleType.NetConnector, 0, BExStatisticHandle.RSR_NET_INTERFACE.ToString, 0, CommunicationFactory.SAPConnection.BytesTransferred)
            pTimer.Enabled = True
            pIdleCounter = 0
            pTimer.Start()
            ' Messages returned by the backend are merged into this application's collection,
            ' where validation and UI code read them.
            If (lMessages.Count > 0) Then
                ' Transfer Messages to MessageCollection
                pMessages.AddBicsMessages(lMessages)
            End If

        Catch ex As BExCommunication.BExRfcException     'Close the BackendConnection in case of "cancel the variablescreen"
            ' Both RFC failure types become BExConnectionLostException, whose constructor logs
            ' off, so an RFC error here ends the session. Any other exception is wrapped as
            ' CriticalProgramError.
            Throw New BExConnectionLostException(ex, lMessages)
        Catch ex As BExCommunication.BExRfcRuntimeException
            Throw New BExConnectionLostException(ex, lMessages)
        Catch ex As Exception
            Throw New Exception("CriticalProgramError", ex)
        End Try
    End Sub

#End Region

#Region "Public Member Functions"
    Protected Overridable Sub BeforeRender()
    End Sub

    ''' <summary>
    ''' An unknown provider name returns the string "#NAME" as a cell-style error value instead of
    ''' throwing.
    ''' </summary>
    Public Function BExGetCellData(ByVal iMemberX As String, ByVal iMemberY As String, ByVal iDataProv As String) As Object

        CheckValid()

        If pDataProviders.Item(iDataProv) Is Nothing Then
            Return "#NAME"
        Else
            Return pDataProviders.Item(iDataProv).GetCellDataFromXY(iMemberX, iMemberY)
        End If

    End Function

    ''' <summary>
    ''' Returns False when any provider with a change log has a pending change. Providers without a
    ''' change log are skipped. With iDisplayMessage set, an error message is also added.
    ''' </summary>
    Public Function CheckPlanValuesTransferred(Optional ByVal iDisplayMessage As Boolean = True) As Boolean
        Dim lPendingChange As Boolean
        lPendingChange = False
        For Each lDataProvider As BExDataProvider In Me.DataProviders
            If Not lDataProvider.ChangeLog Is Nothing Then ' in case no write back is allowed, there is a changelog
                If lDataProvider.ChangeLog.PendingChange Then
                    lPendingChange = True
                End If

            End If
        Next
        If lPendingChange Then
            If iDisplayMessage Then
                Me.Messages.AddNetMessage(BExAPITexts.MessagePlanValuesNotTransferred, BExMessage.MessageType.Error, "BExApplication: CheckPlanValuesTransferred", "XXX", "RSR_BEXANALYZER_TEXT_DE", False, "", "", "", "")
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads the page into the existing collections. Any PARENTTYPE other than the text of Query,
    ''' including a missing one, becomes Workbook.
    ''' </summary>
    Protected Sub CreateFromDeSer(ByVal iPage As BExDeSer_Page)
        CheckValid()
        pServerStateChanged = False
        Description = iPage.DESCRIPTION
        FrontendVersionInfo = iPage.FRONTEND_VERSION_INFO
        pDataProviders.CreateFromDeSer(iPage.DataProviders)
        Properties.CreateFromDeSer(iPage.Properties)
        pMessages.CreateFromDeSer(iPage.Messages)
        pItems.CreateFromDeSer(iPage.Items)
        pVariableContainer.CreateFromDeSer(iPage.VariableContainer)
        Dim lParentType As String = iPage.PARENTTYPE
        If lParentType = BExVariables.BExParentType.Query.ToString Then
            Me.pParentType = BExVariables.BExParentType.Query
        Else
            Me.pParentType = BExVariables.BExParentType.Workbook
        End If

        UseCompression = iPage.USE_COMPRESSION
        ' The version is parsed last, so it reflects the page just loaded.
        _parseVersion(iPage.VERSION)
    End Sub

    Public Property DisplayObject() As IBExDisplay
        Get
            CheckValid()
            Return pDisplay
        End Get
        Set(ByVal Value As IBExDisplay)
            CheckValid()
            pDisplay = Value
        End Set
    End Property

    ''' <summary>
    ''' The first 20 characters decide the path: after lowercasing and trimming, text that starts
    ''' with &lt;?xml or &lt;page is parsed as XML, and anything else is treated as compressed. For
    ''' example, "  &lt;?xml version=..." takes the plain path. Input shorter than 20 characters
    ''' makes Substring throw ArgumentOutOfRangeException, so a full page is required.
    ''' </summary>
    Public Shared Shadows Function DeSerializeApplication(ByVal iString As String) As BExDeSer_Page
        Dim lPageDefault As New BExDeSer_Page
        Dim lSerializer As New XmlSerializer(lPageDefault.GetType)

        If Not iString.Substring(0, 20).ToLower.Trim.StartsWith("<?xml") AndAlso Not iString.Substring(0, 20).ToLower.Trim.StartsWith("<page") Then
            If BExCompression.SupportsCompression Then
                Try
                    ' "&#x0;" is a character reference to NUL, which XML 1.0 forbids and
                    ' XmlSerializer rejects, so each one becomes a space before parsing.
                    Dim lReader As New System.IO.StringReader(BExCompression.DeCompress(iString, Nothing).Trim.Replace("&#x0;", " "))
                    Return CType(lSerializer.Deserialize(lReader), BExDeSer_Page)
                Catch ex As System.FormatException
                    Dim lReader As New System.IO.StringReader(iString.Replace("&#x0;", " "))
                    Return CType(lSerializer.Deserialize(lReader), BExDeSer_Page)
                Catch ex As InvalidOperationException

                    Dim lMessages(1) As BExDeSer_Message
                    Dim lMessage As New BExDeSer_Message
                    lMessage.ARBGB = "RSR_EXCEL_RUNTIME_DE"
                    lMessage.HASLONGTEXT = "X"
                    lMessage.MSGTY = "E"
                    lMessage.TEXT = BExAPITexts.WorkbookCorrupted
                    lMessage.TXTNR = "013"
                    lMessage.ZEILE = "013"
                    lMessages(0) = lMessage
                    lPageDefault.Messages = lMessages
                    Trace.WriteLine("DeSer: " & iString.Length)
                    Trace.WriteLine(BExCompression.DeCompress(iString, Nothing).Replace("&#x0;", " "))
                    Trace.WriteLine("------")
                    Trace.Flush()
                    Return lPageDefault
                End Try
            Else
                Try
                    Dim lReader As New System.IO.StringReader(iString.Trim.Replace("&#x0;", " "))
                    Return CType(lSerializer.Deserialize(lReader), BExDeSer_Page)
                Catch ex As InvalidOperationException

                    Dim lMessages(1) As BExDeSer_Message
                    Dim lMessage As New BExDeSer_Message
                    lMessage.ARBGB = "RSR_EXCEL_RUNTIME_DE"
                    lMessage.HASLONGTEXT = "X"
                    lMessage.MSGTY = "E"
                    lMessage.TEXT = BExAPITexts.jSharpNotInstalledButWorkbookIsCompressed
                    lMessage.TXTNR = "012"
                    lMessage.ZEILE = "012"
                    lMessages(0) = lMessage
                    lPageDefault.Messages = lMessages
                    Return lPageDefault
                End Try
            End If
        Else
            Try
                Dim lReader As New System.IO.StringReader(iString.Trim.Replace("&#x0;", " "))
                Return CType(lSerializer.Deserialize(lReader), BExDeSer_Page)
            Catch ex As InvalidOperationException

                Dim lMessages(1) As BExDeSer_Message
                Dim lMessage As New BExDeSer_Message
                lMessage.ARBGB = "RSR_EXCEL_RUNTIME_DE"
                lMessage.HASLONGTEXT = "X"
                lMessage.MSGTY = "E"
                lMessage.TEXT = BExAPITexts.WorkbookCorrupted
                lMessage.TXTNR = "014"
                lMessage.ZEILE = "014"
                lMessages(0) = lMessage
                lPageDefault.Messages = lMessages
                Return lPageDefault
            End Try
        End If
    End Function

    ''' <summary>
    ''' Freeing the backend page needs a connection; local cleanup in OnDispose runs either way. If
    ''' Free throws, OnDispose is not reached and pValid stays True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not pValid Then
            Exit Sub
        End If
        If CommunicationFactory.Connected Then
            Free()
        End If
        OnDispose()
    End Sub

    ''' <summary>
    ''' Render subtracts this value from the AfterRender elapsed seconds, so overrides should return
    ''' the seconds to leave out of that statistic. The base returns 0.
    ''' </summary>
    Protected Overridable Function CallExit() As Decimal
        Return 0
    End Function


    ''' <summary>
    ''' Goes through Process, whose PAGE_FREE case calls BackendCall without buffer submission, so
    ''' pending planning values are not checked while disposing.
    ''' </summary>
    Private Sub Free()
        Dim lParameters As New BExParameter
        lParameters.Add("CMD", "PAGE_FREE")
        lParameters.Add("WORKBOOK_NAME", Name)
        Process(lParameters)
    End Sub

    Public Overridable Sub FrontendUpdate(Optional ByVal iNewThread As Boolean = False, _
                                          Optional ByVal iDoNotReadData As Boolean = False, _
                                          Optional ByVal iDataProviders As ArrayList = Nothing)

        Try
            CheckValid()
            Dim lVariableNeccessary, lVariableCancelled As Boolean
            lVariableNeccessary = False
            lVariableCancelled = False
            ' An empty or missing list means the whole workbook. In that case the workbook
            ' container's cancel flag stops the update, and its screen is shown when variables are
            ' possible, necessary and not yet submitted.
            If iDataProviders Is Nothing OrElse Not iDataProviders.Count > 0 Then
                'Variable Screen Cancelled
                If pVariableContainer.VarScreenCancelledInRoundTrip Then
                    Exit Sub
                End If
                If pVariableContainer.Possible AndAlso pVariableContainer.Neccessary AndAlso Not pVariableContainer.Submitted Then
                    ShowVariableScreen(False)
                End If
            Else
                ' With a provider list, the loop stops at the first provider that needs a screen
                ' or has cancelled one. A cancellation ends the update without fetching a
                ' template; otherwise the screen is shown for the whole list.
                For Each lDataProvider As BExDataProvider In iDataProviders
                    If lDataProvider Is Nothing Then
                        Continue For
                    End If
                    If lDataProvider.VariableContainer.Possible AndAlso lDataProvider.VariableContainer.Neccessary AndAlso Not lDataProvider.VariableContainer.Submitted Then
                        lVariableNeccessary = True

                    End If
                    If lDataProvider.VariableContainer.VarScreenCancelledInRoundTrip Then
                        lVariableCancelled = True

                    End If
                    If (lVariableNeccessary Or lVariableCancelled) Then
                        Exit For
                    End If
                Next
                If lVariableCancelled Then
                    Exit Sub

                End If
                'End Variable Screen Cancelled
                If lVariableNeccessary Then
                    ShowVariableScreen(False, iDataProviders)
                End If
            End If

            ' GetTemplate runs only after something flagged the server state as changed, so
            ' calling FrontendUpdate twice in a row fetches once.
            If pServerStateChanged And CommunicationFactory.Connected Then
                GetTemplate(iDoNotReadData, iDataProviders)
            End If

            ' Derived classes load their extra data through this event only when data was actually
            ' requested.
            If CommunicationFactory.Connected And Not iDoNotReadData Then
                RaiseEvent AdditionalDataFetch()
            End If
        Catch ex As System.OutOfMemoryException
            Trace.WriteLine("BExDataProvider.NewResultSet: " & ex.Message)
            Trace.Flush()
            Dim lMessage As New BExCommunication.RSR_XLS_RFC.BICS_PROV_MESSAGE
            Dim lMessages As New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
            lMessage.Msgid = "RSR_EXCEL_RUNTIME_DE"
            lMessage.Msgno = "009"
            lMessage.Text = BExAPITexts.ClientOutOfMemory
            lMessage.Msgty = "A"
            lMessages.Add(lMessage)
            Throw New BExConnectionLostException(New BExCommunication.BExRfcException(BExAPITexts.ClientOutOfMemory), lMessages)
        Catch ex As BExConnectionLostException     'Close the BackendConnection in case of "cancel the variablescreen"
            ' The server state is marked as missing before the exception is rethrown, so
            ' ServerStateExists is False for the caller.
            pRefreshed = False
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Get a workbook template from backend
    ''' </summary>
    ''' <param name="iDoNotReadData"></param>
    ''' <param name="iDataProviders"></param>
    ''' <remarks></remarks>
    Private Sub GetTemplate(ByVal iDoNotReadData As Boolean, Optional ByVal iDataProviders As ArrayList = Nothing)
        Dim lStartTime As Long
        Dim lParameters As New BExParameter
        Dim lOutput As String = ""
        Dim lRaw(0) As Byte
        Dim lSubString As String
        Dim lDataProviderDeSer As BExDeSer_DataProvider
        Dim lPage As BExDeSer_Page
        Dim lXMLDoc As New XmlDocument
        Dim lXMLNodeList As System.Xml.XmlNodeList
        Dim lSubStringReader As System.Xml.XmlTextReader
        Dim lSerializer As XmlSerializer
        Dim lDataProvider As BExDataProvider
        Dim lPageDefault As New BExDeSer_Page

        Dim lCounter As Integer = 0

        BExUtil.BExTrace.StartTrace("BExApplication.GetTemplate", False)
        Try
            BExUtil.BExTrace.StartTrace("BExApplication.GetTemplate - Prepare Backend Call", False)
            CheckValid()
            ' FrontendUpdate calls this only while connected; the parameter set is built only in
            ' that case.
            If CommunicationFactory.Connected Then
                lParameters.Add("CMD", "GET_TEMPLATE")
                lParameters.Add("WORKBOOK_NAME", pName)
                ' PROCESS_DATA_PROVIDER gets consecutive indexes starting at 0, and Nothing
                ' entries are skipped without using an index; for example, [A, Nothing, B] sends A
                ' at 0 and B at 1.
                If Not iDataProviders Is Nothing Then
                    lCounter = 0
                    For Each lDataProvider In iDataProviders
                        If lDataProvider Is Nothing Then
                            Continue For
                        End If
                        lParameters.Add("PROCESS_DATA_PROVIDER", lCounter, lDataProvider.Name)
                        lCounter += 1
                    Next
                End If
                If BExUtil.isActiveANA_SERIALIZE_PARTS Then
                    lParameters.Add("SERIALIZE_REQ_DIM_HIER", "")
                    lParameters.Add("SERIALIZE_REQ_ATTR", "")
                End If
                ' Taken from the current thread culture, which ShowVariableScreen sets to the
                ' special culture in its Finally block, so the separator sent depends on that
                ' culture.
                lParameters.Add("DECIMAL_SEPARATOR", Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                lParameters.Add("DATE_MASK", DateMask.ToUpper)
                lParameters.Add("TIME_MASK", TimeMask.ToUpper)

                ' Flag for using GRID_S tables
                If BExUtil.isActiveANA_USE_SIDGRID Then
                    lParameters.Add("GRID", "GRID_S")
                End If

                ' Flag for using Delta properties on GRID_S
                If BExUtil.isActiveANA_USE_SIDGRIDDELTA Then
                    lParameters.Add("DELTA", "X")
                End If

                If Properties.MeltVariables Then
                    lParameters.Add("MELT_VARIABLES", "X")
                Else
                    lParameters.Add("MELT_VARIABLES", "")
                End If

                ' Sends the placeholder texts the properties define for values that do not exist
                ' and values that are not unique.
                lParameters.Add("#NV", Properties.NotExistsValue)
                lParameters.Add("#NU", Properties.NotUniqueValue)

                ' Cell limits are sent only for providers with a CellLimit, in position order,
                ' with their own counter. DEF and MAX are replaced by the connection's
                ' ANALYZER_LIMIT_DEF and ANALYZER_LIMIT_MAX properties. For example, P1 "", P2
                ' "MAX", P3 "5000" sends index 0 for P2 with the MAX property, and index 1 for P3
                ' with 5000.
                If iDoNotReadData Then
                    lParameters.Add("DO_NOT_READ_DATA", "X")
                Else
                    lCounter = 0
                    For Each lDataProvider In DataProviders.GetDataProvidersSortedByPosition
                        If Not lDataProvider.CellLimit = "" Then
                            lParameters.Add("CELL_LIMIT_DP", lCounter, lDataProvider.Name)
                            If lDataProvider.CellLimit = "DEF" Then
                                lParameters.Add("CELL_LIMIT_VALUE", lCounter, CommunicationFactory.SAPConnection.CustomPropertyGet("ANALYZER_LIMIT_DEF"))
                            ElseIf lDataProvider.CellLimit = "MAX" Then
                                lParameters.Add("CELL_LIMIT_VALUE", lCounter, CommunicationFactory.SAPConnection.CustomPropertyGet("ANALYZER_LIMIT_MAX"))
                            Else
                                lParameters.Add("CELL_LIMIT_VALUE", lCounter, lDataProvider.CellLimit)
                            End If
                            lCounter = lCounter + 1
                        End If
                    Next
                End If
                BExUtil.BExTrace.EndTrace("BExApplication.GetTemplate - Prepare Backend Call")
                BExUtil.BExTrace.StartTrace("BExApplication.GetTemplate - Backend Call", False)
                ' A template fetch does not submit pending planning values.
                BackendCall(lParameters.ToString, lOutput, lRaw, False)

                lParameters = Nothing

                BExUtil.BExTrace.EndTrace("BExApplication.GetTemplate - Backend Call")
                BExUtil.BExTrace.StartTrace("BExApplication.GetTemplate - Deserialization", False)
                lStartTime = DateTime.Now.Ticks
                ' An empty reply is an error. It is wrapped by the outer handler into
                ' CritialProgramError.
                If lOutput = "" Then
                    Throw New Exception("BExApplication: GetTemplate 01")
                End If

                If Not CommunicationFactory.Connected Then
                    Exit Sub
                End If

                ' OptimizeForLargeWorkbook switches to the streaming reader in Deserialize_Data,
                ' which avoids building a DOM of the whole reply.
                If Not Properties.OptimizeForLargeWorkbook Then
                    Try
                        ' ReloadXML retries once after replacing an invalid character sequence
                        ' with a placeholder; any other XmlException becomes CritialProgramError.
                        lXMLDoc.LoadXml(lOutput)
                    Catch ex As XmlException
                        ReloadXML(ex, lXMLDoc, lOutput)
                    End Try
                    lXMLNodeList = lXMLDoc.GetElementsByTagName("PAGE") 'New Version
                    If lXMLNodeList.Count > 0 Then
                        ' Only the first PAGE element is used; its OuterXml is parsed again with
                        ' XmlSerializer into the page type.
                        lSubString = lXMLNodeList.Item(0).OuterXml

                        lSubStringReader = New XmlTextReader(lSubString, XmlNodeType.Element, Nothing)
                        lSerializer = New XmlSerializer(lPageDefault.GetType)
                        lPage = CType(lSerializer.Deserialize(lSubStringReader), BExDeSer_Page)

                        _parseVersion(lPage.VERSION)

                        ' Only the exact value X counts as True.
                        pBufferContainsData = CBool(IIf(lPage.BUFFER_CONTAINS_DATA = "X", True, False))

                        ' Provider entries are matched by NAME to existing providers, and unknown
                        ' names are ignored, so a reply cannot add providers. ReplaceInvalidChars
                        ' restores the original text behind the placeholder before the provider
                        ' loads it.
                        If lPage.DataProviders.Length > 0 Then
                            For Each lDataProviderDeSer In lPage.DataProviders
                                lDataProvider = DataProviders.Item(lDataProviderDeSer.NAME)
                                If Not lDataProvider Is Nothing Then
                                    ReplaceInvalidChars(lDataProviderDeSer)
                                    lDataProvider.CreateFromDeSer(lDataProviderDeSer, True)
                                End If
                            Next
                        End If

                        pMessages.CreateFromDeSer(lPage.Messages)

                    End If

                    ' The variable container is always replaced. Properties are overwritten only
                    ' when the page carries at least one entry.
                    pVariableContainer = New BExVariables(lPage.VariableContainer, Me)
                    If Not lPage.Properties Is Nothing Then
                        If lPage.Properties.Length > 0 Then
                            pProperties.CreateFromDeSer(lPage.Properties)
                        End If
                    End If

                Else
                    Deserialize_Data(lOutput)
                End If
            End If
            pRefreshed = True  'Markierung Server Buffer Refreshed
            pLastRefreshed = Date.Now
            ' Ticks are 100 ns, so dividing by 10000000 gives seconds; for example, 25000000 ticks
            ' are recorded as 2.5 seconds of DeserializingMetaData.
            lStartTime = DateTime.Now.Ticks - lStartTime
            Dim lCalcTime As Double = lStartTime / 10000000
            AddStatisticInfo1(BExStatisticEventID.DeserializingMetaData, BExStatisticHandleType.Application, lCalcTime, Me.Name, 0, 0)
            BExUtil.BExTrace.EndTrace("BExApplication.GetTemplate - Deserialization")
            BExUtil.BExTrace.StartTrace("BExApplication.GetTemplate - Retrieve Results", False)
            ' Results come either in one mass call on the provider collection or through
            ' NewResultSet handlers. pServerStateChanged is cleared only here, so a DoNotReadData
            ' fetch leaves it set, and the next FrontendUpdate fetches again.
            If Not iDoNotReadData Then
                If BExUtil.isActiveANA_USE_SIDGRIDMASS Then
                    Me.DataProviders.RetrieveResultSets(iDataProviders)
                Else
                    RaiseEvent NewResultSet(iDataProviders)
                End If
                pServerStateChanged = False
            End If
            BExUtil.BExTrace.EndTrace("BExApplication.GetTemplate - Retrieve Results")

        Catch ex As BExConnectionLostException
            Throw ex
        Catch ex As Exception
            Throw New Exception("CritialProgramError", ex)
        End Try
        BExUtil.BExTrace.EndTrace("BExApplication.GetTemplate")
    End Sub

    Public Sub Deserialize_Data(ByVal iOutput As String)

        ' A pull loop over the reply: a recognized element is consumed whole, either by
        ' Deserialize_Nodes, whose ReadOuterXml moves past it, or by ReadElementContentAsString;
        ' any other node is skipped with one Read. Unlike the DOM path, matching elements at any
        ' depth are picked up.
        Dim lReader As XmlReader = System.Xml.XmlReader.Create(New System.IO.StringReader(iOutput))
        Dim lMessages As New List(Of BExDeSer_Message)
        Dim lProps As New List(Of BExDeSer_Properties)

        Dim lCount As Integer
        Do While Not lReader.EOF
            If lReader.Name.Equals("S_VARIABLECONTAINER") Then
                ' The container is replaced at once, so a later S_VARIABLECONTAINER in the same
                ' reply wins.
                pVariableContainer = New BExVariables(CType(Deserialize_Nodes(lReader, "com.sap.bi.et.analyzer.api.variables.BExDeSer_VariableContainer"), BExDeSer_VariableContainer), Me)
            ElseIf lReader.Name.Equals("RSR_SX_DATAPROVIDER") Then
                lCount += 1
                'Read DeSer and transfer to matching DP
                Dim lDeSer As Object = Deserialize_Nodes(lReader, "com.sap.bi.et.analyzer.api.BExDeSer_DataProvider")
                Dim lDS = CType(lDeSer, BExDeSer_DataProvider)
                Dim lDataProvider As BExDataProvider
                ' The placeholder is restored before matching by NAME; providers not present
                ' locally are ignored.
                ReplaceInvalidChars(lDS)
                lDataProvider = DataProviders.Item(CType(lDeSer, BExDeSer_DataProvider).NAME)
                If Not lDataProvider Is Nothing Then
                    lDataProvider.CreateFromDeSer(CType(lDeSer, BExDeSer_DataProvider), True)
                End If
            ElseIf lReader.Name.Equals("RSR_XLS_SX_MESSAGE") Then
                lMessages.Add(CType(Deserialize_Nodes(lReader, "com.sap.bi.et.analyzer.api.BExDeSer_Message"), BExDeSer_Message))
            ElseIf lReader.Name.Equals("RRX_PROPERTIES") Then
                lProps.Add(CType(Deserialize_Nodes(lReader, "com.sap.bi.et.analyzer.api.BExDeSer_Properties"), BExDeSer_Properties))
            ElseIf lReader.Name.Equals("VERSION") Then
                _parseVersion(lReader.ReadElementContentAsString)
            ElseIf lReader.Name.Equals("BUFFER_CONTAINS_DATA") Then
                pBufferContainsData = CBool(IIf(lReader.ReadElementContentAsString = "X", True, False))
            Else
                lReader.Read()
            End If
        Loop
        ' Messages are collected during the loop and loaded in a single call after it, so the
        ' collection sees the full set at once.
        pMessages.CreateFromDeSer(lMessages.ToArray())
        ' properties
        If lProps.ToArray() IsNot Nothing AndAlso lProps.ToArray().Length > 0 Then
            pProperties.CreateFromDeSer(lProps.ToArray())
        End If
    End Sub

    'Convert a node to deserialized object
    Private Function Deserialize_Nodes(ByVal iXMLReader As XmlReader, ByVal iType As String) As Object

        ' Each element is wrapped in an asx:abap envelope, so it parses as a standalone document
        ' with the asx prefix declared.
        Dim lTop As String = "<?xml version=""1.0"" encoding=""utf-16""?><asx:abap xmlns:asx=""http://www.sap.com/abapxml"" version=""1.0""><asx:values>"
        Dim lTail As String = "</asx:values></asx:abap>"
        Dim lXMLNodeList As System.Xml.XmlNodeList
        Dim lTypeName As String
        Dim lAttribute As New XmlRootAttribute
        Dim lSubString As String
        Dim lXMLDoc As XmlDocument
        Dim lSerializer As XmlSerializer
        Dim lObject As Object
        Dim lSubStringReader As XmlTextReader
        Dim Value As String

        ' Maps the full type name to the element name. The XmlRootAttribute lets the serializer
        ' accept that element name as the root of the class.
        Select Case iType
            Case "com.sap.bi.et.analyzer.api.variables.BExDeSer_VariableContainer"
                lTypeName = "S_VARIABLECONTAINER"
                lAttribute.ElementName = "S_VARIABLECONTAINER"
            Case "com.sap.bi.et.analyzer.api.BExDeSer_DataProvider"
                lTypeName = "RSR_SX_DATAPROVIDER"
                lAttribute.ElementName = "RSR_SX_DATAPROVIDER"
            Case "com.sap.bi.et.analyzer.api.BExDeSer_Message"
                lTypeName = "RSR_XLS_SX_MESSAGE"
                lAttribute.ElementName = "RSR_XLS_SX_MESSAGE"
            Case "com.sap.bi.et.analyzer.api.BExDeSer_Properties"
                lTypeName = "RRX_PROPERTIES"
                lAttribute.ElementName = "RRX_PROPERTIES"
        End Select

        ' Type.GetType with a name that is not assembly-qualified searches only the calling
        ' assembly and mscorlib, so only types from this assembly resolve here. The instance
        ' serves only to obtain the type for the serializer.
        lObject = Activator.CreateInstance(System.Type.GetType(iType))
        lXMLDoc = New XmlDocument

        Try
            ' ReadOuterXml moves the caller's reader past the element; Deserialize_Data relies on
            ' this to make progress. The wrapped text is kept for the retry in ReloadXML.
            Value = lTop + iXMLReader.ReadOuterXml + lTail
            lXMLDoc.LoadXml(Value)
        Catch ex As XmlException
            ReloadXML(ex, lXMLDoc, Value)
        End Try

        lXMLNodeList = lXMLDoc.GetElementsByTagName(lTypeName)
        ' When the element is not found, the function returns Nothing.
        If lXMLNodeList.Count > 0 Then
            lSubString = lXMLNodeList.Item(0).OuterXml
            lSubStringReader = New XmlTextReader(lSubString, XmlNodeType.Element, Nothing)
            lSerializer = New XmlSerializer(lObject.GetType, lAttribute)
            lObject = Convert.ChangeType(lSerializer.Deserialize(lSubStringReader), System.Type.GetType(iType))
            Deserialize_Nodes = lObject
        End If
    End Function

    ''' <summary>
    ''' Detection relies on the XmlException message text containing both fragments. The result is
    ''' stored in instance fields that ReplaceInvalidChars reads later during the same parse.
    ''' </summary>
    Private Sub ReloadXML(ByVal iException As XmlException, ByVal iXMLDocument As XmlDocument, ByVal iOutput As String)

        'Special character hole-Handling
        If iException.Message.Contains("hexadecimal value") And iException.Message.Contains("invalid character") Then
            pFlagSpecialChar = True
            ' LoadXml is retried once. A second offending sequence makes it throw an XmlException
            ' to the caller.
            iXMLDocument.LoadXml(InvalidCharHandlingXML(iOutput, iException, pSpecialchar))
        Else
            pFlagSpecialChar = False
            Throw New Exception("CritialProgramError", iException)
        End If

    End Sub

    Private Sub ReplaceInvalidChars(ByRef iDataProvider As BExDeSer_DataProvider)

        ' Runs only after ReloadXML replaced a sequence. Each factor whose LOWTXTLG is exactly the
        ' placeholder gets back the captured text; other fields keep the placeholder.
        If pFlagSpecialChar Then
            For lCount As Integer = 0 To iDataProvider.Request.Factors.Length - 1
                If pSpecialchar <> "" Then
                    If iDataProvider.Request.Factors(lCount).LOWTXTLG = "ANA_BEX_SPECIAL_CHAR" Then
                        iDataProvider.Request.Factors(lCount).LOWTXTLG = pSpecialchar
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Set by ReloadXML and left unchanged until its next call, so the flag and captured text carry
    ''' over to every provider deserialized afterwards.
    ''' </summary>
    Private pFlagSpecialChar As Boolean
    Private pSpecialchar As String = ""

    Private Function InvalidCharHandlingXML(ByVal lOutput As String, ByVal Xmlex As XmlException, ByRef strSpecialChar As String) As String
        Dim lInputLineNr As Long
        Dim lInputLinePos As Long
        Dim lStrSplit() As String
        Dim lInputString As String
        Dim lOutputReplacedSpecialChar As String
        Dim lSpliter As String
        Dim lStream As System.IO.StringReader

        lOutputReplacedSpecialChar = lOutput
        lInputLineNr = Xmlex.LineNumber
        lInputLinePos = Xmlex.LinePosition
        lStream = New StringReader(lOutputReplacedSpecialChar)
        Dim i As Integer
        While i < lInputLineNr - 1
            lInputString = lStream.ReadLine
            i += 1
        End While
        lInputString = lStream.ReadLine

        ' The reported line lies beyond the end of the text, so the original exception is wrapped
        ' and thrown.
        If lInputString Is Nothing Then
            Throw New Exception("CritialProgramError", Xmlex)
        End If

        lSpliter = lInputString.Substring(CInt(lInputLinePos - 1), lInputString.Length - CInt(lInputLinePos - 1))

        lStrSplit = lSpliter.Split("<"c)
        strSpecialChar = (lStrSplit(0)).ToString
        lOutputReplacedSpecialChar = lOutput.Replace((lStrSplit(0)).ToString, "ANA_BEX_SPECIAL_CHAR")
        lStream.Close()
        lStream = Nothing

        Return lOutputReplacedSpecialChar

    End Function

    ''' <summary>
    ''' The base does nothing; derived classes override it to act on a receiver type and context.
    ''' </summary>
    Public Overridable Sub Jump(ByVal iRecieverType As BExReciever.BExType, ByVal iReciverContext As BExDeSer_RriContext)
    End Sub

    Protected Overridable Sub OnDispose()

        ' Delegate equality compares target and method, so a new delegate for the same handler
        ' removes the one added in Init and releases this instance from the shared event.
        RemoveHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, New com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChangedEventHandler(AddressOf Me.CommunicationFactory_MainConnectionChanged)
        RemoveHandler pProperties.ThemeChanged, AddressOf ThemeChanged


        If Not pDataProviders Is Nothing Then
            DataProviders.Remove()
        End If
        pDataProviders = Nothing
        pDisplay = Nothing
        If Not pItems Is Nothing Then
            pItems.Dispose()
        End If
        pItems = Nothing
        pMessages.onDispose()
        pMessages = Nothing
        pProperties = Nothing
        If Not pHelpWindows Is Nothing Then
            pHelpWindows.Dispose()
        End If
        pHelpWindows = Nothing
        ' pValid turns False before the variable container is disposed; from here on CheckValid
        ' throws DeleteMe.
        pValid = False
        pVariableContainer.Dispose()
        pVariableContainer = Nothing
    End Sub

    ''' <summary>
    ''' The base only validates; it is the hook ThemeChanged calls after a theme change.
    ''' </summary>
    Protected Overridable Sub OnThemeChanged()
        CheckValid()
    End Sub

    Public Overridable Sub Process(ByVal iParameter As BExParameter)
        Try
            CheckValid()
            Dim lDataProvider As BExDataProvider
            Dim lPendingChange As Boolean

            ' Cleared on every call, so TransferConfirmed reflects only the command being
            ' processed.
            pTransferConfirmed = False
            If iParameter Is Nothing Then Exit Sub
            ' Parameters are read by name and index; a missing CMD makes the call do nothing.
            If Not iParameter("CMD", 0) Is Nothing Then
                Dim lCmd As String
                lCmd = iParameter("CMD", 0).ToString
                Select Case iParameter("CMD", 0).ToString
                    Case "INIT"
                        Refresh(False)
                    Case "ALLOW_DRAGDROP"
                        Properties.AllowDragAndDrop = True
                    Case "DISABLE_DRAGDROP"
                        Properties.AllowDragAndDrop = False
                    Case "TOGGLE_DRAGDROP"
                        Properties.AllowDragAndDrop = Not Properties.AllowDragAndDrop
                        ' Only the toggle flags the server state as changed, so only it makes the
                        ' next FrontendUpdate fetch a template.
                        SetServerStateChanged()
                    Case "VALUE_CHECK"
                        ' With DATA_PROVIDER present, the named provider checks its values.
                        If Not iParameter.Exist("DATA_PROVIDER") Then
                            ' Without a provider name, every provider validates its values.
                            For Each lDataProvider In DataProviders
                                lDataProvider.CheckValues()
                            Next
                        Else
                            RaiseEvent ProcessCmd(iParameter)
                        End If
                    Case "SHOW_VARIABLE_SCREEN"
                        ' The screen opens unless it was already processed in this round trip
                        ' without being cancelled. PERSONALIZED set to X turns on personalized
                        ' variables. If a button click already displayed the screen, the two flags
                        ' are consumed instead of showing it again.
                        If Not VariableContainer.VarScreenProcessedInRoundTrip OrElse VariableContainer.VarScreenCancelledInRoundTrip Then
                            Properties.ShowPersVariables = If(iParameter("PERSONALIZED", 0) = "X", True, False)

                            'Changed to retrieve information from Variable screen subcmd. for buttonclick only
                            If bButtonClickProcess And bVariableScreenDisplayed Then
                                bButtonClickProcess = False
                                bVariableScreenDisplayed = False
                            Else
                                ShowVariableScreen(True)
                            End If
                        End If
                    Case "EXECUTE_PLANNING_FUNCTION", "EXECUTE_PLANNING_SEQUENCE", "RESET_AREA", "REFRESH_AREA"
                        ' Planning commands go straight to the backend with buffer submission and
                        ' flag the state as changed. The caller still has to run FrontendUpdate to
                        ' see the result.
                        BackendCall(iParameter.ToString, Nothing, Nothing)
                        SetServerStateChanged()
                    Case "PAGE_FREE"
                        ' Freeing the page skips buffer submission, so pending changes cannot
                        ' block it.
                        BackendCall(iParameter.ToString, Nothing, Nothing, False)
                    Case "SAVE_AREA"
                        SaveArea()
                    Case Else
                        ' Other commands are navigation: pending changes from any provider decide
                        ' how the planning buffer is handled before ProcessCmd is raised.
                        For Each lDataProvider In DataProviders
                            If Not lDataProvider.ChangeLog Is Nothing Then
                                If lDataProvider.ChangeLog.PendingChange Then
                                    lPendingChange = True
                                End If
                            End If
                        Next
                        ' In confirm mode with pending changes, the user is asked; answering No
                        ' clears every provider's change log.
                        If Properties.TransferMode = BExTransferMode.ConfirmTransferBeforeNavigation AndAlso lPendingChange Then
                            pTransferConfirmed = MsgBox(BExAPITexts.TransferPlanValuesToBuffer, MsgBoxStyle.YesNo, BExAPITexts.BusinessExplorer) = MsgBoxResult.Yes
                            If Not pTransferConfirmed Then
                                ' Reset Changes
                                For Each lDataProvider In pDataProviders
                                    lDataProvider.ChangeLog.Clear(False)
                                Next
                            End If
                            If Properties.TransferMode = BExTransferMode.TransferBeforeNavigation Then
                                pTransferConfirmed = True
                            End If
                        ElseIf Properties.TransferMode = BExTransferMode.TransferBeforeNavigation AndAlso lPendingChange Then
                            pTransferConfirmed = True
                        Else
                            ' With no pending changes, or in DoNotTransfer mode, the change logs
                            ' of providers with a non-empty Query are cleared.
                            pTransferConfirmed = False
                            For Each lResultSet As BExDataProvider In pDataProviders
                                If Not (lResultSet.Query Is Nothing Or lResultSet.Query = "") Then
                                    lResultSet.ChangeLog.Clear(False)
                                End If
                            Next
                        End If
                        ' Handlers, including ProcessCmdVarForWB, run after the transfer decision
                        ' and can read TransferConfirmed.
                        RaiseEvent ProcessCmd(iParameter)
                End Select
            End If
        Catch ex As BExConnectionLostException
            Throw ex
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try
    End Sub

    Private Sub ProcessCmdVarForWB(ByVal iParameter As BExParameter) Handles Me.ProcessCmd
        Dim lCmd As String
        Dim lSubCmd As String
        lCmd = iParameter("CMD", 0).ToString
        ' Only workbook-level variable submission is handled here. A VAR_SUBMIT naming a
        ' DATA_PROVIDER is left to other handlers.
        If lCmd <> "PROCESS_VARIABLES" Then
            Exit Sub
        End If
        lSubCmd = iParameter("SUBCMD", 0).ToString
        Select Case lSubCmd
            Case "VAR_SUBMIT"
                If iParameter("DATA_PROVIDER", 0) = "" Then
                    ' Sent without buffer submission, then flagged as changed so the next
                    ' FrontendUpdate reads data with the submitted values.
                    BackendCall(iParameter.ToString, Nothing, Nothing, False)
                    SetServerStateChanged()
                End If
        End Select
    End Sub

    Public Function Refresh(ByVal iWithVariables As Boolean, Optional ByVal iRRICall As Boolean = False, Optional ByVal iNoDataProvider As Boolean = False, Optional ByVal iDataProviders As ArrayList = Nothing, Optional ByVal iNoFrontendUpdate As Boolean = False, Optional ByVal iNoVariableProcessing As Boolean = False) As Boolean

        Dim lParameters As New BExParameter
        Dim lOutput As String = ""
        Dim lRaw(0) As Byte
        Dim lInputProcessed As Boolean = False
        Dim lVariantToSend As String = ""

        BExUtil.BExTrace.StartTrace("BExApplication.Refresh", False)

        Try
            BExUtil.BExTrace.StartTrace("BExApplication.Refresh - Prepare Backend Call", False)
            ' When the server version check passes, a refresh with variables passes True as
            ' iDoNotReadData to FrontendUpdate, so data is not read before the variable screen.
            If BExUtil.CheckServerVersion("70013/0010") Then
                lInputProcessed = iWithVariables
            End If

            ' The variant is sent only when one was found; an empty name adds no START_VARIANT.
            If BExUtil.isActive700_ANA_02_GLOB_VARIANTS Then
                If VariantUseDefault Then
                    lVariantToSend = VariableContainer.getDefaultVariant
                Else
                    lVariantToSend = VariantToUse
                End If
                If Not lVariantToSend.Equals("") Then
                    lParameters.Add("START_VARIANT", lVariantToSend)
                End If
            End If

            lParameters.Add("CMD", "INIT")
            lParameters.Add("VARIABLE_SCREEN", "X")
            lParameters.Add("WORKBOOK_NAME", Name)
            If iRRICall Then
                lParameters.Add("RRI", 0, "X")
            End If
            If Properties.MeltVariables Then
                lParameters.Add("MELT_VARIABLES", "X")
            Else
                lParameters.Add("MELT_VARIABLES", "")
            End If

            ' A variant takes priority over the variables stored in the workbook; they are
            ' requested only when no variant is sent.
            If lVariantToSend.Equals("") AndAlso Properties.ProcessVariableOnRefresh Then
                lParameters.Add("USE_VARS_FROM_WB", "X")
            Else
                lParameters.Add("USE_VARS_FROM_WB", "")
            End If

            If BExUtil.CheckServerFlag("ANA_ALLOW_DP_SORT", "X", True) Then
                lParameters.Add("NO_DP_SORT", "X")
            End If

            Dim lServerStateExists As Boolean
            lServerStateExists = ServerStateExists

            ' The round trip flags are reset on the workbook container and on each listed
            ' provider. A listed offline provider is added to the INIT list and forces the INIT
            ' path. Any provider with ApplyVar, which SetVariables sets, adds FORCE_REFRESH, and
            ' the flag is then cleared so the next refresh does not send it again.
            Dim lInitDataProviders As New ArrayList
            VariableContainer.VarScreenCancelledInRoundTrip = False
            VariableContainer.VarScreenProcessedInRoundTrip = False
            If Not iDataProviders Is Nothing AndAlso iDataProviders.Count > 0 Then
                For Each lDataProvider As BExDataProvider In iDataProviders
                    If Not lDataProvider.Online Then
                        lServerStateExists = False
                        lInitDataProviders.Add(lDataProvider)
                    End If
                    If lDataProvider.Request.ApplyVar = True Then
                        lParameters.Add("FORCE_REFRESH", "X")
                    End If
                    lDataProvider.Request.ApplyVar = False
                    lDataProvider.VariableContainer.VarScreenCancelledInRoundTrip = False
                    lDataProvider.VariableContainer.VarScreenProcessedInRoundTrip = False
                Next
            End If
            If Not iNoDataProvider Then
                'Remove non-static conditions from data providers whose query differs
                Dim lListOfCondException As New ArrayList
                ' Without an explicit list, every offline provider is initialized. For each one
                ' whose request query differs from its current query, non-static conditions are
                ' removed.
                If lInitDataProviders.Count = 0 Then
                    For Each lDataProvider As BExDataProvider In DataProviders
                        If Not lDataProvider.Online Then
                            lInitDataProviders.Add(lDataProvider)
                        End If
                    Next
                End If
                For Each lDataProvider As BExDataProvider In lInitDataProviders
                    If lDataProvider.Request.Properties.Query <> "" AndAlso lDataProvider.Request.Properties.Query <> lDataProvider.Query Then
                        For Each lCond As BExCondition In lDataProvider.Request.Conditions
                            If lCond.Static = False Then
                                lListOfCondException.Add(lCond)
                            End If
                        Next
                        For Each lCond As BExCondition In lListOfCondException
                            ' Remove is given a new condition with the same ElementUId, not the
                            ' original object.
                            Dim lCondition As New BExCondition(lDataProvider.Request, lCond.ElementUId)
                            lDataProvider.Request.Conditions.Remove(lCondition)
                        Next
                    End If
                Next
            End If

            ' The page is serialized for the server, not for local storage, so it is uncompressed
            ' and holds neither items nor properties.
            lParameters.Add("PAGE_DEFINITION", 0, SerializeApplication(Me, False, iNoDataProvider, False, iDataProviders))

            BExUtil.BExTrace.EndTrace("BExApplication.Refresh - Prepare Backend Call")
            BExUtil.BExTrace.StartTrace("BExApplication.Refresh - Backend Call", False)

            ' Sent with buffer submission, so an error while validating pending values skips INIT.
            BackendCall(lParameters.ToString, lOutput, lRaw)

            BExUtil.BExTrace.EndTrace("BExApplication.Refresh - Backend Call")
            BExUtil.BExTrace.StartTrace("BExApplication.Refresh - Synchronize with Backend", False)
            ' Flags the state as changed so the following FrontendUpdate fetches the template INIT
            ' produced.
            SetServerStateChanged()

            Dim lVariableNeccessary As Boolean

            If Not lServerStateExists Then
                'Do the FrontendUpdate (is not part of GetTamplate)
                If Not iNoFrontendUpdate Then
                    FrontendUpdate(False, lInputProcessed, lInitDataProviders)
                End If
            End If

            ' The state is checked again after INIT. Any listed provider still offline means the
            ' variable step is skipped, and Refresh returns False.
            lServerStateExists = ServerStateExists
            If Not iDataProviders Is Nothing AndAlso iDataProviders.Count > 0 Then
                For Each lDataProvider As BExDataProvider In iDataProviders
                    If Not lDataProvider.Online Then
                        lServerStateExists = False
                    End If
                Next
            End If
            ' With server state present and no precalculation, the variable screen is decided
            ' here. When the version check passes, a necessary container, or an explicit request
            ' with possible variables, opens it. Otherwise an unsubmitted container, or an
            ' explicit request with single variables, opens it. A True result from the screen
            ' triggers another FrontendUpdate.
            If lServerStateExists Then
                pSynchronize = True
                If Not Precalculation Then
                    lVariableNeccessary = True
                    If Not iNoVariableProcessing Then
                        If (BExUtil.CheckServerVersion("70013/0010") AndAlso (pVariableContainer.Neccessary OrElse (iWithVariables AndAlso pVariableContainer.Possible))) OrElse (Not BExUtil.CheckServerVersion("70013/0010")) AndAlso ((Not pVariableContainer.Submitted) OrElse (iWithVariables AndAlso pVariableContainer.SingleVariables.Count > 0)) Then

                            lVariableNeccessary = ShowVariableScreen(False, iDataProviders)
                            If lVariableNeccessary Then
                                FrontendUpdate(False, False, iDataProviders)
                            End If
                        Else
                            ' When no screen is needed, an explicit variables request or an RRI
                            ' call still forces a new template fetch.
                            If iWithVariables OrElse iRRICall Then
                                SetServerStateChanged()
                                FrontendUpdate(False, False, iDataProviders)
                            End If
                        End If
                    End If
                    ' With iNoVariableProcessing, this is still True. Without server state or with
                    ' precalculation, the function returns its default False.
                    Refresh = lVariableNeccessary
                End If
            End If
            BExUtil.BExTrace.EndTrace("BExApplication.Refresh - Synchronize with Backend")
        Catch ex As BExConnectionLostException
            Throw ex
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try
        BExUtil.BExTrace.EndTrace("BExApplication.Refresh")

    End Function

    ''' <summary>
    ''' The parameterless overload refreshes without variables and keeps the same exception
    ''' translation.
    ''' </summary>
    Public Function Refresh() As Boolean
        Try
            Return Refresh(False)
        Catch ex As BExConnectionLostException
            Throw ex
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try
    End Function

    Public Sub ResetArea()
        Dim lParameters As New BExParameter
        Dim lOutput As String = ""
        Dim lRaw(1) As Byte

        ' Both guards must hold: server state must exist and the buffer must hold data. Otherwise
        ' the command is not sent at all.
        If Not ServerStateExists Then Exit Sub
        If Not BufferContainsData Then Exit Sub

        lParameters.Add("WORKBOOK_NAME", Name)
        lParameters.Add("CMD", "RESET_AREA")

        BackendCall(lParameters.ToString, lOutput, lRaw, False)

        SetServerStateChanged()
        ' The state is flagged as changed first, so this FrontendUpdate fetches the reset
        ' template.
        FrontendUpdate()
    End Sub

    Public Sub RefreshArea()
        Dim lParameters As New BExParameter
        Dim lOutput As String = ""
        Dim lRaw(1) As Byte

        ' Same guards as ResetArea; only the command differs.
        If Not ServerStateExists Then Exit Sub
        If Not BufferContainsData Then Exit Sub

        lParameters.Add("WORKBOOK_NAME", Name)
        lParameters.Add("CMD", "REFRESH_AREA")

        BackendCall(lParameters.ToString, lOutput, lRaw, False)

        SetServerStateChanged()
        FrontendUpdate()
    End Sub

    Public Sub Render(Optional ByVal iItems As ArrayList = Nothing, Optional ByVal iRenderMode As BExRenderMode = BExRenderMode.Standard, Optional ByVal iDataProviders As ArrayList = Nothing)

        Dim lStartTime As Long
        Dim lItem As BExItem
        Dim lMessages As New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
        Dim lRenderCount As Decimal
        Dim lItems As New ArrayList
        Dim lAllItems As New ArrayList
        Dim lInactiveItems As New ArrayList
        Dim lActiveItems As New ArrayList
        Dim lDataProviderForRerenderingItems As New ArrayList
        BExTracePerformanceLog.TraceLogging(Me.GetType.Name, MethodInfo.GetCurrentMethod.ToString, "", "Starts", 1)
        BExUtil.BExTrace.StartTrace("BExApplication.Render", False)
        ' Render works while synchronized, or for one call when both pause flags are set.
        If Synchronize Or (Synchronize = False And bPauseRefresh And bPauseRefreshSelector) Then

            BExUtil.BExTrace.StartTrace("BExApplication.Render - Before Render", False)
            lStartTime = DateTime.Now.Ticks
            CheckValid()
            BeforeRender()
            lStartTime = DateTime.Now.Ticks - lStartTime
            AddStatisticInfo1(BExStatisticEventID.BeforeRender, BExStatisticHandleType.Application, lStartTime / 10000000, Me.Name, Me.Handle)

            BExUtil.BExTrace.EndTrace("BExApplication.Render - Before Render")
            BExTracePerformanceLog.TraceLogging(Me.GetType.Name, MethodInfo.GetCurrentMethod.ToString, "Loop for lItem", "Starts", 2)
            BExUtil.BExTrace.StartTrace("BExApplication.Render - Render", False)
            ' Explicit items are used only in Standard mode; in the other modes they are ignored
            ' and items are chosen by provider state.
            If iRenderMode = BExRenderMode.Standard Then
                If Not iItems Is Nothing Then
                    lItems.AddRange(iItems)
                End If
            End If
            ' Items whose provider is in the filter are sorted into active and inactive by the
            ' provider's Online flag. Items without a provider are included only when there is no
            ' provider filter.
            If lItems.Count <= 0 Then
                For Each lItem In pItems
                    If Not lItem.DataProvider Is Nothing Then
                        If Not iDataProviders Is Nothing AndAlso iDataProviders.Count > 0 Then
                            If Not iDataProviders.Contains(lItem.DataProvider) Then
                                Continue For
                            End If
                        End If
                        lAllItems.Add(lItem)
                        If lItem.DataProvider.Online Then
                            lActiveItems.Add(lItem)
                        Else
                            lInactiveItems.Add(lItem)
                            If Not lDataProviderForRerenderingItems.Contains(lItem.DataProvider) Then
                                lDataProviderForRerenderingItems.Add(lItem.DataProvider)
                            End If
                        End If
                    Else
                        If iDataProviders Is Nothing OrElse Not iDataProviders.Count > 0 Then
                            lAllItems.Add(lItem)
                        End If
                    End If
                Next
            End If

            If iRenderMode = BExRenderMode.ActiveItems Then
                lItems.AddRange(lActiveItems)
            ElseIf iRenderMode = BExRenderMode.InactiveItems Then
                lItems.AddRange(lInactiveItems)
            ElseIf iRenderMode = BExRenderMode.Standard Then
                lItems.AddRange(lAllItems)
            End If

            Trace.WriteLine("BExApplication.Render - Items: " & lItems.Count.ToString)

            ' Every selected item clears its old range before any item draws, so clearing and
            ' drawing happen in two separate passes.
            For Each lItem In lItems
                lItem.RenderClearOldRange()
            Next

            ' Running out of memory becomes a connection loss with abort message 009. Any other
            ' failure is wrapped and stops the remaining items.
            For Each lItem In lItems
                Try
                    lItem.Render()

                Catch ex As System.OutOfMemoryException
                    Trace.WriteLine("BExDataProvider.NewResultSet: " & ex.Message)
                    Trace.Flush()
                    Dim lMessage As New BExCommunication.RSR_XLS_RFC.BICS_PROV_MESSAGE
                    lMessages = New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
                    lMessage.Msgid = "RSR_EXCEL_RUNTIME_DE"
                    lMessage.Msgno = "009"
                    lMessage.Text = BExAPITexts.ClientOutOfMemory
                    lMessage.Msgty = "A"
                    lMessages.Add(lMessage)
                    Throw New BExConnectionLostException(New BExCommunication.BExRfcException(BExAPITexts.ClientOutOfMemory), lMessages)
                Catch ex As Exception
                    Throw New Exception("CriticlaProgramError", ex)
                End Try
            Next
            BExUtil.BExTrace.EndTrace("BExApplication.Render - Render")
            BExTracePerformanceLog.TraceLogging(Me.GetType.Name, MethodInfo.GetCurrentMethod.ToString, "Loop for lItem", "End", 2)
            BExUtil.BExTrace.StartTrace("BExApplication.Render - After Render", False)
            lStartTime = DateTime.Now.Ticks
            AfterRender()
            BExUtil.BExTrace.EndTrace("BExApplication.Render - After Render")

            BExUtil.BExTrace.StartTrace("BExApplication.Render - Exit Macro", False)
            ' The exit hook's reported seconds are subtracted from the AfterRender statistic
            ' below.
            lRenderCount = CallExit()

            BExUtil.BExTrace.EndTrace("BExApplication.Render - Exit Macro")
            If (CommunicationFactory.Connected) Then
                ' Transfer Messages to MessageCollection
                Try
                    pMessages.AddBicsMessages(lMessages)
                Catch ex As BExCommunication.BExRfcException
                    Throw New BExConnectionLostException(ex, lMessages)
                End Try
            End If
            ' Clearing the selector ends the one-time bypass of the Synchronize check.
            bPauseRefreshSelector = False
        End If

        BExUtil.BExTrace.EndTrace("BExApplication.Render")
        lStartTime = DateTime.Now.Ticks - lStartTime

        ' Worked example: 30000000 ticks since the AfterRender timing started is 3 seconds; with
        ' CallExit returning 1.2, the row records 1.8.
        AddStatisticInfo1(BExStatisticEventID.AfterRender, BExStatisticHandleType.Application, CDec(lStartTime / 10000000) - lRenderCount, Me.Name, Me.Handle)
        BExTracePerformanceLog.TraceLogging(Me.GetType.Name, MethodInfo.GetCurrentMethod.ToString, "", "End", 1)
    End Sub

    Public Sub SaveArea()
        Dim lParameters As New BExParameter

        CheckValid()
        Dim lOutput As String = ""
        Dim lRaw(1) As Byte

        If Not ServerStateExists Then Exit Sub

        ' Listeners move values into the providers first, so SAVE_AREA stores them.
        RaiseEvent TransferValuesToBuffer()
        lParameters.Add("CMD", "SAVE_AREA")
        lParameters.Add("WORKBOOK_NAME", Name)

        BackendCall(lParameters.ToString, lOutput, lRaw, False)

        SetServerStateChanged()
        FrontendUpdate()
        ' Cleared after FrontendUpdate, so it overrides whatever BUFFER_CONTAINS_DATA the fetched
        ' template reported.
        pBufferContainsData = False
    End Sub

    ''' <summary>
    ''' Shared statistic messages go through StaticBackendCall, which needs no instance, validates
    ''' no buffer and does not reset the idle timer.
    ''' </summary>
    Public Shared Sub SendProcessDialogEndEvent()
        Dim lParameters As New BExParameter
        lParameters.Add("CLOSE", "X")
        lParameters.Add("CMD", "STATISTIC_EVENT")
        lParameters.Add("APPLICATION", "SERVICES")
        StaticBackendCall(lParameters.ToString, Nothing, Nothing)
    End Sub

    Public Shared Sub SendProcessDialogStartEvent(ByVal iDialog As String)
        Dim lParameters As New BExParameter
        lParameters.Add("DIALOG", iDialog)
        lParameters.Add("CMD", "STATISTIC_EVENT")
        lParameters.Add("APPLICATION", "SERVICES")
        StaticBackendCall(lParameters.ToString, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' iWithResult adds items and properties. iServerInit and the provider list are passed to the
    ''' provider serializer, and iNoDataProvider leaves providers out.
    ''' </summary>
    Public Function Serialize(ByVal iWithResult As Boolean, ByVal iServerInit As Boolean, ByVal iNoDataProvider As Boolean, Optional ByVal iDataProviders As ArrayList = Nothing) As BExDeSer_Page
        Dim lPage As New BExDeSer_Page

        CheckValid()
        Dim lStartTime As Long
        lStartTime = DateTime.Now.Ticks

        lPage.DESCRIPTION = Description
        lPage.FRONTEND_VERSION_INFO = FrontendVersionInfo
        If Not iNoDataProvider Then
            lPage.DataProviders = DataProviders.Serialize(iWithResult, iServerInit, iDataProviders)
        End If
        If iWithResult Then lPage.Items = Items.Serialize
        If iWithResult Then lPage.Properties = Properties.Serialize
        lPage.USE_COMPRESSION = Me.UseCompression
        lPage.PARENTTYPE = Me.ParentType.ToString
        lPage.PARENTNAME = Me.ParentName
        lPage.VERSION = pVersion.ToString
        lPage.REVISION = WorkbookRevision.ToString
        'The server side deletes the SingleVariables collection if the VariableContainer tag is in the xml
        If pVersion = 0 Then
            lPage.VariableContainer = VariableContainer.Serialize
        End If
        ' Ignore, Precalculation and Update map to I, B and U; any other mode is also sent as U.
        Select Case pStateMode
            Case BExVariables.BExStateMode.Ignore
                lPage.STATE_MODE = "I"
            Case BExVariables.BExStateMode.Precalculation
                lPage.STATE_MODE = "B"
            Case BExVariables.BExStateMode.Update
                lPage.STATE_MODE = "U"
            Case Else
                lPage.STATE_MODE = "U"
        End Select
        Return (lPage)
    End Function

    Protected Shared Function SerializeApplication(ByVal iApplication As BExApplication, ByVal iForLocalStorage As Boolean, ByVal iNoDataProvider As Boolean, ByVal bProceesLocalSave As Boolean, Optional ByVal iDataProviders As ArrayList = Nothing) As String
        Dim lSerializer As XmlSerializer
        Dim lMemoryStream As New MemoryStream
        ' XmlTextWriter writes UTF-16 into memory, and the stream is read back with the same
        ' encoding. Compression is applied only for local storage when enabled and supported.
        Dim lXMLWriter As XmlTextWriter = New XmlTextWriter(lMemoryStream, System.Text.Encoding.Unicode)
        Dim lText As String
        Dim lPath As String
        lPath = BExUtil.Temp + "\MetaData.txt"
        Dim lPage As BExDeSer_Page = iApplication.Serialize(iForLocalStorage, Not iForLocalStorage, iNoDataProvider, iDataProviders)
        Try
            lSerializer = New XmlSerializer(lPage.GetType)
            lSerializer.Serialize(lXMLWriter, lPage)
            lMemoryStream.Seek(0, SeekOrigin.Begin)
            Dim lStreamReader As New StreamReader(lMemoryStream, System.Text.Encoding.Unicode)
            If iApplication.UseCompression AndAlso iForLocalStorage AndAlso BExCompression.SupportsCompression Then
                lText = BExCompression.Compress(lStreamReader.ReadToEnd, Nothing)
            Else
                lText = lStreamReader.ReadToEnd
            End If
            lXMLWriter.Close()
            Return lText

        Catch ex As System.OutOfMemoryException
            If bProceesLocalSave Then
                lSerializer = New XmlSerializer(lPage.GetType)
                If System.IO.File.Exists(lPath) Then
                    System.IO.File.Delete(lPath)
                End If
                Using lfile As FileStream = New FileStream(lPath, FileMode.CreateNew, FileAccess.ReadWrite)
                    lSerializer.Serialize(lfile, lPage)
                End Using
                Return lPath
            Else
                Return SerializeApplicationOffline(iApplication, True, iNoDataProvider)
            End If

        Catch ex As InvalidOperationException
            ' After a collection, the retry serializes through the temp file and reads it back. It
            ' sets the application's UseCompression to True for good, and deletes the file after
            ' reading.
            Try
                System.GC.Collect()
                lSerializer = New XmlSerializer(lPage.GetType)
                If System.IO.File.Exists(lPath) Then
                    System.IO.File.Delete(lPath)
                End If
                Using lfile As FileStream = New FileStream(lPath, FileMode.CreateNew, FileAccess.ReadWrite)
                    lSerializer.Serialize(lfile, lPage)
                End Using
                lMemoryStream.Seek(0, SeekOrigin.Begin)
                Dim lStreamReader As New StreamReader(lPath)
                iApplication.UseCompression = True
                If iApplication.UseCompression AndAlso iForLocalStorage AndAlso BExCompression.SupportsCompression Then
                    lText = BExCompression.Compress(lStreamReader.ReadToEnd, Nothing)
                Else
                    lText = lStreamReader.ReadToEnd
                End If
                lStreamReader.Close()
                If System.IO.File.Exists(lPath) Then
                    System.IO.File.Delete(lPath)
                End If
                Return lText

            Catch ex1 As System.OutOfMemoryException
                If bProceesLocalSave Then
                    lSerializer = New XmlSerializer(lPage.GetType)
                    If System.IO.File.Exists(lPath) Then
                        System.IO.File.Delete(lPath)
                    End If
                    Using lfile As FileStream = New FileStream(lPath, FileMode.CreateNew, FileAccess.ReadWrite)
                        lSerializer.Serialize(lfile, lPage)
                    End Using
                    Return lPath
                Else
                    Return SerializeApplicationOffline(iApplication, True, iNoDataProvider)
                End If
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Turns off offline results for every provider, informs the user and adds a warning. It then
    ''' serializes again without results, which keeps the page small enough to succeed.
    ''' </summary>
    Protected Shared Function SerializeApplicationOffline(ByVal iApplication As BExApplication, ByVal iForLocalStorage As Boolean, ByVal iNoDataProvider As Boolean) As String

        Trace.WriteLine("BExApplication.SerializeApplication: OutOfMemoryException - Workbook to large to store meta data in offline mode")
        Trace.Flush()
        For Each lDataProvider As BExDataProvider In iApplication.DataProviders
            lDataProvider.SetProvideResultOffline(False)
        Next
        iApplication.Messages.ClearRenderMessages()
        MsgBox("This workbook is to large to use in offline mode as you donot have enough system memory." + vbCrLf + "Offline mode has been disabled.", MsgBoxStyle.Exclamation, "Offline Mode Unavailable")
        iApplication.Messages.AddRenderMessage(BExAPITexts.ClientOutOfMemory, BExMessage.MessageType.Warning, "BExApplication.SerializeApplication", "125", "RSR_EXCEL_RUNTIME", False, "", "", "", "")
        Return SerializeApplication(iApplication, False, iNoDataProvider, False)
    End Function

    ''' <summary>
    ''' Only sets the flag; the template is fetched at the next FrontendUpdate.
    ''' </summary>
    Friend Sub SetServerStateChanged()
        pServerStateChanged = True
    End Sub

    Public Sub SetVariables(ByVal iVariables As DataTable, Optional ByVal iStateMode As BExVariables.BExStateMode = BExVariables.BExStateMode.Update, Optional ByVal pDPName As String = "")

        Dim DVar As New BExDeSer_Var
        Dim VarArrayList As New Collections.ArrayList

        ' Every row needs SIGN, OPT, VNAM, LOW and HIGH; outside precalculation mode all the other
        ' named columns must exist too, since a missing column name makes the DataRow indexer
        ' throw ArgumentException. DBNull cells become empty strings.
        For Each row As DataRow In iVariables.Rows

            DVar.SIGN = IIf(row("SIGN").Equals(DBNull.Value), "", row("SIGN"))
            DVar.OPT = IIf(row("OPT").Equals(DBNull.Value), "", row("OPT"))
            DVar.VNAM = IIf(row("VNAM").Equals(DBNull.Value), "", row("VNAM"))

            DVar.LOW = IIf(row("LOW").Equals(DBNull.Value), "", row("LOW"))
            DVar.HIGH = IIf(row("HIGH").Equals(DBNull.Value), "", row("HIGH"))

            If Not iStateMode = BExVariables.BExStateMode.Precalculation Then

                DVar.VARTYP = IIf(row("VARTYP").Equals(DBNull.Value), "", row("VARTYP"))
                DVar.VPARSEL = IIf(row("VPARSEL").Equals(DBNull.Value), "", row("VPARSEL"))
                DVar.LOW_EXT = IIf(row("LOW_EXT").Equals(DBNull.Value), "", row("LOW_EXT"))
                DVar.HIGH_EXT = IIf(row("HIGH_EXT").Equals(DBNull.Value), "", row("HIGH_EXT"))

                DVar.LOWTXT = IIf(row("LOWTXT").Equals(DBNull.Value), "", row("LOWTXT"))
                DVar.LOWTXT_LEN = IIf(row("LOWTXT_LEN").Equals(DBNull.Value), "", row("LOWTXT_LEN"))
                DVar.HIGHTXT = IIf(row("HIGHTXT").Equals(DBNull.Value), "", row("HIGHTXT"))
                DVar.HIGHTXT_LEN = IIf(row("HIGHTXT_LEN").Equals(DBNull.Value), "", row("HIGHTXT_LEN"))

                DVar.HRYTXT = IIf(row("HRYTXT").Equals(DBNull.Value), "", row("HRYTXT"))
                DVar.HRYTXT_LEN = IIf(row("HRYTXT_LEN").Equals(DBNull.Value), "", row("HRYTXT_LEN"))
                DVar.VTXT = IIf(row("VTXT").Equals(DBNull.Value), "", row("VTXT"))
                DVar.VTXT_LEN = IIf(row("VTXT_LEN").Equals(DBNull.Value), "", row("VTXT_LEN"))

                DVar.HELP_AVAIL = IIf(row("HELP_AVAIL").Equals(DBNull.Value), "", row("HELP_AVAIL"))
                DVar.MSG_NR = IIf(row("MSG_NR").Equals(DBNull.Value), "", row("MSG_NR"))
                DVar.IOBJNM = IIf(row("IOBJNM").Equals(DBNull.Value), "", row("IOBJNM"))

                DVar.LOW_CMP = IIf(row("LOW_CMP").Equals(DBNull.Value), "", row("LOW_CMP"))

            End If

            VarArrayList.Add(DVar)
        Next

        Dim aVar() As BExDeSer_Var = VarArrayList.ToArray(GetType(BExDeSer_Var))

        Me.pStateMode = iStateMode
        ' With the single provider refresh flag active and a name given, only that provider
        ' receives the variables; otherwise every provider with a request does. ApplyVar makes the
        ' next Refresh send FORCE_REFRESH.
        If BExUtil.isActiveANA_SINGLEDPREFR_NEW And Not pDPName = "" Then
            For Each lDataProvider As BExDataProvider In DataProviders
                If Not lDataProvider.Request Is Nothing AndAlso lDataProvider.Name = pDPName Then
                    lDataProvider.Request.SetVariables(aVar)
                    lDataProvider.Request.ApplyVar = True
                End If
            Next

        Else
            For Each lDataProvider As BExDataProvider In DataProviders
                If Not lDataProvider.Request Is Nothing Then
                    lDataProvider.Request.SetVariables(aVar)
                    lDataProvider.Request.ApplyVar = True
                End If
            Next
        End If
        ' Raising version 0 to 1 makes Serialize stop including the workbook variable container
        ' from now on.
        If pVersion = 0 Then
            pVersion = 1
        End If

        ' The table is kept for RRM only when that flag is set and the table has rows.
        If Not iVariables Is Nothing And bRRMQyery Then
            If iVariables.Rows.Count > 0 Then
                pRRMXVartable = iVariables
            End If
        End If

    End Sub

    Public Function ShowVariableScreen(Optional ByVal iExplicitlyRequested As Boolean = False, Optional ByVal iDataProviders As ArrayList = Nothing) As Boolean
        ' The COM-visible overload always shows the screen, passing False for iDoNotShow.
        Return Me.ShowVariableScreen(iExplicitlyRequested, False, iDataProviders)
    End Function

    <ComVisible(False)> _
    Public Function ShowVariableScreen(ByVal iExplicitlyRequested As Boolean, ByVal iDoNotShow As Boolean, Optional ByVal iDataProviders As ArrayList = Nothing) As Boolean
        Try
            CheckValid()
            ' When the version check passes, variables must be possible; otherwise single
            ' variables must exist. If neither holds, the screen is skipped, an error is added
            ' when the screen was explicitly requested, and True is returned.
            If (BExUtil.CheckServerVersion("70013/0010") AndAlso pVariableContainer.Possible) OrElse (Not BExUtil.CheckServerVersion("70013/0010")) AndAlso pVariableContainer.SingleVariables.Count > 0 Then
                Dim lRetVal As Boolean

                ' Before the screen, pending planning values are handled as in Process. In confirm
                ' mode the user is asked unless already confirmed; then each provider validates,
                ' and an error returns False without showing the screen.
                If Not CheckPlanValuesTransferred(False) And Not Properties.TransferMode = BExTransferMode.DoNotTransferBeforeNavigation Then
                    If Properties.TransferMode = BExTransferMode.ConfirmTransferBeforeNavigation And Not TransferConfirmed Then
                        pTransferConfirmed = MsgBox(BExAPITexts.TransferPlanValuesToBuffer, MsgBoxStyle.YesNo, BExAPITexts.BusinessExplorer) = MsgBoxResult.Yes
                    End If
                    If Properties.TransferMode = BExTransferMode.TransferBeforeNavigation Or TransferConfirmed Then
                        For Each lDataProvider As BExDataProvider In DataProviders
                            lDataProvider.CheckValues()
                            If Messages.WorstMessageType = BExMessage.MessageType.Error Then
                                Exit Function
                            End If
                        Next
                    End If
                End If
                ' The original culture is used for the dialog. Finally sets the special culture on
                ' every exit path, including the no-variables path.
                Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo
                lRetVal = pVariableContainer.ShowVariableScreen(iDoNotShow, iDataProviders)
                VariableContainer.VarScreenProcessedInRoundTrip = True
                If lRetVal Then bVariableScreenDisplayed = True Else bVariableScreenDisplayed = False
                Return lRetVal
            Else
                If iExplicitlyRequested Then
                    Me.Messages.AddNetMessage(BExAPITexts.ThereAreNoVariables, BExMessage.MessageType.Error, "BExVariables: ShowVariableScreen", "XXX", "RSR_EXCEL_RUNTIME", False, "", "", "", "")
                End If
                Return True
            End If
        Finally
            Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
        End Try
    End Function

    ''' <summary>
    ''' Works like BackendCall but without buffer checks, connection check or timer handling. A
    ''' NullReferenceException is only traced and swallowed, while an SEHException counts as a lost
    ''' connection.
    ''' </summary>
    Friend Shared Sub StaticBackendCall(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw As Byte())
        Dim lStartTime As Long
        Dim lMessages As New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
        Try
            lStartTime = DateTime.Now.Ticks
            CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(iInput, eOutput, eRaw, lMessages, pstStatisticInfo)

            AddStatisticInfo1(BExStatisticEventID.BytesTransferred, BExStatisticHandleType.NetConnector, 0, BExStatisticHandle.RSR_NET_INTERFACE.ToString, 0, CommunicationFactory.SAPConnection.BytesTransferred)
        Catch ex As BExCommunication.BExRfcException
            Throw New BExConnectionLostException(ex, lMessages)
        Catch ex As BExCommunication.BExRfcRuntimeException
            Throw New BExConnectionLostException(ex, lMessages)
        Catch ex As NullReferenceException
            Trace.WriteLine("BExApplication.StaticBackendCall: " & ex.Message)
        Catch ex As SEHException
            Throw New BExConnectionLostException(ex, lMessages)
        Catch ex As Exception
            Throw New Exception("CriticalProgramError", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every provider validates its values, whether or not it has pending changes, and errors do
    ''' not stop the loop.
    ''' </summary>
    Public Sub SubmitBuffer()
        For Each lDataProvider As BExDataProvider In DataProviders
            lDataProvider.CheckValues()
        Next
    End Sub

#End Region

#Region "Private Member Functions"
    ' Events
    Private Sub ThemeChanged() Handles pProperties.ThemeChanged
        ' Validation runs before the overridable hook, so a disposed instance throws DeleteMe
        ' instead of reacting.
        CheckValid()
        OnThemeChanged()
    End Sub
#End Region

#Region "Internal Member Functions"
    Friend Sub ThrowServerStateNeeded()
        CheckValid()
        ' Navigation that needs server state can call this to get ServerStateNeeded, whose message
        ' asks the user to refresh first.
        If Not ServerStateExists Then
            Throw New ServerStateNeeded
        End If
    End Sub

#End Region

#Region "EventHandlers"

    Protected Overridable Sub CommunicationFactory_MainConnectionChanged(ByVal iEventArgs As com.sap.bi.et.Communication.BExCommunicationEventArgs)
        Try
            ' A disposed instance only traces DeleteMe and still updates the shared timer, because
            ' the timer and counter are shared by all instances.
            CheckValid()
        Catch ex As BExApplication.DeleteMe
            Trace.WriteLine("BExApplication.MainConnectionChanged: " & ex.Message)
        End Try
        ' On disconnect, the server state and synchronization flags are cleared and the idle timer
        ' is stopped; on connect, the idle count restarts from 0.
        If (Not CommunicationFactory.Connected) Then
            pRefreshed = False   'Kennzeichen dass Serverbuffer nicht mehr vorhanden
            pSynchronize = False
            pIdleCounter = 0
            pTimer.Stop()
            pTimer.Enabled = False
        Else
            pIdleCounter = 0
            pTimer.Enabled = True
            pTimer.Start()
        End If

    End Sub

    Private Shared Sub OnIdleElapsed(ByVal sender As System.Object, ByVal e As Timers.ElapsedEventArgs)
        pIdleCounter += 1
        Dim lTimeOut As Integer
        ' A missing or non-numeric ANA_IDLE_TIMEOUT leaves 0, which turns the timeout off. With
        ' 30, the event fires on the 30th minute and on every minute after it until a backend call
        ' resets the count.
        Int32.TryParse(CommunicationFactory.SAPConnection.CustomPropertyGet("ANA_IDLE_TIMEOUT"), lTimeOut)
        If lTimeOut <> 0 Then
            If lTimeOut <= pIdleCounter Then
                RaiseEvent BackendConnectionCut()
            End If
        End If

    End Sub

#End Region


#Region "BExExceptionClasses"

    ''' <summary>
    ''' The constructor logs off the main connection, so just creating this exception ends the
    ''' session, even before it is thrown.
    ''' </summary>
    Public NotInheritable Class BExConnectionLostException
        Inherits Exception

        Private pException As Exception
        Private pMessages As BExMessages

        Public Overrides ReadOnly Property Message() As String
            Get
                ' Returns the wrapped exception's message, not the base text.
                Return (pException.Message)
            End Get
        End Property

        Public ReadOnly Property MessageCollection() As BExMessages
            Get
                Return pMessages
            End Get
        End Property

        ''' <summary>
        ''' Calls the interface without translating errors or adding statistics.
        ''' </summary>
        Friend Shared Sub BackendCall(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw As Byte())
            Dim lStartTime As Long
            Dim lMessages As New BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
            lStartTime = DateTime.Now.Ticks
            CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(iInput, eOutput, eRaw, lMessages, StatisticInfo)

        End Sub

        Public Sub New(ByVal iException As Exception, ByVal itMessage As BExCommunication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE)
            Try
                pException = iException
                pMessages = New BExMessages
                ' If copying the messages raises an RFC exception, the wrapped exception is kept
                ' and the message collection keeps what was added so far.
                pMessages.AddBicsMessages(itMessage)
            Catch ex As BExCommunication.BExRfcException
                pException = iException
            Catch ex As Exception
                Throw New Exception("CriticalProgramError", ex)
            End Try
            CommunicationFactory.LogOff()
        End Sub

        Public Structure aMessStruct
            Public TxtNr As String
            Public MsgClass As String
            Public Text As String
            Public MessageV1 As String
            Public MessageV2 As String
            Public MessageV3 As String
            Public MessageV4 As String
            Public Language As String
            Public MessageType As String
        End Structure

        ''' <summary>
        ''' Writes the wrapped exception's message and stack trace as an HTML page in the temp
        ''' folder and opens it with the default handler through Process.Start.
        ''' </summary>
        Private Sub DisplayHTML()
            Dim lHTML As String
            lHTML = "<html>"
            lHTML &= "<head>"
            lHTML &= "<title>"
            lHTML &= BExAPITexts.ACriticalProgramErrorOccured
            lHTML &= "</title>"
            lHTML &= "</head>"
            lHTML &= "<body>"
            lHTML &= "<p>" & pException.Message & "</p>"
            lHTML &= "<p>" & pException.StackTrace & "</p>"
            lHTML &= "</body>"
            lHTML &= "</html>"
            Dim lFile As String = BExUtil.Temp + "\ErrorFile.html"
            Dim lWriter As StreamWriter = File.CreateText(lFile)
            lWriter.Write(lHTML)
            lWriter.Close()
            System.Diagnostics.Process.Start(lFile)
        End Sub

        Private Sub FetchLongText(ByVal iMessages As BExMessages)
            Dim lMessage As BExMessage
            Dim lText As String
            Try
                ' Long texts are looked up only for messages that carry a message class; an
                ' IOException during lookup is only traced.
                For Each lMessage In iMessages
                    If Not lMessage.Arbgb = "" Then
                        lText = BExCommunication.BExTextPool.BWMessageLongText(lMessage.Arbgb, lMessage.TextNR, lMessage.Text, New String() {lMessage.MSGV1, lMessage.MSGV2, lMessage.MSGV3, lMessage.MSGV4})
                    End If
                Next
            Catch ex As IOException
                Trace.WriteLine("BExApplication.FetchLongText")
            End Try
        End Sub

        ''' <summary>
        ''' Each character becomes one byte through Asc, growing the array one element at a time.
        ''' For an empty string the loop does not run, and the result is a one-element array holding
        ''' 0.
        ''' </summary>
        Private Function StringToBytes(ByVal iString As String) As Byte()
            Dim lBytes() As Byte
            Dim i As Integer
            Dim lLength As Integer

            ReDim lBytes(0)
            lLength = Len(iString) - 1
            For i = 0 To lLength
                ReDim Preserve lBytes(i)
                lBytes(i) = CByte(Asc(Mid(iString, i + 1, 1)))
            Next

            StringToBytes = lBytes

        End Function
    End Class

    Public NotInheritable Class BExClientSideException
        Inherits Exception
        ''' <summary>
        ''' Clientside exception
        ''' </summary>
        Public Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Thrown by ThrowServerStateNeeded; the message comes from the text resource that asks for a
    ''' refresh before navigating.
    ''' </summary>
    Public Class ServerStateNeeded
        Inherits Exception

        Public Overrides ReadOnly Property Message() As String
            Get
                Return (BExAPITexts.PleaseRefreshBeforeNavigating)
            End Get
        End Property

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Thrown by CheckValid once the instance is disposed; MainConnectionChanged catches it and
    ''' only traces it.
    ''' </summary>
    Public Class DeleteMe
        Inherits Exception
    End Class

#End Region

End Class
