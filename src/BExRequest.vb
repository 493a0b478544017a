' Represents one query request of a data provider and owns the objects that describe its result:
' properties, dimensions, cells, conditions, exceptions, receivers and state. The constructor
' creates all of them, each with a back reference to this request. CreateFromDeSer fills them from
' a deserialized BExDeSer_Request, and Serialize builds one back, collecting conditions and
' factors from members, conditions, exceptions and filters into shared lists. Navigation and
' lookup members build a BExParameter set and hand it to the application through Process or
' BackendCall, whose string answer is returned or parsed as XML. The nested QueryView,
' Presentation and PlanningFunctionInfo types carry results to callers.
Imports System.Xml.Serialization
Imports com.sap.bi.et.common
Imports com.sap.bi.et.application

''' <summary>
''' The three GUIDs in the attribute must stay equal to ClassId, InterfaceId and EventsId below,
''' which give the COM identity of the class, its interface and its events.
''' </summary>
<ComClass("33B3774C-46EB-4E13-8D34-B6D08FB57543", "A1311756-6001-4707-9F69-846EE1AB739B", "5E8F17CE-0D9D-4EF3-922A-F80270D54C94")> _
Public Class BExRequest

#Region " COM GUIDs "
    Public Const ClassId As String = "33B3774C-46EB-4E13-8D34-B6D08FB57543"
    Public Const InterfaceId As String = "A1311756-6001-4707-9F69-846EE1AB739B"
    Public Const EventsId As String = "5E8F17CE-0D9D-4EF3-922A-F80270D54C94"
