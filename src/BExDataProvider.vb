' Wraps one data provider of a workbook application. It holds the provider's assignment (query,
' view or info provider), its flags and its grid result, and turns each change into a parameter
' command that the owning BExApplication sends to the backend. The assignment methods and the
' ResetDataprovider overloads first update local fields, then send SET_DATA_PROVIDER,
' RESET_DATA_PROVIDER or a similar command, and then mark the application's server state changed.
' Result data comes back through the application's NewResultSet event into RetrieveResultSet,
' which fetches the grid over RFC only while the provider is online and dirty, fills BExResult and
' raises DataChanged. Serialize and CreateFromDeSer move the state to and from
' BExDeSer_DataProvider, and Delete sets an invalid flag after which the guarded getters throw
' NullReferenceException.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Xml.Serialization
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC
Imports com.sap.bi.et.BExOpenSaveServices
Imports System.Threading

'''<summary>
''' The class offers access to the data of a <see cref="BExApplication">BEx Analyzer Workbook</see>.
'''</summary>
<Microsoft.VisualBasic.ComClass(BExDataProvider.ClassId, BExDataProvider.InterfaceId, BExDataProvider.EventsId)> _
Public Class BExDataProvider
    Inherits Object
    ''' <summary>
    ''' COM identifiers handed to the ComClass attribute for the class, its interface and its event
    ''' interface; COM clients bind to these values, so changing them breaks existing callers.
    ''' </summary>
    Public Const ClassId As String = "F2F6FCCD-1A48-4415-AEB4-ACD8DF9E1A40"
    Public Const EventsId As String = "B01DA168-9AF2-4740-967B-5AFEA62FA7B5"
    Public Const InterfaceId As String = "AD704554-399F-4560-AF2A-F69B6E9DF139"

    ''' <summary>
    ''' Records how the provider was last assigned. A new instance starts at None, the assignment
    ''' methods set Query, QueryView or InfoProvider, and CreateFromDeSer only ever restores Query
    ''' or QueryView.
    ''' </summary>
    Public Enum BExAssignmentType
        None
        Query
        QueryView
        InfoProvider
    End Enum

#Region " event handling methods "
    ''' <exclude/>
    Public Delegate Sub CollectNewLinesEventHandler(ByRef iOk As Boolean, ByVal iParameter As BExParameter)
    ''' <exclude/>
    Public Event CollectNewLines As CollectNewLinesEventHandler
    ''' <exclude/>
    Public Delegate Sub CollectPropertiesEventHandler(ByRef iProperties As BExParameter, ByVal iDataProvider As BExDataProvider)
    ''' <exclude/>
    Public Event CollectProperties As CollectPropertiesEventHandler
    ''' <exclude/>
    Public Delegate Sub DataChangedEventHandler()
    ''' <exclude/>
    Public Event DataChanged As DataChangedEventHandler
    ''' <exclude/>
    Public Delegate Sub RemoveEventHandler(ByVal iDataProvider As BExDataProvider)
    ''' <exclude/>
    Public Event Remove As RemoveEventHandler
#End Region

#Region " private members "

    ''' <summary>
    ''' Owning application. It is declared WithEvents so the Handles clauses of ProcessCmd,
    ''' BExApplication_NewResultSet and TransferValuesToBuffer follow whatever object is assigned
    ''' here; Dispose sets it to Nothing.
    ''' </summary>
    Private WithEvents pApp As BExApplication
    Private pChangeLog As BExChangeLog
    Private pGenUniID As String
    Private pInfocube As String
    Private pInfocubeText As String
    ''' <summary>
    ''' Set only by Delete. Once it is True, each member that checks it throws
    ''' NullReferenceException, and ProcessCmd ignores commands.
    ''' </summary>
    Private pInvalid As Boolean


    ''' <summary>
    ''' Gates RetrieveResultSet: no fetch happens while this is False. The constructors set it to
    ''' True; CreateFromDeSer derives it from the request state's ISNOTDIRTY flag.
    ''' </summary>
    Private pIsDirty As Boolean = True

    Private pName As String
    ''' <summary>
    ''' Sent to the backend as PROFF ("X" or empty). It also decides whether Serialize embeds the
    ''' result set.
    ''' </summary>
    Private pProvideResultOffline As Boolean
    Private pQuery As String
    Private pQueryText As String
    Private pRequest As BExRequest
    Private pResult As BExResult
    ''' <summary>
    ''' Sent as RQV. In Serialize, together with iServerInit, it decides what Request.Serialize is
    ''' told to send.
    ''' </summary>
    Private pReferenceQueryView As Boolean
    ''' <summary>
    ''' Kept as text exactly as received. An empty string means Serialize and CreateCopy leave the
    ''' limit out.
    ''' </summary>
    Private pCellLimit As String = ""

    Private pAssignmentType As BExAssignmentType
    ''' <summary>
    ''' Reported through View and ViewText only while pAssignmentType is QueryView; AssignQuery and
    ''' AssignInfoProvider leave the old value in place.
    ''' </summary>
    Private pAssignedView As String
    Private pAssignedViewText As String
    Private pDataProvider As BExDataProvider
    Private pHandleId As Integer
    ''' <summary>
    ''' Written only by CreateFromDeSer (from its iOnline argument) and MainConnectionChanged (to
    ''' False). While it is False, RetrieveResultSet does nothing and Delete skips
    ''' REMOVE_DATA_PROVIDER.
    ''' </summary>
    Private pOnline As Boolean
    Private pPosition As Integer
    ''' <summary>
    ''' Provider-level variables, built by CreateFromDeSer only when the saved container carries a
    ''' handle; otherwise VariableContainer falls back to the application's container.
    ''' </summary>
    Private pVariableContainer As com.sap.bi.et.analyzer.api.variables.BExVariables

    ''' <summary>
    ''' Shared by all instances and incremented in every constructor. The first provider created
    ''' gets handle 1, the second gets 2, and numbers are not reused after Delete.
    ''' </summary>
    Private Shared psHandleId As Integer

    Private Delegate Sub dResultProcess(ByVal iDeSer As BExDeSer_Result)
    Private Delegate Sub dRequestProcess(ByVal iDeSer As BExDeSer_Request)


#End Region