#End Region

    Private pCells As BExCells
    Private pConditions As BExConditions
    Private pDataProvider As BExDataProvider
    Private pDims As BExDimensions
    ''' <summary>
    ''' Raw handle from the deserialized request; Handle uses it as a format string and Serialize
    ''' writes it back unchanged.
    ''' </summary>
    Private pHandle As String
    Private pProperties As BExProperties
    Private pExceptions As BExExceptions

    ''' <summary>
    ''' Drill and variable data are kept as received and passed back by Serialize; SetVariables can
    ''' also replace pVar.
    ''' </summary>
    Private pDrill() As BExDeSer_Drill
    Private pVar() As BExDeSer_Var
    Private pRecieverList As BExRecieverList
    Private pState As BExState
    Private pApplyVar As Boolean = False

    Public Property ApplyVar() As Boolean
        Get
            ApplyVar = pApplyVar
        End Get
        Set(ByVal Value As Boolean)
            pApplyVar = Value
        End Set
    End Property

    Public ReadOnly Property Cells() As BExCells
        Get
            Return pCells
        End Get
    End Property

    Public ReadOnly Property Conditions() As BExConditions
        Get
            Return pConditions
        End Get
    End Property

    Public ReadOnly Property DataProvider() As BExDataProvider
        Get
            Return pDataProvider
        End Get
    End Property

    Public ReadOnly Property Dimensions() As BExDimensions
        Get
            Return pDims
        End Get
    End Property

    ''' <summary>
    ''' Reading this property contacts the backend, and outside the ANA_USE_ABAP_BROWSER mode it
    ''' first saves a view, so every read has side effects and costs a round trip.
    ''' </summary>
    Public ReadOnly Property DocumentationIntegrationURLTran(ByVal iRow As Integer, ByVal iCol As Integer) As String
        Get
            Dim lParameter As BExParameter = New BExParameter
            Dim lParts(0) As Byte
            Dim lResult As String = ""
            Dim lViewName As String = ""

            ' The view name is used only in the second branch, where the view is saved under it
            ' and then referenced by VIEWNM.
            lViewName = "PDF_" + BExGUID.GetGuid25

            ' With the switch active the cell is identified by workbook and data provider;
            ' otherwise it is identified by the saved view.
            If BExUtil.isActiveANA_USE_ABAP_BROWSER Then
                lParameter.Add("CMD", "DISPLAY_CELL_DOCUMENTS")
                lParameter.Add("WORKBOOK_NAME", Me.DataProvider.Application.Name)
                lParameter.Add("DATA_PROVIDER", Me.DataProvider.Name)
            Else
                '////////////////////////////////////////////////////////////////////////
                'def part assumes being not in ABAP 
                'InPlace is only possible from CT
                '////////////////////////////////////////////////////////////////////////
                Me.DataProvider.SaveView(lViewName, Properties.QueryDescription, True, True)
                lParameter.Add("APPLICATION", BExConstants.GuidNullTie, "SERVICES")
                lParameter.Add("CMD", "DOCUMENT_INTEGRATION_URL")
                lParameter.Add("VIEWNM", lViewName)
            End If

            ' Both branches add the document type and the cell coordinates; the raw backend answer
            ' is returned without parsing.
            lParameter.Add("DOCTYPE", "TRAN")
            lParameter.Add("DATA_ROW", iRow.ToString)
            lParameter.Add("DATA_COLUMN", iCol.ToString)

            pDataProvider.Application.BackendCall(lParameter.ToString, lResult, lParts, False)

            Return lResult

        End Get
    End Property

    Public ReadOnly Property Exceptions() As BExExceptions
        Get
            Return pExceptions
        End Get
    End Property

    ''' <summary>
    ''' True only when at least one structure is on rows, at least one is on columns, and every
    ''' other dimension is in the slicer. Example: structures on rows and columns plus one
    ''' characteristic in the slicer gives True. Moving that characteristic to rows returns False at
    ''' once. With no structure on rows, the final And gives False.
    ''' </summary>
    Public ReadOnly Property IsFormattable() As Boolean
        Get
            Dim lDim As BExDimension
            Dim lColStruct As Boolean
            Dim lRowStruct As Boolean
            For Each lDim In Me.Dimensions
                If lDim.IsStructure Then
                    If lDim.Axis = BExDimension.BExAxis.Columns Then
                        lColStruct = True
                    End If
                    If lDim.Axis = BExDimension.BExAxis.Rows Then
                        lRowStruct = True
                    End If
                Else
                    If lDim.Axis <> BExDimension.BExAxis.Slicer Then
                        Return False
                    End If
                End If
            Next

            Return lRowStruct And lColStruct

        End Get
    End Property

    ''' <summary>
    ''' Nothing means no handle was received. Otherwise pHandle is used as a composite format string
    ''' with "0000" as argument 0, so a handle Q{0} yields Q0000, and a handle without placeholders
    ''' comes back unchanged.
    ''' </summary>
    Public ReadOnly Property Handle() As String
        Get
            If pHandle Is Nothing Then
                Return Nothing
            End If
            Return String.Format(pHandle, "0000")
        End Get
    End Property

    Public ReadOnly Property Properties() As BExProperties
        Get
            Return pProperties
        End Get
    End Property

    Public ReadOnly Property RecieverList() As BExRecieverList
        Get
            Return pRecieverList
        End Get
    End Property

    Public ReadOnly Property State() As BExState
        Get
            Return pState
        End Get
    End Property

    ''' <exclude/>
    Friend Sub New(ByVal iDataProvider As BExDataProvider)
        ' Every child object is created here with a reference to this request, so CreateFromDeSer
        ' can fill dimensions, state, properties and receiver list in place without creating them.
        pDataProvider = iDataProvider
        pProperties = New BExProperties(Me)
        pDims = New BExDimensions(Me)
        pCells = New BExCells(Me)
        pConditions = New BExConditions(Me)
        pExceptions = New BExExceptions(Me)
        pRecieverList = New BExRecieverList(Me)
        pState = New BExState(Me)
    End Sub

    Public Sub Back()
        Dim lParameter As BExParameter = New BExParameter

        ' The server-state check runs before any parameter is built or sent; Back, Forward and
        ' Reset differ only in the CMD value passed to Process.
        DataProvider.Application.ThrowServerStateNeeded()

        lParameter.Add("WORKBOOK_NAME", DataProvider.Application.Name)
        lParameter.Add("DATA_PROVIDER", DataProvider.Name)

        lParameter.Add("CMD", "BACK")

        DataProvider.Application.Process(lParameter)
    End Sub

    Public Sub Forward()
        Dim lParameter As BExParameter = New BExParameter

        DataProvider.Application.ThrowServerStateNeeded()

        lParameter.Add("WORKBOOK_NAME", Me.DataProvider.Application.Name)
        lParameter.Add("DATA_PROVIDER", Me.DataProvider.Name)

        lParameter.Add("CMD", "FORWARD")

        DataProvider.Application.Process(lParameter)
    End Sub

    Public Sub Reset()
        Dim lParameter As BExParameter = New BExParameter

        Me.DataProvider.Application.ThrowServerStateNeeded()

        lParameter.Add("WORKBOOK_NAME", Me.DataProvider.Application.Name)
        lParameter.Add("DATA_PROVIDER", Me.DataProvider.Name)

        lParameter.Add("CMD", "RESET")

        Me.DataProvider.Application.Process(lParameter)
    End Sub

    ''' <exclude/>
    Public Sub SetVariables(ByVal itVar() As BExDeSer_Var)
        ' Stores the caller's array reference; Serialize sends it as Var only under the conditions
        ' it checks.
        pVar = itVar
    End Sub

    Public Class QueryView
        ''' <summary>
        ''' Defaults to Text, so a QueryView built without arguments shows its text, or its key when
        ''' the text is empty.
        ''' </summary>
        Private pPresentation As BExRequest.Presentation = BExRequest.Presentation.Text
        Private pKey As String
        Private pText As String
        Private pType As QueryViewType = QueryViewType.View

        Public Property Key() As String
            Get
                Return pKey
            End Get
            Set(ByVal Value As String)
                pKey = Value
            End Set
        End Property
        Public Property Text() As String
            Get
                Return pText
            End Get
            Set(ByVal Value As String)
                pText = Value
            End Set
        End Property
        Public ReadOnly Property ID() As String
            Get
                ' The enum operand contributes its numeric value to the string, so a View with key
                ' K1 gives 0.K1 and a Query with the same key gives 1.K1, keeping IDs distinct
                ' across types.
                Return pType & "." & pKey
            End Get
        End Property
        Public Property Type() As QueryViewType
            Get
                Return pType
            End Get
            Set(ByVal Value As QueryViewType)
                pType = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns a string that represents the current view based on the presentation set in the constructor
        ''' </summary>
        Public ReadOnly Property Presentation() As String
            Get
                Dim ret As String = ""
                ' Example with key V1 and text Sales: Key gives V1, KeyText gives [V1]Sales, Text
                ' gives Sales, and TextKey, which falls into Case Else, gives Sales[V1].
                Select Case pPresentation
                    Case BExRequest.Presentation.Key
                        ret = pKey
                    Case BExRequest.Presentation.KeyText
                        ret = "[" & pKey & "]" & pText
                    Case BExRequest.Presentation.Text
                        ret = pText
                        If ret = "" Then ret = pKey
                    Case Else
                        ret = pText & "[" & pKey & "]"
                End Select
                Return ret
            End Get
        End Property
        Public Enum QueryViewType
            View
            Query
            QueryWorkbookStart
        End Enum
        ''' <summary>
        ''' Every argument is optional; omitted key and text stay Nothing, which the &amp; joins in
        ''' Presentation treat as empty strings.
        ''' </summary>
        Public Sub New(Optional ByVal iPresentation As BExRequest.Presentation = BExRequest.Presentation.Text, Optional ByVal iKey As String = Nothing, Optional ByVal iText As String = Nothing, Optional ByVal iType As QueryViewType = QueryViewType.View)
            pPresentation = iPresentation
            pKey = iKey
            pText = iText
            pType = iType
        End Sub

    End Class
    ''' <summary>
    ''' Chooses how QueryView.Presentation combines key and text; TextKey has no Case of its own
    ''' there and takes the Case Else branch.
    ''' </summary>
    Public Enum Presentation
        Text
        Key
        TextKey
        KeyText
    End Enum

    Public Class PlanningFunctionInfo

        Private pInfoProv As String
        Private pObjStat As String
        Private pName As String
        Private pText As String
        Private pServicename As String
        Private pOwner As String

        ''' <summary>
        ''' Shared name strings, one for each property of this class.
        ''' </summary>
        Friend Shared cINFOPROV As String = "INFOPROV"
        Friend Shared cOBJSTAT As String = "OBJSTAT"
        Friend Shared cNAME As String = "NAME"
        Friend Shared cTEXT As String = "TEXT"
        Friend Shared cSERVICENAME As String = "SERVICENAME"
        Friend Shared cOWNER As String = "OWNER"


        
        Public Property InfoProvider() As String
            Get
                Return pInfoProv
            End Get
            Set(ByVal value As String)
                pInfoProv = value
            End Set
        End Property


        Public Property Name() As String
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                pName = value
            End Set
        End Property


        Public Property ObjectStatus() As String
            Get
                Return pObjStat
            End Get
            Set(ByVal value As String)
                pObjStat = value
            End Set
        End Property

        
        Public Property Owner() As String
            Get
                Return pOwner
            End Get
            Set(ByVal value As String)
                pOwner = value
            End Set
        End Property


        Public Property ServiceName() As String
            Get
                Return pServicename
            End Get
            Set(ByVal value As String)
                pServicename = value
            End Set
        End Property


        Public Property Text() As String
            Get
                Return pText
            End Get
            Set(ByVal value As String)
                pText = value
            End Set
        End Property
        ''' <summary>
        ''' Returns only the text, which is Nothing until Text is set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return pText
        End Function

    End Class


    ''' <summary>
    ''' Returns the list of query views of the respective query including views reflected in SAPUI5 bookmarks
    ''' (Query Designer: Views -> Open...)
    ''' </summary>
    ''' <returns>System.Data.DataTable Row.Item(0) returns a <see cref="QueryView"></see> class instance</returns>
    ''' <remarks>Returned Structure of DataTable is in order as shown in dialog window (GUI 750 views;
    ''' Bookmark Views listed before local Query Views); views containing not Unicode characters are not
    ''' returned correctly (no inheritance of underlying property)</remarks>
    Public Function GetQueryViews(Optional ByVal iSelectOwnViews As Boolean = False,
                                  Optional ByVal iSelectBookmarkViews As Boolean = False,
                                  Optional ByVal iPresentation As Presentation = Presentation.TextKey,
                                  Optional ByVal iMaxRow As Integer = 0) As System.Data.DataTable
        ' The table always has the single VALUE column typed QueryView, so callers get the same
        ' shape even with no rows; with no query name, the empty table is returned without a
        ' backend call.
        Dim result As New DataTable
        result.Columns.Add("VALUE").DataType = GetType(QueryView)
        If pProperties.Query Is Nothing OrElse pProperties.Query = "" Then Return result
        Dim lPara As New BExParameter
        Dim lParaValue As String = ""
        lPara.Add("APPLICATION", "SERVICES")
        lPara.Add("CMD", "GET_QUERY_VIEWS")
        lPara.Add("QUERY", pProperties.Query)
        ' Boolean options are sent as X for true and as an empty string for false.
        If iSelectOwnViews Then
            lParaValue = "X"
        Else
            lParaValue = ""
        End If
        lPara.Add("SELECT_OWN_VIEWS", lParaValue)
        If iSelectBookmarkViews Then
            lParaValue = "X"
        Else
            lParaValue = ""
        End If
        lPara.Add("SELECT_BOOKMARK_VIEWS", lParaValue)
        Dim InParameters As String = ""
        Dim OutParameters As String = ""
        Dim Parts As Byte() = New Byte(0) {}
        InParameters = lPara.ToString
        Me.DataProvider.Application.BackendCall(InParameters, OutParameters, Parts, False)
        ' An empty answer gives the empty table; a non-empty but malformed answer makes LoadXml
        ' raise XmlException, which is not caught here.
        If OutParameters = "" Then Return result
        Dim lXMLDoc As New Xml.XmlDocument
        lXMLDoc.LoadXml(OutParameters)
        Dim ViewNodes As Xml.XmlNodeList = Nothing
        Dim ViewNode As Xml.XmlNode = Nothing
        Dim ViewPropertyNodes As Xml.XmlNodeList = Nothing
        Dim ViewPropertyNode As Xml.XmlNode = Nothing
        ' Every RSZW_S_VIEW_INFO element anywhere in the answer becomes one row, in document
        ' order.
        ViewNodes = lXMLDoc.GetElementsByTagName("RSZW_S_VIEW_INFO")
        For Each ViewNode In ViewNodes
            Dim QueryView As New QueryView(iPresentation, Nothing, Nothing)
            ViewPropertyNodes = ViewNode.ChildNodes
            ' Only VIEWID and TXTLG children are read, with case-sensitive name comparison; a view
            ' lacking either keeps that Key or Text as Nothing.
            For Each ViewPropertyNode In ViewPropertyNodes
                If String.Equals(ViewPropertyNode.Name, "VIEWID") Then
                    QueryView.Key = ViewPropertyNode.InnerText
                End If
                If String.Equals(ViewPropertyNode.Name, "TXTLG") Then
                    QueryView.Text = ViewPropertyNode.InnerText
                End If
            Next
            ' The one-element QueryView array is passed as the row's value array, which fills the
            ' VALUE column.
            result.Rows.Add(New QueryView() {QueryView})
            ' An iMaxRow of zero or less means no limit; with iMaxRow 2 the loop stops right after
            ' the second row is added.
            If iMaxRow > 0 Then
                If result.Rows.Count >= iMaxRow Then Exit For
            End If
        Next
        Return result
    End Function

    ''' <exclude/>
    Friend Sub CreateFromDeSer(ByVal iDeSer As BExDeSer_Request)

        ' Dimensions are rebuilt only when the received array is non-empty; otherwise the previous
        ' dimensions stay.
        If iDeSer.Dimensions Is Nothing = False Then
            If iDeSer.Dimensions.Length > 0 Then
                pDims.CreateFromDeSer(iDeSer.Dimensions, iDeSer.Attributes, iDeSer.Conditions, iDeSer.Factors, iDeSer.Members, iDeSer.STATE)
            End If
        End If

        pState.CreateFromDeSer(iDeSer.STATE)
        pHandle = iDeSer.HANDLE

        ' Conditions, exceptions and cells are replaced by new objects on every call, so earlier
        ' contents are dropped even when the received arrays are Nothing. Exceptions are built
        ' from the same Conditions array as conditions.
        pConditions = New BExConditions(Me)
        If iDeSer.Conditions Is Nothing = False Then pConditions.CreateFromDeSer(iDeSer.Conditions, iDeSer.Factors, Me)

        pExceptions = New BExExceptions(Me)
        If iDeSer.Conditions Is Nothing = False Then pExceptions.CreateFromDeSer(iDeSer.Conditions, iDeSer.Factors)

        pCells = New BExCells(Me)
        If iDeSer.Cells Is Nothing = False Then pCells.CreateFromDeSer(iDeSer.Cells, iDeSer.Conditions, iDeSer.Factors, iDeSer.KID)

        ' Properties and the receiver list are filled in place and only when data is present, so
        ' missing data leaves their earlier contents.
        If iDeSer.Properties Is Nothing = False Then pProperties.CreateFromDeSer(iDeSer.Properties)

        pDrill = iDeSer.Drill
        pVar = iDeSer.Var

        If Not iDeSer.Reciever Is Nothing Then
            pRecieverList.CreateFromDeSer(iDeSer.Reciever)
        End If

    End Sub

    ''' <exclude/>
    Friend Function Serialize(Optional ByVal iOnlyVar As Boolean = False, Optional ByVal iOnlyResult As Boolean = False) As BExDeSer_Request
        ' lCon and lFac collect conditions and factors from several sources and become the
        ' Conditions and Factors arrays.
        Dim lWorkDE As New BExDeSer_Request
        Dim lCon As New ArrayList
        Dim lFac As New ArrayList
        Dim lApp As BExApplication

        ' With iOnlyVar set, only Var may be filled and every other part of the result stays
        ' unset; iOnlyResult is passed only to dimensions, attributes and members.
        If iOnlyVar = False Then
            lWorkDE.Dimensions = Dimensions.Serialize(iOnlyResult)
            lWorkDE.Attributes = SerializeAttributes(iOnlyResult)
            ' Members are serialized first and may append to lCon and lFac; conditions, exceptions
            ' and filters append after them, which fixes the order of the final arrays.
            lWorkDE.Members = SerializeMembers(lCon, lFac, iOnlyResult)
            lWorkDE.Cells = Cells.Serialize
            lWorkDE.Properties = Properties.Serialize

            lWorkDE.STATE = pState.Serialize

            Conditions.Serialize(lCon, lFac)
            Exceptions.Serialize(lCon, lFac)
            SerializeFilters(lCon, lFac)

            lWorkDE.Conditions = CType(lCon.ToArray(GetType(BExDeSer_Con)), BExDeSer_Con())
            lWorkDE.Factors = CType(lFac.ToArray(GetType(BExDeSer_Fac)), BExDeSer_Fac())
            lWorkDE.HANDLE = pHandle
            lWorkDE.Drill = pDrill
        End If

        lApp = pDataProvider.Application

        ' Var is sent when the ANA_SAVE_VAR_VALUES switch is active; otherwise it is sent only
        ' when the variable screen was not cancelled in the round trip.
        If BExUtil.isActiveANA_SAVE_VAR_VALUES Then
            lWorkDE.Var = pVar
        ElseIf lApp.VariableContainer.VarScreenCancelledInRoundTrip = False Then
            lWorkDE.Var = pVar
        End If

        Serialize = lWorkDE
    End Function

    ''' <summary>
    ''' Returns an array sized exactly to the number of attributes written.
    ''' </summary>
    Private Function SerializeAttributes(ByVal iOnlyResult As Boolean) As BExDeSer_Atr()
        Dim lResultList As BExDeSer_Atr()
        Dim lCount As Integer
        Dim lAttr As BExAttribute
        Dim lDim As BExDimension

        ' With the ANA_SERIALIZE_PARTS switch active, only visible attributes are written. They
        ' are collected first, then written dimension by dimension by matching each attribute's
        ' Dimension to the dimension's InfoObject.
        If BExUtil.isActiveANA_SERIALIZE_PARTS = True Then
            Dim lResultCol As New ArrayList
            For Each lDim In Me.Dimensions
                For Each lAttr In lDim.Attributes
                    If lAttr.Visible Then
                        lResultCol.Add(lAttr)
                    End If
                Next
            Next

            lResultList = CType(Array.CreateInstance(GetType(BExDeSer_Atr), lResultCol.Count), BExDeSer_Atr())
            lCount = 0
            For Each lDim In Me.Dimensions
                For Each lAttr In lResultCol
                    If lAttr.Dimension = lDim.InfoObject Then
                        lResultList(lCount) = lAttr.Serialize(iOnlyResult)
                        lCount = lCount + 1
                    End If
                Next
            Next
        Else
            ' Otherwise every attribute of every dimension is written, and this first pass only
            ' counts them to size the array.
            For Each lDim In Me.Dimensions
                lCount = lCount + lDim.Attributes.Count
            Next

            lResultList = CType(Array.CreateInstance(GetType(BExDeSer_Atr), lCount), BExDeSer_Atr())
            lCount = 0
            For Each lDim In Me.Dimensions
                For Each lAttr In lDim.Attributes
                    lResultList(lCount) = lAttr.Serialize(iOnlyResult)
                    lCount = lCount + 1
                Next
            Next
        End If

        SerializeAttributes = lResultList
    End Function

    ''' <summary>
    ''' Each dimension with at least one filter adds one condition to iCon and its factors to iFac.
    ''' </summary>
    Private Sub SerializeFilters(ByVal iCon As ArrayList, ByVal iFac As ArrayList)
        Dim lDim As BExDimension
        For Each lDim In Me.Dimensions
            If lDim.Filters.Count > 0 Then
                iCon.Add(lDim.Filters.SerializeCon)
                iFac.AddRange(lDim.Filters.SerializeFac)
            End If
        Next
    End Sub

    Private Function SerializeMembers(ByVal iCon As ArrayList, ByVal iFac As ArrayList, ByVal iOnlyResult As Boolean) As BExDeSer_Mem()
        Dim lResultList As BExDeSer_Mem()
        Dim lCount As Integer
        Dim lMem As BExMember

        ' Counts the members of up to two structures to size the array; with neither structure the
        ' result is an empty array.
        If Me.Dimensions.Structure1 Is Nothing = False Then
            lCount = lCount + Me.Dimensions.Structure1.Members.Count()
        End If
        If Me.Dimensions.Structure2 Is Nothing = False Then
            lCount = lCount + Me.Dimensions.Structure2.Members.Count
        End If

        lResultList = CType(Array.CreateInstance(GetType(BExDeSer_Mem), lCount), BExDeSer_Mem())

        lCount = 0

        ' Structure1 members come before Structure2 members, and each member's Serialize receives
        ' the shared condition and factor lists.
        If Me.Dimensions.Structure1 Is Nothing = False Then
            For Each lMem In Me.Dimensions.Structure1.Members
                lResultList(lCount) = lMem.Serialize(iCon, iFac, iOnlyResult)
                lCount = lCount + 1
            Next
        End If

        If Me.Dimensions.Structure2 Is Nothing = False Then
            For Each lMem In Me.Dimensions.Structure2.Members
                lResultList(lCount) = lMem.Serialize(iCon, iFac, iOnlyResult)
                lCount = lCount + 1
            Next
        End If

        SerializeMembers = lResultList
    End Function

End Class