#Region " properties "
    ''' <summary>
    ''' @sort 1
    ''' </summary>

    Public ReadOnly Property Application() As BExApplication
        Get
            ' After Delete, the application reference is withheld by throwing
            ' NullReferenceException rather than returning Nothing; the same guard recurs in most
            ' getters below.
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pApp
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 2
    ''' </summary>
    Public ReadOnly Property VariableContainer() As com.sap.bi.et.analyzer.api.variables.BExVariables
        Get
            ' Returns the provider's own container only when the ANA_SINGLEDPREFR_NEW switch is
            ' on, the application supports single data provider refresh, and a container was
            ' loaded; every other case yields the application-wide one. Reading Application here
            ' makes the getter throw after Delete.
            If BExUtil.isActiveANA_SINGLEDPREFR_NEW AndAlso Application.Properties.SupportSingleDataProviderRefresh AndAlso pVariableContainer IsNot Nothing Then
                Return pVariableContainer
            Else
                Return pApp.VariableContainer
            End If
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 3
    ''' </summary>
    Public ReadOnly Property AssignmentType() As BExAssignmentType
        Get
            Return pAssignmentType
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 4
    ''' </summary>
    Public ReadOnly Property View() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            ' Query and InfoProvider assignments hide the stored view name. For example, after
            ' AssignView("V1") followed by AssignQuery, View returns "" although the field still
            ' holds V1.
            If pAssignmentType <> BExAssignmentType.QueryView Then Return "" Else Return pAssignedView
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 5
    ''' @realname View
    ''' </summary>
    Public Property ViewText() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            If pAssignmentType <> BExAssignmentType.QueryView Then Return "" Else Return pAssignedViewText
        End Get
        Set(ByVal value As String)
            ' Stores the text whatever the assignment type; the getter shows it only while the
            ' type is QueryView.
            pAssignedViewText = value
        End Set
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 6
    ''' </summary>
    Public ReadOnly Property ChangeLog() As BExChangeLog
        Get
            Return pChangeLog
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 7
    ''' @realname QueryUniqueID
    ''' </summary>
    Public ReadOnly Property GenUniId() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pGenUniID
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 8
    ''' </summary>
    Public ReadOnly Property InfoCube() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pInfocube
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 9
    ''' </summary>
    Public Property InfoCubeText() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pInfocubeText
        End Get
        Set(ByVal value As String)
            pInfocubeText = value
        End Set
    End Property


    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 10
    ''' </summary>
    Public ReadOnly Property IsAssigned() As Boolean
        Get

            'the state may not be loaded
            If Me.Request Is Nothing Then Return False
            ' Clear drops pRequest and Delete drops it through Dispose, so afterwards IsAssigned
            ' returns False before reaching the guarded Query getter.
            If Me.Request.State Is Nothing Then Return False

            ' Requires an online request state, or the ANA_DESIGNMODE_OPT switch, plus a non-empty
            ' query or InfoCube. Example: online with Query "" and InfoCube "C1" gives True;
            ' online with both empty gives False; offline without the switch gives False.
            If Me.Request.State.IsOnline OrElse BExUtil.isActiveANA_DESIGNMODE_OPT Then
                If Me.Query Is Nothing OrElse Me.Query = "" Then
                    If Me.InfoCube Is Nothing OrElse Me.InfoCube = "" Then
                        Return False
                    End If
                End If
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 11
    ''' </summary>
    Public ReadOnly Property HandleId() As Integer
        Get
            Return pHandleId
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 12
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 13
    ''' </summary>
    Public ReadOnly Property Online() As Boolean
        Get
            Return pOnline
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 14
    ''' </summary>
    Public ReadOnly Property ProvideResultOffline() As Boolean
        Get
            Return pProvideResultOffline
        End Get
    End Property


    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 15
    ''' @interopsignature  [propputget, id (15), helpstring ("property Position")] HRESULT Position(
    '''           [in] BEx_INT4 newVal);
    ''' </summary>
    Public Property Position() As Integer
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pPosition
        End Get
        Set(ByVal value As Integer)
            ' Changes only the local value. It reaches the backend through the next
            ' ResetDataprovider, CreateCopy or Serialize, each of which sends the position.
            pPosition = value
        End Set
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 16
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pQuery
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 17
    ''' @interopsignature [propputget, id (17), helpstring ("property QueryText")] HRESULT QueryText([out, retval] BEx_STRING* pVal );
    ''' </summary>
    Public Property QueryText() As String
        Get
            If pInvalid Then
                Throw New NullReferenceException
            End If
            Return pQueryText
        End Get
        Set(ByVal value As String)
            ' Local text only; the query overload of ResetDataprovider resets it to the technical
            ' query name.
            pQueryText = value
        End Set
    End Property


    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 18
    ''' @interopsignature [propget, id (18), helpstring ("property ReferenceQueryView")] 
    '''HRESULT ReferenceQueryView([out, retval] BEx_BOOLEAN* pVal );
    ''' </summary>
    Public ReadOnly Property ReferenceQueryView() As Boolean
        Get
            Return pReferenceQueryView
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 19
    ''' </summary>
    Public ReadOnly Property CellLimit() As String
        Get
            Return pCellLimit
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 20
    ''' </summary>
    Public ReadOnly Property Request() As BExRequest
        Get
            Return pRequest
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 21
    ''' @interopsignature [propget, id (21), helpstring ("property Result")] HRESULT Result([out, retval] 
    '''Void** pVal );
    ''' </summary>
    Public ReadOnly Property Result() As BExResult
        Get
            Return pResult
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 22
    '''@windows Returns the meta-documentation URL to be passed to Documentation Integration methods (BEx_SHOW_DOCU_INTRANET, BEx_SHOW_DOCU_INTERNET, BEx_SHOW_OBJECT_DOCU)<br/>
    '''When using this method, be sure to reflect the intention of this URL in  method name.
    ''' </summary>
    Public ReadOnly Property DocumentationIntegrationURLMeta() As String
        Get

            Dim lParameter As New BExParameter
            Dim lData(0) As Byte
            Dim lResult As String = ""

            ' Under ANA_USE_ABAP_BROWSER, the workbook and provider names are read through
            ' Request.DataProvider, so Request must be set. Otherwise a documentation-URL command
            ' with a SERVICES application entry is built. Both forms share the OBJNM (the query
            ' name), DOCTYPE and TLOGO keys.
            If BExUtil.isActiveANA_USE_ABAP_BROWSER = True Then

                lParameter.Add("CMD", "DISPLAY_CELL_DOCUMENTS")
                lParameter.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
                lParameter.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)

            Else

                lParameter.Add("CMD", "DOCUMENT_INTEGRATION_URL")
                lParameter.Add("APPLICATION", 0, "SERVICES")

            End If

            lParameter.Add("OBJNM", Query)
            lParameter.Add("DOCTYPE", "META")
            lParameter.Add("TLOGO", "ELEM")
            ' Whatever BackendCall leaves in lResult is returned as is; it starts as an empty
            ' string.
            Me.Request.DataProvider.Application.BackendCall(lParameter.ToString, lResult, lData, False)

            Return lResult

        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 23
    ''' @realname  hasConditionsAbility
    ''' </summary>
    Public ReadOnly Property ConditionsPossible() As Boolean
        Get
            ' Conditions and exceptions use the same test: both are offered exactly when the
            ' request has a key figure dimension. Request must be set.
            If Not Request.Dimensions.GetKeyfigureDimension Is Nothing Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 24
    ''' @realname  hasExceptionsAbility
    ''' </summary>
    Public ReadOnly Property ExceptionsPossible() As Boolean
        Get
            If Not Request.Dimensions.GetKeyfigureDimension Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 25
    ''' @realname  QueryDescription
    ''' </summary>
    Public ReadOnly Property QueryDescription() As OSObjectInformation
        Get
            ' Builds the description from local fields and falls back to the request's properties.
            ' Each guarded getter sits in a Try because it throws NullReferenceException, which is
            ' a SystemException, once Delete has run; the catch turns that into "" so the later
            ' fallbacks can apply.
            QueryDescription = New OSObjectInformation()
            ' A non-empty View, which needs a QueryView assignment, selects the view branch. Query
            ' and InfoProvider assignments both take the query branch.
            If View <> "" Then
                ' queryView
                QueryDescription.ObjType = BExObjectType.QueryView

                Try
                    QueryDescription.ObjTechName = View
                Catch se As SystemException
                    QueryDescription.ObjTechName = ""
                End Try

                Try
                    QueryDescription.ObjText = ViewText
                Catch se As SystemException
                    QueryDescription.ObjText = ""
                End Try

            Else
                'query
                QueryDescription.ObjType = BExObjectType.Query

                Try
                    QueryDescription.ObjTechName = Query
                Catch se As SystemException
                    QueryDescription.ObjTechName = ""
                End Try

                ' An empty local query name is replaced by the name from the request's properties;
                ' without a request it stays empty.
                If QueryDescription.ObjTechName = "" Then
                    If Not Request Is Nothing Then
                        QueryDescription.ObjTechName = Request.Properties.Query
                    End If
                End If

                ' The inner catch turns any exception from QueryText, not only a SystemException,
                ' into an empty text.
                Try
                    Try
                        QueryDescription.ObjText = QueryText
                    Catch ex As Exception
                        QueryDescription.ObjText = ""
                    End Try
                Catch se As SystemException
                    QueryDescription.ObjText = ""
                End Try
                If QueryDescription.ObjText = "" Then
                    If Not Request Is Nothing Then
                        QueryDescription.ObjText = Request.Properties.QueryDescription
                    End If
                End If

            End If

            'in rare cases(for example bex update from version 10 directly to version 50? with an offline saved workbook)
            'the description may not be saved so that we get into troubles at the save dialog
            'use at least the technical name as a text desription
            If QueryDescription.ObjText = "" Then
                QueryDescription.ObjText = QueryDescription.ObjTechName
            End If

            'for a zero query, query and queryview are empty
            If QueryDescription.ObjTechName = "" Then
                Dim genUniIdStr As String = ""
                Try
                    genUniIdStr = GenUniId
                Catch se As SystemException
                    'nothing to do
                End Try

                ' Fallback for when both query and view names are empty. With GenUniId "G1" and
                ' text "Sales", the technical name becomes "Sales"; with an empty text it becomes
                ' "G1". An empty or unreadable GenUniId leaves the technical name empty.
                If genUniIdStr <> "" Then

                    If QueryDescription.ObjText = "" Then
                        QueryDescription.ObjTechName = genUniIdStr

                    Else
                        QueryDescription.ObjTechName = QueryDescription.ObjText
                    End If
                End If
            End If

            'attributes
            Try
                QueryDescription.AttributeKey = InfoCube
            Catch se As SystemException
                QueryDescription.AttributeKey = ""
            End Try

            ' The InfoCube fallback mirrors the query one, and AttributeText then falls back to
            ' the key, so a cube "C1" without a stored text is described as "C1".
            If QueryDescription.AttributeKey = "" Then
                If Not Request Is Nothing Then
                    QueryDescription.AttributeKey = Request.Properties.InfoCube
                End If
            End If

            Try
                QueryDescription.AttributeText = InfoCubeText
            Catch se As SystemException
                QueryDescription.AttributeText = ""
            End Try

            If QueryDescription.AttributeText = "" Then
                QueryDescription.AttributeText = QueryDescription.AttributeKey
            End If
        End Get
    End Property

#End Region


#Region " constructor/ destructor "

    ' Initialize the object with data received from the backend.
    Friend Sub New(ByVal iDataProvider As BExDeSer_DataProvider, ByVal iApplication As BExApplication)
        ' Loads a provider from saved workbook data. The handle is drawn first, so a constructor
        ' that throws later still consumes a number.
        psHandleId = psHandleId + 1
        pHandleId = psHandleId

        pApp = iApplication
        pName = iDataProvider.NAME
        Init()
        ' pResult is created before CreateFromDeSer, which then fills this instance instead of
        ' creating its own.
        pResult = New BExResult(Me)
        ' Passing False starts a loaded provider offline, so RetrieveResultSet does nothing until
        ' a later CreateFromDeSer passes True.
        Me.CreateFromDeSer(iDataProvider, False)
        pChangeLog = New BExChangeLog(Me)

        pInfocubeText = iDataProvider.InfoCubeText

        ' Overrides the flag that CreateFromDeSer derived from ISNOTDIRTY, so a freshly loaded
        ' provider always counts as dirty.
        pIsDirty = True
    End Sub

    ''' <summary>
    ''' Creates a provider from a command parameter and registers it with the backend. Values are
    ''' applied in layers: first everything copied from the provider named in COPY_DP, then
    ''' DATA_PROVIDER_ID (which takes precedence over QUERY) and INFOCUBE from the parameter itself.
    ''' </summary>
    Friend Sub New(ByVal iApplication As BExApplication, ByVal iParameter As BExParameter, ByVal iInfoCube As String, ByVal iQuery As String, Optional ByVal Bool_CopySheet As Boolean = False)
        Dim lResult As String = ""
        Dim lData(0) As Byte

        psHandleId = psHandleId + 1
        pHandleId = psHandleId

        pApp = iApplication

        pName = iParameter("DATA_PROVIDER", 0)

        If iParameter("COPY_DP", 0) <> "" Then
            Dim lDp As BExDataProvider
            ' When the lookup yields Nothing, nothing is copied and the fields keep their
            ' defaults.
            lDp = Application.DataProviders(iParameter("COPY_DP", 0))
            If Not lDp Is Nothing Then
                pAssignmentType = lDp.AssignmentType
                pAssignedView = lDp.View
                pAssignedViewText = lDp.ViewText

                pQuery = lDp.Query
                pQueryText = lDp.QueryText
                pInfocube = lDp.InfoCube
                pInfocubeText = lDp.InfoCubeText
                pGenUniID = lDp.GenUniId

                pProvideResultOffline = lDp.ProvideResultOffline
                pReferenceQueryView = lDp.ReferenceQueryView
                pCellLimit = lDp.CellLimit
            End If
        End If

        ' Example: COPY_DP copies a query assignment, and DATA_PROVIDER_ID "V1" then switches the
        ' type to QueryView with view V1 while the copied query name stays. With neither key
        ' present, the copied type stays.
        If iParameter("DATA_PROVIDER_ID", 0) <> "" Then
            pAssignmentType = BExAssignmentType.QueryView
            pAssignedView = iParameter("DATA_PROVIDER_ID", 0)
        Else
            If iParameter("QUERY", 0) <> "" Then
                pAssignmentType = BExAssignmentType.Query
                pQuery = iParameter("QUERY", 0)
            End If
        End If


        If iParameter("INFOCUBE", 0) <> "" Then pInfocube = iParameter("INFOCUBE", 0)
        ' GENUNIID is taken only when INFOCUBE is present, and then it replaces any copied id even
        ' if GENUNIID itself is empty.
        If iParameter("INFOCUBE", 0) <> "" Then pGenUniID = iParameter("GENUNIID", 0)

        pRequest = New BExRequest(Me)
        pResult = New BExResult(Me)
        pChangeLog = New BExChangeLog(Me)
        pProvideResultOffline = False
        ' These two flags are fixed here and override the copied values. This constructor does not
        ' set pPosition, so it stays at 0.
        pReferenceQueryView = True
        Init()

        ' WORKBOOK_NAME is added to iParameter before it is serialized into the backend command.
        iParameter.Add("WORKBOOK_NAME", pApp.Name)

        ' The backend is skipped only when ANA_DESIGNMODE_OPT is active and no sheet copy is in
        ' progress; in every other case the command is sent.
        If Not BExUtil.isActiveANA_DESIGNMODE_OPT OrElse (BExUtil.isActiveANA_DESIGNMODE_OPT AndAlso Bool_CopySheet = True) Then
            Application.BackendCall(iParameter.ToString, lResult, lData, True)
        End If

        ' The server state is marked changed even when the backend call was skipped.
        pApp.SetServerStateChanged()

        pIsDirty = True
    End Sub

    ' Add the data provider to an existing application.
    Friend Sub New(ByVal iApplication As BExApplication, ByVal iParameter As BExParameter, Optional ByVal Bool_CopySheet As Boolean = False)
        ' Uses the same layering as the previous constructor, but here PROFF, RQV, CELL_LIMIT and
        ' POSITION from the parameter decide the flags, the cell limit and the position,
        ' overriding whatever COPY_DP copied.
        Dim lResult As String = ""
        Dim lData(0) As Byte

        psHandleId = psHandleId + 1
        pHandleId = psHandleId

        pApp = iApplication

        pName = iParameter("DATA_PROVIDER", 0)

        If iParameter("COPY_DP", 0) <> "" Then
            Dim lDp As BExDataProvider
            lDp = Application.DataProviders(iParameter("COPY_DP", 0))
            If Not lDp Is Nothing Then
                pAssignmentType = lDp.AssignmentType
                pAssignedView = lDp.View
                pAssignedViewText = lDp.ViewText
                pQuery = lDp.Query
                pQueryText = lDp.QueryText
                pInfocube = lDp.InfoCube
                pInfocubeText = lDp.InfoCubeText
                pGenUniID = lDp.GenUniId

                pProvideResultOffline = lDp.ProvideResultOffline
                pReferenceQueryView = lDp.ReferenceQueryView
                pCellLimit = lDp.CellLimit
            End If
        End If

        If iParameter("DATA_PROVIDER_ID", 0) <> "" Then
            pAssignmentType = BExAssignmentType.QueryView
            pAssignedView = iParameter("DATA_PROVIDER_ID", 0)
        Else
            If iParameter("QUERY", 0) <> "" Then
                pAssignmentType = BExAssignmentType.Query
                pQuery = iParameter("QUERY", 0)

            End If
        End If

        If iParameter("INFOCUBE", 0) <> "" Then pInfocube = iParameter("INFOCUBE", 0)
        If iParameter("INFOCUBE", 0) <> "" Then pGenUniID = iParameter("GENUNIID", 0)
        pRequest = New BExRequest(Me)
        pResult = New BExResult(Me)
        pChangeLog = New BExChangeLog(Me)

        'result is stored and displayed while the application is opened offline
        If iParameter("PROFF", 0) = "X" Then
            pProvideResultOffline = True
        Else
            pProvideResultOffline = False
        End If
        If iParameter("RQV", 0) = "X" Then
            pReferenceQueryView = True
        Else
            pReferenceQueryView = False
        End If
        ' CELL_LIMIT is read without a presence check, so it replaces the copied limit in every
        ' case.
        pCellLimit = iParameter("CELL_LIMIT", 0)

        If iParameter("POSITION", 0) = "" Then
            ' Without POSITION, the provider takes the application's current provider count, e.g.
            ' 3 when the collection holds three providers at this point. A given POSITION text is
            ' converted to Integer.
            pPosition = pApp.DataProviders.Count
        Else
            pPosition = iParameter("POSITION", 0)
        End If
        Init()

        iParameter.Add("WORKBOOK_NAME", pApp.Name)

        If Not BExUtil.isActiveANA_DESIGNMODE_OPT OrElse (BExUtil.isActiveANA_DESIGNMODE_OPT AndAlso Bool_CopySheet = True) Then
            Application.BackendCall(iParameter.ToString, lResult, lData, True)
        End If

        pApp.SetServerStateChanged()

        pIsDirty = True
    End Sub
#End Region

#Region " public methods "
    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 26
    ''' </summary>
    Public Sub AppendColumns(ByVal iNumber As Integer)

        ' Local grid edits follow one sequence: change the result, mark the server state changed,
        ' raise DataChanged for listeners, then re-render the whole application in standard mode.
        Result.AppendColumns(iNumber)
        pApp.SetServerStateChanged()
        RaiseEvent DataChanged()
        pApp.Render(Nothing, BExApplication.BExRenderMode.Standard, Nothing)

    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 27
    ''' </summary>
    Public Sub AppendRows(ByVal iNumber As Integer)
        If pInvalid Then
            Throw New NullReferenceException
        End If

        Result.AppendRows(iNumber)
        pApp.SetServerStateChanged()
        RaiseEvent DataChanged()
        pApp.Render(Nothing, BExApplication.BExRenderMode.Standard, Nothing)

    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 28
    ''' </summary>
    Public Sub AssignInfoProvider(ByVal iInfoProvider As String, Optional ByVal iBBSParameter As String = "")

        Dim lCmd As String
        Dim lParameter As BExParameter
        Dim lResult As String = ""
        Dim lData(0) As Byte

        ' A provider that is already assigned on an existing server state is reset; anything else
        ' is set from scratch. AssignQuery and AssignView make the same choice. And evaluates both
        ' operands.
        If IsAssigned And pApp.ServerStateExists Then
            lCmd = "RESET_DATA_PROVIDER"
        Else
            lCmd = "SET_DATA_PROVIDER"
        End If
        pGenUniID = ""
        ' The local query is the provider name prefixed with "!", while the backend receives
        ' "<provider>/!<provider>". For "CUBE1", pQuery becomes "!CUBE1" and QUERY is sent as
        ' "CUBE1/!CUBE1". GenUniID is cleared.
        pQuery = "!" & iInfoProvider
        pInfocube = iInfoProvider
        pAssignmentType = BExAssignmentType.InfoProvider

        lParameter = New BExParameter
        lParameter.Add("QUERY", 0, iInfoProvider & "/!" & iInfoProvider)
        lParameter.Add("INFOCUBE", 0, iInfoProvider)
        lParameter.Add("DATA_PROVIDER", 0, pName)
        lParameter.Add("CMD", 0, lCmd)
        lParameter.Add("WORKBOOK_NAME", pApp.Name)

        'insert for bbs integration

        If iBBSParameter <> "" Then
            ' The optional argument is sent as the value of a fixed variable name; an empty string
            ' sends no variable.
            lParameter.Add("VAR_NAME", "8BBS_ID")
            lParameter.Add("VAR_VALUE", iBBSParameter)
        End If


        ' The local fields were updated before this call, so if the backend call fails they still
        ' describe the new assignment.
        Application.BackendCall(lParameter.ToString, lResult, lData, True)

        pApp.SetServerStateChanged()
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 29
    ''' </summary>
    Public Sub AssignQuery(ByVal iQuery As String, ByVal iInfoProvider As String, Optional ByVal iBBSParameter As String = "", Optional ByVal iGenUniId As String = "")
        Dim lCmd As String
        Dim lParameter As BExParameter
        Dim lResult As String = ""
        Dim lData(0) As Byte

        If IsAssigned And pApp.ServerStateExists Then
            lCmd = "RESET_DATA_PROVIDER"
        Else
            lCmd = "SET_DATA_PROVIDER"
        End If
        ' GENUNIID is sent even when empty, and the local id is replaced by the argument, so
        ' omitting it clears a previous id.
        pGenUniID = iGenUniId
        pQuery = iQuery
        pInfocube = iInfoProvider
        pAssignmentType = BExAssignmentType.Query

        lParameter = New BExParameter
        lParameter.Add("QUERY", 0, iQuery)
        lParameter.Add("INFOCUBE", 0, iInfoProvider)
        lParameter.Add("DATA_PROVIDER", 0, pName)
        lParameter.Add("CMD", 0, lCmd)

        lParameter.Add("WORKBOOK_NAME", pApp.Name)
        lParameter.Add("GENUNIID", iGenUniId)

        'insert for bbs integration

        If iBBSParameter <> "" Then
            lParameter.Add("VAR_NAME", "8BBS_ID")
            lParameter.Add("VAR_VALUE", iBBSParameter)
        End If

        Application.BackendCall(lParameter.ToString, lResult, lData, True)

        pApp.SetServerStateChanged()
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 30
    ''' @wbLOCKS IsAssigned 
    ''' </summary>
    Public Sub AssignView(ByVal iViewName As String)
        Dim lCmd As String
        Dim lParameter As BExParameter
        Dim lResult As String = ""
        Dim lData(0) As Byte

        If IsAssigned And pApp.ServerStateExists Then
            lCmd = "RESET_DATA_PROVIDER"
        Else
            lCmd = "SET_DATA_PROVIDER"
        End If

        ' Only the type and the view name change locally. Query, InfoCube and GenUniID keep their
        ' previous values, and ViewText is not updated.
        pAssignmentType = BExAssignmentType.QueryView
        pAssignedView = iViewName

        lParameter = New BExParameter
        lParameter.Add("DATA_PROVIDER_ID", 0, pAssignedView)
        lParameter.Add("DATA_PROVIDER", 0, pName)
        lParameter.Add("CMD", 0, lCmd)

        lParameter.Add("WORKBOOK_NAME", pApp.Name)

        Application.BackendCall(lParameter.ToString, lResult, lData, True)

        pApp.SetServerStateChanged()

    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 31
    ''' @changes the server state
    ''' </summary>
    Public Sub CheckValues()

        ' Validates edited cells with the backend. The method returns without touching the change
        ' log when there is no server state, the variables are not yet submitted, or no change is
        ' pending. Otherwise the log is cleared at the end whether or not a VALUE_CHECK call was
        ' made.
        Dim lParameter As BExParameter
        Dim lResult As String = ""
        Dim lData(1) As Byte

        If pInvalid Then
            Throw New NullReferenceException
        End If
        If Not Application.ServerStateExists Then
            Exit Sub
        End If

        lParameter = New BExParameter(True)
        ' The current thread culture's decimal separator and short date pattern travel with the
        ' values, e.g. "," and "dd.MM.yyyy" under a German culture.
        lParameter.Add("DECIMAL_SEPARATOR", Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        lParameter.Add("DATE_MASK", Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)

        If Not Application.VariableContainer.Submitted Then
            Exit Sub
        End If

        If ChangeLog Is Nothing OrElse Not ChangeLog.PendingChange Then
            Exit Sub
        End If

        Dim lChange As BExChange
        Dim lEnumerator As IEnumerator = ChangeLog.GetEnumerator

        If lEnumerator IsNot Nothing Then
            Dim lNewValue As String
            Dim lOldValue As String
            Dim lOk As Boolean = False

            While lEnumerator.MoveNext
                lChange = CType(lEnumerator.Current, BExChange)
                ' Changes without a value are skipped. Each remaining value becomes an indexed
                ' entry keyed by column: a change in column 3, row 5 with "12,5" is added as
                ' VALUE_3 at index 5.
                If Not lChange Is Nothing AndAlso Not lChange.Value Is Nothing Then
                    lNewValue = lChange.ValueString
                    lOldValue = lChange.OldValue.ToString

                    lParameter.Add("VALUE_" & lChange.Column, lChange.Row, lNewValue)

                    lOk = True
                End If
            End While
            ' Subscribers may append lines and set lOk. The check is sent if any value was
            ' collected or the request state is marked invalid.
            RaiseEvent CollectNewLines(lOk, lParameter)

            If lOk Or Request.State.Invalid Then
                lParameter.Add("CMD", "VALUE_CHECK")
                lParameter.Add("DATA_PROVIDER", pName)
                lParameter.Add("REFRESH_DATA", "X")
                lParameter.Add("WORKBOOK_NAME", Application.Name)
                Dim lStr As String = ""
                Try
                    ' If serialization runs out of memory, a warning is queued and the method
                    ' returns before ChangeLog.Clear, so the pending changes are kept.
                    lStr = lParameter.ToString
                Catch e As BExParameter.BExParameterOutOfMemoryException

                    'Report the crash in a Message
                    Application.Messages.AddRenderMessage(BExAPITexts.ClientOutOfMemory, BExMessage.MessageType.Warning, "BExApplication.SerializeApplication", "125", "RSR_EXCEL_RUNTIME", False, "", "", "", "")

                    Return
                End Try
                Application.BackendCall(lStr, lResult, lData, False)

                pApp.SetServerStateChanged()
                pApp.FrontendUpdate(False, True, Nothing)
            End If
        End If

        ChangeLog.Clear(False)

        pApp.SetServerStateChanged()
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 32
    ''' </summary>
    Public Sub Clear()
        ' Drops the request, the result and the identifying fields without contacting the backend
        ' or changing the assignment type. IsAssigned then reports False, and code that reads
        ' Request or Result must cope with Nothing.
        pRequest = Nothing
        pResult = Nothing
        pInfocube = Nothing
        pQuery = Nothing
        pGenUniID = Nothing
        pInfocubeText = Nothing

    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 33
    ''' </summary>
    Public Function CreateCopy(ByVal iName As String, Optional ByVal Bool_CopySheet As Boolean = False) As BExDataProvider

        ' Names must be unique: an existing provider called iName raises an exception before any
        ' command is built.
        If Application.DataProviders(iName) IsNot Nothing Then
            Throw New Exception("DataProvider " & iName & " already exists!")
        End If

        Dim iParam As New BExParameter

        With iParam
            .Add("CMD", "SET_DATA_PROVIDER")
            .Add("DATA_PROVIDER", iName)
            ' COPY_DP names this provider, so the new one starts from its assignment and texts.
            ' POSITION, PROFF, RQV, CELL_LIMIT and DATA_PROVIDER_ID are sent explicitly alongside
            ' it.
            .Add("COPY_DP", Name)
            .Add("POSITION", Position)

            If pProvideResultOffline = True Then
                .Add("PROFF", "X")
            Else
                .Add("PROFF", "")
            End If

            If pReferenceQueryView = True Then
                .Add("RQV", "X")
            Else
                .Add("RQV", "")
            End If

            If CellLimit <> "" Then
                .Add("CELL_LIMIT", CellLimit)
            End If

            If View <> "" Then
                .Add("DATA_PROVIDER_ID", View)
            End If

        End With

        ' Bool_CopySheet is passed unchanged to SetDataProvider.
        Application.DataProviders.SetDataProvider(iParam, Bool_CopySheet)

        pApp.SetServerStateChanged()
        Dim lDp As BExDataProvider = Nothing
        Dim lDpChangedList As New ArrayList()
        lDp = Application.DataProviders(iName)
        lDpChangedList.Add(lDp)
        ' Only the new provider is handed to FrontendUpdate, and the return value is looked up
        ' again by name.
        Me.Application.FrontendUpdate(False, False, lDpChangedList)
        CreateCopy = Me.Application.DataProviders(iName)
    End Function

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 34
    ''' @interopsignature  [helpstring ("method delete1")] HRESULT Delete();
    ''' </summary>
    Public Sub Delete()
        Dim lParameter As BExParameter
        Dim lResult As String
        Dim lData(1) As Byte

        If pInvalid Then
            Throw New NullReferenceException
        End If

        ' The backend is told to remove the provider only while it is online; an offline provider
        ' is removed locally only.
        If Online = True Then
            lResult = ""
            ReDim lData(1)

            lParameter = New BExParameter
            lParameter.Add("QUERY", 0, Query)
            lParameter.Add("INFOCUBE", 0, InfoCube)
            lParameter.Add("DATA_PROVIDER", 0, pName)
            lParameter.Add("WORKBOOK_NAME", pApp.Name)
            lParameter.Add("CMD", "REMOVE_DATA_PROVIDER")
            Application.BackendCall(lParameter.ToString, lResult, lData, pApp.TransferConfirmed)
        End If


        ' Order matters here. Remove handlers run while the provider is still valid; then the
        ' guard flag is set, and Dispose detaches the handlers and drops pApp, pRequest and
        ' pResult. Afterwards the guarded members throw NullReferenceException.
        RaiseEvent Remove(Me)
        pInfocube = Nothing
        pQuery = Nothing
        pGenUniID = Nothing
        pInvalid = True
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 35
    ''' @realname  GetCellByXY
    ''' </summary>
    Public Function GetCellDataFromXY(ByVal iMemberX As String, ByVal iMemberY As String) As Object
        If pInvalid Then
            Throw New NullReferenceException
        End If

        ' Formattable requests are resolved against the structure members; otherwise the grid
        ' looks the cell up by the two member names.
        If Request.IsFormattable Then
            Dim lDataRowX As Integer
            Dim lDataColumnY As Integer
            Dim lGridColumnX As Integer
            Dim lGridRowY As Integer
            Dim lOffsetX As Integer
            Dim lOffsetY As Integer
            Dim lHidden As New Collection
            Dim lMember As BExMember
            Dim lStructureMember As BExMember

            If iMemberX <> "" Then
                ' For each visible row structure member, counts the column structure members that
                ' are not visible and sit before iMemberX's position. Element UIDs of hidden row
                ' members are gathered in lHidden.
                For Each lMember In pRequest.Dimensions.StructureRows.Members
                    If lMember.Visiblity = BExMember.BExVisibility.Visible Then
                        lOffsetX = 0
                        For Each lStructureMember In pRequest.Dimensions.StructureColumns.Members
                            If Not lStructureMember.Visiblity = BExMember.BExVisibility.Visible Then
                                If lStructureMember.Position < pRequest.Dimensions(pRequest.Dimensions.StructureColumns.InfoObject).Members(iMemberX).Position Then
                                    lOffsetX += 1
                                End If
                            End If
                        Next

                    Else
                        If Not lHidden.Contains(lMember.ElementUID) Then
                            lHidden.Add(lMember.ElementUID)
                        End If
                    End If
                Next lMember
            End If

            ' Which names are given decides the case. Only Y returns the text of that row
            ' structure member, only X returns the text of that column structure member, and both
            ' are looked up in the grid. Neither reaches Data(0, 0), because row 1 and column 1
            ' are each reduced by one.
            If iMemberX = "" And iMemberY <> "" Then
                Return pRequest.Dimensions(pRequest.Dimensions.StructureRows.InfoObject).Members(iMemberY).Text
            ElseIf iMemberY = "" And iMemberX <> "" Then
                Return pRequest.Dimensions(pRequest.Dimensions.StructureColumns.InfoObject).Members(iMemberX).Text

            ElseIf iMemberY = "" And iMemberX = "" Then
                lDataRowX = 1
                lDataColumnY = 1
            Else
                Return pResult.Grid.GetCellData(iMemberX, iMemberY)
            End If

            Return pResult.Grid.Data(lDataRowX - 1, lDataColumnY - 1)

        Else
            Return pResult.Grid.GetCellData(iMemberX, iMemberY)
        End If
    End Function

    Public Function GetCellDataFromXYPlanning(ByVal iMemberX As String, ByVal iMemberY As String) As Boolean
        ' Planning variant: the grid answers directly with a Boolean, without the formattable
        ' handling.
        Return pResult.Grid.GetCellDataPlanning(iMemberX, iMemberY)
    End Function

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 36
    ''' </summary>
    Public Function GetCellComments() As String
        Dim lResult As String = ""
        Dim lData(1) As Byte
        Dim lParameter As New BExParameter

        ' The command goes under the APPLICATION key rather than CMD, and the reply string is
        ' returned unchanged.
        lParameter.Add("APPLICATION", "GET_CELL_COMMENTS")
        lParameter.Add("WORKBOOK_NAME", Application.Name)
        lParameter.Add("DATA_PROVIDER", Name)
        Application.BackendCall(lParameter.ToString, lResult, lData, Application.TransferConfirmed)
        Return lResult
    End Function

#End Region

    Private Sub Init()
        ' Called by each constructor. The handler is attached to a shared connection event, and
        ' Dispose removes the same handler.
        AddHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, AddressOf MainConnectionChanged

    End Sub
    Public Sub Dispose()
        ' Detaches the connection handler added by Init and the three application handlers bound
        ' through WithEvents, then drops pApp, pRequest and pResult. After this, members that use
        ' pApp, Request or Result without a guard must not be called.
        RemoveHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, AddressOf MainConnectionChanged

        RemoveHandler pApp.ProcessCmd, AddressOf ProcessCmd
        RemoveHandler pApp.NewResultSet, AddressOf BExApplication_NewResultSet
        RemoveHandler pApp.TransferValuesToBuffer, AddressOf TransferValuesToBuffer

        pApp = Nothing
        pRequest = Nothing
        pResult = Nothing
    End Sub

#Region " interface BExDataProvider "
    ''' <summary>
    ''' Same edit sequence as AppendColumns, inserting iNumber columns at iPos.
    ''' </summary>
    Public Sub InsertColumns(ByVal iPos As Integer, ByVal iNumber As Integer)

        If pInvalid Then
            Throw New NullReferenceException
        End If

        Result.InsertColumns(iPos, iNumber)
        pApp.SetServerStateChanged()
        RaiseEvent DataChanged()
        pApp.Render(Nothing, BExApplication.BExRenderMode.Standard, Nothing)

    End Sub

    ''' <summary>
    ''' Mirrors InsertColumns for rows.
    ''' </summary>
    Public Sub InsertRows(ByVal iPos As Integer, ByVal iNumber As Integer)

        If pInvalid Then
            Throw New NullReferenceException
        End If
        Result.InsertRows(iPos, iNumber)
        pApp.SetServerStateChanged()

        RaiseEvent DataChanged()

        pApp.Render(Nothing, BExApplication.BExRenderMode.Standard, Nothing)

    End Sub

#End Region

#Region " private methods"

    ' The method is called when EventMainConnectionChanged is fired.
    Private Sub MainConnectionChanged(ByVal iArgs As BExCommunicationEventArgs)
        ' Any change of the main connection marks this provider offline; only CreateFromDeSer with
        ' iOnline True brings it back online.
        pOnline = False
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 37
    ''' </summary>
    Public Sub Refresh()

        ' With single data provider refresh available, the application refreshes a list holding
        ' only this provider. Otherwise the provider's definition is serialized to XML and resent
        ' with SET_DATA_PROVIDER. That path is allowed only while offline and with an existing
        ' server state; any other state throws.
        If BExUtil.isActiveANA_SINGLEDPREFR_NEW AndAlso Application.Properties.SupportSingleDataProviderRefresh Then
            Dim list As New ArrayList
            list.Add(Me)
            Application.Refresh(True, False, False, list, True, True)

        Else

            Dim lCmd As String
            Dim lParameter As BExParameter
            Dim lDeSer As BExDeSer_DataProvider
            Dim lMemory As System.IO.MemoryStream
            Dim lWriter As XmlTextWriter
            Dim lXmlSerial As XmlSerializer
            Dim lReader As StreamReader
            Dim lQuery As String
            Dim lResult As String = ""
            Dim lData(0) As Byte

            If Online Then Throw New System.Exception("Invalid Call 1")
            If Not Application.ServerStateExists Then Throw New System.Exception("Invalid Call 2")

            lCmd = "SET_DATA_PROVIDER"

            lParameter = New BExParameter

            ' iWithResult False keeps the result grid out of the XML. iServerInit True lets the
            ' reference-view flag decide what the request sends.
            lDeSer = Serialize(False, True)
            lMemory = New System.IO.MemoryStream

            ' The definition is written as UTF-16 into memory, rewound to the start, and read back
            ' with the same encoding into one string.
            lWriter = New XmlTextWriter(lMemory, System.Text.Encoding.Unicode)
            lXmlSerial = New XmlSerializer(lDeSer.GetType())
            lXmlSerial.Serialize(lWriter, lDeSer)

            lMemory.Seek(0, SeekOrigin.Begin)
            lReader = New StreamReader(lMemory, System.Text.Encoding.Unicode)
            lQuery = lReader.ReadToEnd


            lParameter.Add("QUERRY_VIEW_DEFINITION", 0, lQuery)
            lParameter.Add("CMD", 0, lCmd)
            'insert for performance
            lParameter.Add("WORKBOOK_NAME", pApp.Name)
            lParameter.Add("DATA_PROVIDER", 0, pName)

            Application.BackendCall(lParameter.ToString, lResult, lData, True)
            pApp.SetServerStateChanged()
        End If
    End Sub


    ' The method retrieves the result set when a new result set is available for this data provider.
    Private Sub BExApplication_NewResultSet(ByVal iDataProviders As ArrayList) Handles pApp.NewResultSet
        ' A missing or empty list means every provider fetches; otherwise only the listed
        ' providers do.
        If iDataProviders Is Nothing OrElse iDataProviders.Count = 0 OrElse iDataProviders.Contains(Me) Then
            RetrieveResultSet()
        End If

    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 38
    ''' </summary>
    Public Sub RetrieveResultSet()
        ' Fetches only while online and dirty. ANA_USE_SIDGRID chooses RetrieveResultSetS over
        ' RetrieveResultSetO.
        If Not Online Then
            Exit Sub
        End If

        If Not pIsDirty Then
            Exit Sub
        End If

        If (BExUtil.isActiveANA_USE_SIDGRID) Then
            Me.RetrieveResultSetS()
        Else
            Me.RetrieveResultSetO()
        End If
    End Sub

    '''<exclude/>
    Friend Sub RetrieveResultSetMass(ByRef iResult As BExDeSer_ResultABAPS)
        ' Fills the result from data the caller has already fetched. Any failure is wrapped, and
        ' DataChanged is raised even when Result is Nothing.
        Try
            If Not Result Is Nothing Then
                ' Retrieve the result set.
                Result.CreateFromDeSerAbapS(iResult)
            End If
        Catch e As Exception
            Throw New System.Exception("CriticlaProgramError", e)
        End Try

        RaiseEvent DataChanged()

    End Sub


    ' The method retrieves the result set (Version 3).
    Private Sub RetrieveResultSetS()
        ' Nothing happens unless Application.Synchronize returns True. With ANA_USE_SIDGRIDWBUF
        ' active, a delta table is requested and applied to the buffer; otherwise the buffer is
        ' updated as a whole.
        Dim lResult As New BExDeSer_ResultABAPS
        Dim lDeltaRequested As Boolean
        Dim lDelta As RRS_NET_S_DELTATable = Nothing
        Dim lMessages As New BICS_PROV_T_MESSAGE
        If Application.Synchronize Then
            lDeltaRequested = (BExUtil.isActiveANA_USE_SIDGRIDWBUF)

            If lDeltaRequested Then
                lDelta = New RRS_NET_S_DELTATable
            End If

            Try
                ' Retrieve the result set.
                CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET_S(Application.Name, _
                                                                         Name, _
                                                                         lDeltaRequested, _
                                                                         lResult.MaxX, _
                                                                         lResult.MaxY, _
                                                                         lResult.Editable, _
                                                                         lResult.GridCHA, _
                                                                         lResult.GridCHAVL, _
                                                                         lResult.Griddata, _
                                                                         lResult.GridError, _
                                                                         lResult.GridFormat, _
                                                                         lResult.Ranges, _
                                                                         lResult.Symbols, _
                                                                         lResult.Text, _
                                                                         lResult.TextElements, _
                                                                         lDelta, _
                                                                         lMessages, _
                                                                         BExApplication.StatisticInfo)
                ' Records the bytes moved by the call in the application's statistics under this
                ' RFC name.
                BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.BytesTransferred, _
                                                 BExApplication.BExStatisticHandleType.NetConnector, CDec(0), _
                                                 BExApplication.BExStatisticHandle.RSR_NET_RESULTSET_GET_S.ToString, _
                                                 2, CommunicationFactory.SAPConnection.BytesTransferred)

                If lDeltaRequested Then
                    BExBuffer.UpdateFromDP(lDelta)
                Else
                    BExBuffer.Update()
                End If

                ' The buffer and result updates run inside the same Try, so their failures are
                ' also wrapped by the catches below.
                If Not Result Is Nothing Then
                    ' Retrieve the result set.
                    Result.CreateFromDeSerAbapS(lResult)
                End If


            Catch ex As BExRfcException
                ' RFC failures become a BExConnectionLostException that carries lMessages.
                Throw New BExApplication.BExConnectionLostException(ex, lMessages)

            Catch ex As OutOfMemoryException
                ' Running out of memory is traced and then reported like a lost connection, with a
                ' single message of type "A" built from a fixed text.
                Trace.WriteLine("BExDataProvider.NewResultSet: " & ex.Message)
                Trace.WriteLine(ex.StackTrace)
                Trace.Flush()

                'Create a new BICS_PROV_Message and wrap it in a BExConnectionLostException

                Dim lBex_PROV_Msg As New BICS_PROV_MESSAGE
                lBex_PROV_Msg.Msgid = "RSR_EXCEL_RUNTIME_DE"
                lBex_PROV_Msg.Msgno = "009"
                lBex_PROV_Msg.Text = BExAPITexts.ClientOutOfMemory
                lBex_PROV_Msg.Msgty = "A"
                lMessages = New BICS_PROV_T_MESSAGE
                lMessages.Add(lBex_PROV_Msg)
                Throw New BExApplication.BExConnectionLostException(New BExRfcException(BExAPITexts.ClientOutOfMemory), lMessages)

            Catch e As Exception
                ' Any other exception is wrapped with the inner exception preserved. DataChanged
                ' below is raised only when no exception occurred.
                Throw New System.Exception("CriticlaProgramError", e)

            End Try

            RaiseEvent DataChanged()

        End If
    End Sub


    ' Call NewResultSet for this data provider.
    Private Sub RetrieveResultSetO()
        ' Counterpart of RetrieveResultSetS with the same Synchronize gate and the same exception
        ' mapping, but without a delta request or a buffer update.
        Dim lResult As New BExDeSer_ResultABAP
        Dim lMessages As New BICS_PROV_T_MESSAGE
        If Application.Synchronize Then
            Try
                ' Retrieve the result set.
                CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET(Application.Name, _
                                                                       Name, _
                                                                       lResult.MaxX, _
                                                                       lResult.MaxY, _
                                                                       lResult.Editable, _
                                                                       lResult.Grid, _
                                                                       lResult.Ranges, _
                                                                       lResult.Symbols, _
                                                                       lResult.Text, _
                                                                       lResult.TextElements, _
                                                                       lMessages, _
                                                                       BExApplication.StatisticInfo)
                BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.BytesTransferred, _
                                                 BExApplication.BExStatisticHandleType.NetConnector, CDec(0), _
                                                 BExApplication.BExStatisticHandle.RSR_NET_RESULTSET_GET.ToString, _
                                                 1, CommunicationFactory.SAPConnection.BytesTransferred)

                If Not Result Is Nothing Then
                    ' Retrieve the result set.
                    Result.CreateFromDeSerAbap(lResult)
                End If


            Catch ex As BExRfcException
                Throw New BExApplication.BExConnectionLostException(ex, lMessages)

            Catch ex As OutOfMemoryException
                Trace.WriteLine("BExDataProvider.NewResultSet: " & ex.Message)
                Trace.WriteLine(ex.StackTrace)
                Trace.Flush()

                'Create a new BICS_PROV_Message and wrap it in a BExConnectionLostException

                Dim lBex_PROV_Msg As New BICS_PROV_MESSAGE
                lBex_PROV_Msg.Msgid = "RSR_EXCEL_RUNTIME_DE"
                lBex_PROV_Msg.Msgno = "009"
                lBex_PROV_Msg.Text = BExAPITexts.ClientOutOfMemory
                lBex_PROV_Msg.Msgty = "A"
                lMessages = New BICS_PROV_T_MESSAGE
                lMessages.Add(lBex_PROV_Msg)
                Throw New BExApplication.BExConnectionLostException(New BExRfcException(BExAPITexts.ClientOutOfMemory), lMessages)

            Catch e As Exception
                Throw New System.Exception("CriticlaProgramError", e)

            End Try

            RaiseEvent DataChanged()
        End If
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 43
    ''' </summary>
    Public Sub ResetDataprovider(ByVal iQueryDescription As OSObjectInformation, Optional ByVal iCellLimit As Integer = -1, Optional ByVal iCellLimitText As String = "")
        ' Dispatches on the object type. Views go to the view overload; info providers and queries
        ' go to the query overload. Afterwards the descriptive texts from iQueryDescription
        ' replace the technical-name defaults that those overloads set.
        Dim lQueryName As String = Nothing
        If pInvalid Then
            Throw New NullReferenceException
        End If
        If iQueryDescription.ObjType = BExObjectType.QueryView Then
            ResetDataprovider(iQueryDescription.ObjTechName, iCellLimit, iCellLimitText)
            ViewText = iQueryDescription.ObjText
        Else
            If iQueryDescription.ObjType = BExObjectType.InfoProvider Then
                Dim lPreFix As String = ""

                If iQueryDescription.SubObjType = BExObjectType.Infoset Then
                    ' Info providers are addressed through a prefixed name: an infoset "IS1"
                    ' becomes "!!IIS1", and any other subtype, e.g. "CUBE1", becomes "!!ACUBE1".
                    lPreFix = "!!I" & iQueryDescription.ObjTechName
                Else
                    lPreFix = "!!A" & iQueryDescription.ObjTechName
                End If

                lQueryName = lPreFix
            Else

                lQueryName = iQueryDescription.ObjTechName
            End If
            ' A missing name clears the local state first; the reset is still issued with that
            ' name.
            If lQueryName Is Nothing Then
                Me.Clear()
            End If
            ResetDataprovider(lQueryName, iQueryDescription.AttributeKey, iCellLimit, iCellLimitText)
            QueryText = iQueryDescription.ObjText
        End If

        ' Runs for every object type, after either overload has set its defaults.
        InfoCubeText = iQueryDescription.AttributeText
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 44
    ''' </summary>
    Public Sub ResetDataprovider(ByVal iViewName As String, Optional ByVal iCellLimit As Integer = -1, Optional ByVal iCellLimitText As String = "")
        ' Assigns a view and always submits RESET_DATA_PROVIDER through Application.Process,
        ' online or not. The view text defaults to the view name until a caller sets ViewText.
        Dim lParameter As New BExParameter

        If pInvalid Then
            Throw New NullReferenceException
        End If

        pAssignmentType = BExAssignmentType.QueryView
        pGenUniID = Nothing
        pAssignedView = iViewName
        pAssignedViewText = pAssignedView

        lParameter.Add("DATA_PROVIDER_ID", iViewName)
        lParameter.Add("DATA_PROVIDER", Name)
        lParameter.Add("CMD", "RESET_DATA_PROVIDER")
        lParameter.Add("WORKBOOK_NAME", Application.Name)
        lParameter.Add("POSITION", Position)

        'attention: following strategie copied from parameter.vb, is looks like that at every place where
        'the rqv flag is interpreted this strategy is chosen
        Dim lStr As String = CStr(IIf(pReferenceQueryView, "X", ""))
        ' Flags go out as "X" for True and as an empty string for False.
        lParameter.Add("RQV", lStr)

        lStr = CStr(IIf(pProvideResultOffline, "X", ""))
        lParameter.Add("PROFF", lStr)

        ' -1 means no numeric limit. A numeric limit takes precedence over the text form, and with
        ' neither no CELL_LIMIT is sent; for example ("V1", 5000, "10") sends 5000.
        If iCellLimit <> -1 Then
            lParameter.Add("CELL_LIMIT", iCellLimit)
        ElseIf iCellLimitText <> "" Then
            lParameter.Add("CELL_LIMIT", iCellLimitText)
        End If

        Application.Process(lParameter)

        Application.SetServerStateChanged()
    End Sub

    ''' <summary>
    ''' @realname ResetDataprovider
    ''' @sort 45
    ''' @appname Microsoft Office Excel
    ''' </summary>
    Public Sub ResetDataprovider(ByVal iQuery As String, ByVal iInfoCube As String, Optional ByVal iCellLimit As Integer = -1, Optional ByVal iCellLimitText As String = "")
        ' Assigns a query and an InfoCube, with both texts defaulting to their technical names.
        ' Unlike the view overload, the command is processed only while online, but the server
        ' state is marked changed in every case.
        Dim lParameter As New BExParameter

        If pInvalid Then
            Throw New NullReferenceException
        End If

        pAssignmentType = BExAssignmentType.Query
        ' Every reset clears GenUniID, so the reset query carries no id.
        pGenUniID = Nothing
        pInfocube = iInfoCube
        pInfocubeText = pInfocube
        pQuery = iQuery
        pQueryText = pQuery

        lParameter.Add("QUERY", pQuery)
        lParameter.Add("INFOCUBE", pInfocube)
        lParameter.Add("DATA_PROVIDER", Name)
        lParameter.Add("CMD", "RESET_DATA_PROVIDER")
        lParameter.Add("WORKBOOK_NAME", Application.Name)
        lParameter.Add("POSITION", Position)

        'attention: following strategie copied from parameter.vb, is looks like that at every place where
        'the rqv flag is interpreted this strategy is chosen
        Dim lStr As String = CStr(IIf(pReferenceQueryView, "X", ""))
        lParameter.Add("RQV", lStr)

        lStr = CStr(IIf(pProvideResultOffline, "X", ""))
        lParameter.Add("PROFF", lStr)
        If iCellLimit <> -1 Then
            lParameter.Add("CELL_LIMIT", iCellLimit)
        ElseIf iCellLimitText <> "" Then
            lParameter.Add("CELL_LIMIT", iCellLimitText)
        End If

        If Online Then Application.Process(lParameter)

        Application.SetServerStateChanged()
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 46
    ''' @changes the server state
    ''' </summary>
    Public Sub SaveView(ByVal iName As String, ByVal iText As String, ByVal iOverride As Boolean, ByVal iBookmark As Boolean)
        ' Sends a SAVE command for this provider under iName and iText. OVERWRITE and PROFF go out
        ' as "X" or empty, and BOOKMARK is sent only when requested; no local field changes.
        Dim lParameter As New BExParameter

        If pInvalid Then
            Throw New NullReferenceException
        End If
        lParameter.Add("TECH_NAME", iName)
        lParameter.Add("DESCRIPTION", iText)
        lParameter.Add("DATA_PROVIDER", Name)
        lParameter.Add("CMD", "SAVE")
        lParameter.Add("WORKBOOK_NAME", Application.Name)


        Dim lStr As String = CStr(IIf(iOverride, "X", ""))
        lParameter.Add("OVERWRITE", lStr)
        lStr = CStr(IIf(pProvideResultOffline, "X", ""))
        lParameter.Add("PROFF", lStr)
        If iBookmark Then
            lParameter.Add("BOOKMARK", "X")
        End If

        Application.Process(lParameter)
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 47
    ''' </summary>
    Public Sub SetProvideResultOffline(ByVal iFlag As Boolean)
        Dim lParameter As New BExParameter

        ' The local flag changes only after Process returns. Any failure is rethrown wrapped and
        ' leaves the old flag in place.
        Try
            Dim lStr As String = CStr(IIf(iFlag, "X", ""))
            lParameter.Add("CMD", "SET_PROVIDE_RESULT_OFFLINE")
            lParameter.Add("DATA_PROVIDER", Name)
            lParameter.Add("PROFF", lStr)
            lParameter.Add("WORKBOOK_NAME", Application.Name)
            Application.Process(lParameter)
            pProvideResultOffline = iFlag

        Catch e As Exception
            Throw New System.Exception("CriticlaProgramError", e)
        End Try
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 48
    ''' </summary>
    Public Sub SetReferenceQueryView(ByVal iFlag As Boolean)
        ' Same pattern as SetProvideResultOffline, but exceptions from Process propagate
        ' unwrapped; the local flag is likewise updated only on success.
        Dim lParameter As New BExParameter

        Dim lStr As String = CStr(IIf(iFlag, "X", ""))
        lParameter.Add("CMD", "SET_REFERENCE_VIEW")
        lParameter.Add("DATA_PROVIDER", Name)
        lParameter.Add("RQV", lStr)
        lParameter.Add("WORKBOOK_NAME", Application.Name)
        Application.Process(lParameter)
        pReferenceQueryView = iFlag
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 49
    ''' </summary>
    Public Sub SetCellLimit(ByVal iNumber As String)
        ' Changes only the local limit, which reaches the backend through Serialize and
        ' CreateCopy, not through this call.
        pCellLimit = iNumber
    End Sub

    ''' <summary>
    ''' @appname Microsoft Office Excel
    ''' @sort 50
    ''' </summary>
    Public Sub CollectItemProperties(ByRef iParameter As BExParameter)
        RaiseEvent CollectProperties(iParameter, Me)
    End Sub

#End Region

#Region " serialize "

    ' Initialize the object with deserialized data.
    Friend Sub CreateFromDeSer(ByRef iDeSer As BExDeSer_DataProvider, ByVal iOnline As Boolean)
        ' Rebuilds the provider from saved data, replacing the request, identifiers, assignment
        ' and flags; an existing result object is reused.
        If pInvalid Then
            Throw New NullReferenceException
        End If

        pName = iDeSer.NAME

        ' A flag is True only for "X"; any other value, including empty, gives False.
        pProvideResultOffline = IIf(iDeSer.ProvideResultOffline = "X", True, False)
        pReferenceQueryView = IIf(iDeSer.ReferenceQueryView = "X", True, False)
        ' request not only used in buffered  mode (sometimes we need dummy request_ids in case they are not send)
        pRequest = New BExRequest(Me)
        pRequest.CreateFromDeSer(iDeSer.Request)

        pInfocube = iDeSer.InfoCube
        pQuery = iDeSer.QueryCompID
        pGenUniID = iDeSer.GenUniID

        ' A non-empty view id restores a QueryView assignment. Otherwise the type becomes Query
        ' and the view fields are cleared, so an InfoProvider assignment comes back as Query.
        If iDeSer.QueryViewID <> "" Then
            pAssignmentType = BExAssignmentType.QueryView
            pAssignedView = iDeSer.QueryViewID
            pAssignedViewText = iDeSer.QueryViewText
        Else
            pAssignmentType = BExAssignmentType.Query
            pAssignedView = Nothing
            pAssignedViewText = Nothing
        End If

        ' A missing position keeps the current one and is also written back into iDeSer, which is
        ' passed by reference.
        If iDeSer.Position Is Nothing Then iDeSer.Position = pPosition

        pPosition = iDeSer.Position

        ' Empty cube or query names in the saved data are taken from the properties of the request
        ' just built.
        If String.IsNullOrEmpty(pInfocube) Then pInfocube = pRequest.Properties.InfoCube
        If String.IsNullOrEmpty(pQuery) Then pQuery = pRequest.Properties.Query

        ' A missing cell limit keeps the current value.
        If Not iDeSer.CellLimit Is Nothing Then
            pCellLimit = iDeSer.CellLimit
        End If

        If pResult Is Nothing Then
            pResult = New BExResult(Me)
        End If
        pResult.CreateFromDeSer(iDeSer.Result)
        pInfocubeText = iDeSer.InfoCubeText

        ' The provider is dirty unless the saved request state carries ISNOTDIRTY "X"; a dirty
        ' state raises DataChanged right away.
        pIsDirty = IIf(iDeSer.Request.STATE.ISNOTDIRTY = "X", False, True)

        If pIsDirty Then
            RaiseEvent DataChanged()
        End If

        pOnline = iOnline

        'BICS
        If iDeSer.VariableContainer.CONTAINER_HANDLE IsNot Nothing Then
            ' Without a container handle, the previous provider-level container is kept, and
            ' VariableContainer may keep returning it.
            pVariableContainer = New com.sap.bi.et.analyzer.api.variables.BExVariables(iDeSer.VariableContainer, Application)
        End If

    End Sub

    ' Serialize this object.
    Friend Function Serialize(ByVal iWithResult As Boolean, ByVal iServerInit As Boolean) As BExDeSer_DataProvider
        Dim lDeSer As New BExDeSer_DataProvider

        lDeSer.NAME = Name
        If Not Request Is Nothing Then
            ' "reference view" is set and the connection is to be established
            Dim lSendCurrent As Boolean = iServerInit And pReferenceQueryView
            lDeSer.Request = Request.Serialize(lSendCurrent, iWithResult)
        End If
        ' The guarded getters are used here, so serializing a deleted provider throws
        ' NullReferenceException.
        lDeSer.QueryCompID = Query
        lDeSer.InfoCube = InfoCube
        lDeSer.GenUniID = GenUniId
        lDeSer.QueryViewID = View
        lDeSer.QueryViewText = ViewText
        lDeSer.Position = pPosition
        If pProvideResultOffline Then
            lDeSer.ProvideResultOffline = "X"
        Else
            lDeSer.ProvideResultOffline = ""
        End If
        If pReferenceQueryView Then
            lDeSer.ReferenceQueryView = "X"
        Else
            lDeSer.ReferenceQueryView = ""
        End If
        ' An empty limit is left out so the saved data keeps its default.
        If (pCellLimit <> "") Then lDeSer.CellLimit = pCellLimit

        ' The result grid is embedded only when a result exists, PROFF is on and the caller asked
        ' for it; Refresh passes False here.
        If (Not Result Is Nothing) AndAlso pProvideResultOffline AndAlso iWithResult Then
            lDeSer.Result = Result.Serialize()
        End If
        Return lDeSer
    End Function

    ' Calculate cell values.
    Private Sub CalculateValues(ByVal iParameter As BExParameter)
        ' Sends each logged change as a VALUE_<column> entry at its row index on iParameter,
        ' creating the parameter when the caller passed Nothing and at least one change exists.
        ' The caller supplies the command keys. The backend is called only if a change was added,
        ' but the log is cleared and the server state marked either way.
        Dim lResult As String = ""
        Dim lData(1) As Byte
        Dim lChange As BExChange
        Dim lNewValue As String
        Dim lOldValue As String
        If pInvalid Then
            Throw New NullReferenceException
        End If

        Dim lEnumerator As IEnumerator = ChangeLog.GetEnumerator

        If lEnumerator IsNot Nothing Then
            Dim lSubmitted As Boolean = False

            While lEnumerator.MoveNext
                If iParameter Is Nothing Then
                    iParameter = New BExParameter

                End If
                lChange = CType(lEnumerator.Current, BExChange)
                lNewValue = lChange.Value
                lOldValue = lChange.OldValue

                iParameter.Add("VALUE_" & lChange.Column, lChange.Row, lNewValue)
                lSubmitted = True

                ' Each submitted change is traced with its new value, old value, column and row.
                Trace.WriteLine("Submit values = " & lNewValue & " " & lOldValue & " " & lChange.Column & " " & lChange.Row)

            End While
            If lSubmitted Then
                Application.BackendCall(iParameter.ToString, lResult, lData, True)
            End If
        End If

        ChangeLog.Clear(False)

        pApp.SetServerStateChanged()
    End Sub

#End Region
#Region " eventhandling "

    ' Process a command.
    Private Sub ProcessCmd(ByVal iParameter As BExParameter) Handles pApp.ProcessCmd
        ' Every provider of the application receives each command, and only the one named in
        ' DATA_PROVIDER handles it; a provider the same command removed does not.
        Dim lResult As String = ""

        Dim lData(1) As Byte
        Dim deSerRRIContext As New BExDeSer_RriContext
        ' The command should be processed by this object.

        If pInvalid OrElse iParameter("DATA_PROVIDER", 0) <> Name Then
            Exit Sub
        End If

        ' VALUE_CHECK runs the local validation, and NOTHING is a no-op. RRI asks the backend for
        ' a jump target and opens it as a URL when one comes back. Every other command is passed
        ' through to the backend and marks the server state changed; RRI does not mark it.
        Select Case iParameter("CMD", 0)
            Case "VALUE_CHECK"
                CheckValues()
            Case "NOTHING"
                ' Test command, do nothing.
            Case "RRI"
                Application.BackendCall(iParameter.ToString, lResult, lData, pApp.TransferConfirmed)

                If Not String.IsNullOrEmpty(lResult) Then
                    deSerRRIContext.URL = lResult
                    Application.Jump(BExReciever.BExType.URL, deSerRRIContext)
                End If
            Case Else
                Application.BackendCall(iParameter.ToString, lResult, lData, pApp.TransferConfirmed)
                pApp.SetServerStateChanged()
        End Select
    End Sub


    Private Sub TransferValuesToBuffer() Handles pApp.TransferValuesToBuffer
        ' Each time the application raises TransferValuesToBuffer, this provider's pending cell
        ' changes go through the same CheckValues path as a VALUE_CHECK command.
        CheckValues()
    End Sub

#End Region


End Class
