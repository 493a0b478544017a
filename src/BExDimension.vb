' Wraps one dimension of a query request. CreateFromDeSer takes the deserialized dimension record
' and fills the child collections for attributes, filters, members, hierarchies and node types.
' The read-only properties then translate that record's short text codes into enums, and many of
' them throw when a code is not recognised. The Set*, Sort, Expand and DrillToLevel operations
' never touch the record. Each first calls ThrowServerStateNeeded, builds a BExParameter of named
' values including CMD, DATA_PROVIDER and WORKBOOK_NAME, and passes it to the application's
' Process. Member lists and documentation URLs are fetched with BackendCall instead, and several
' getters read different fields depending on the connection's server version.
Imports com.sap.bi.et.datacontainer
Imports com.sap.bi.et.Communication
Imports System.Xml
Imports System.Globalization

''' <summary>
''' Exposed to COM through ComClass; the three GUID strings passed to the attribute are the same
''' strings held in ClassId, InterfaceId and EventsId, so a change to one set has to be repeated in
''' the other.
''' </summary>
<Microsoft.VisualBasic.ComClass("6E2749F8-FE26-4852-A35B-EE61914F633F", "8A24F960-7C04-4C14-BFA7-5FC18354E716", "20D19DC3-9EEC-4C6D-81D6-E2DB50AF7AB5")> Public Class BExDimension
    '- MEMBERS ----------------
    'COM identifiers
    Public Const ClassId As String = "6E2749F8-FE26-4852-A35B-EE61914F633F"
    Public Const InterfaceId As String = "8A24F960-7C04-4C14-BFA7-5FC18354E716"
    Public Const EventsId As String = "20D19DC3-9EEC-4C6D-81D6-E2DB50AF7AB5"

    'public types
    Public Const cChaprIni = " " 'key initial
    Public Const cChaprKey = "2" 'key
    Public Const cChaprKeyText = "0" 'key + text
    Public Const cChaprTextKey = "3" 'text + key

    'const private types
    Private Const cAxisX = "X"
    Private Const cAxisY = "Y"
    Private Const cAxisS = "S"
    ''' <summary>
    ''' The flag value that SupportsShortText, SupportsMiddleText and SupportsLongText map to False;
    ''' "X" and an empty flag both mean True there.
    ''' </summary>
    Private Const cBOolFalse = "Y"

    'privat fields
    Private pAtrs As BExAttributes
    Private pCharacteristicMembers As BExCharacteristicMembers
    Private pDim As BExDeSer_Dim
    Private pFilters As BExFilters
    Private pHierarchies As BExHierarchies
    Private pMembers As BExMembers
    Private pNodeTypes As BExNodeTypes
    Private pRequest As BExRequest


    '- PROPERTIES -----------------
    Public ReadOnly Property ActiveCondition() As String
        'Get the active condition id
        Get
            Return pDim.ACTIVE_CONDITION
        End Get
    End Property
    Public ReadOnly Property ActiveSelection() As BExActiveSelection
        'Get whether the dimension does not allow selecting a slice
        Get
            ' Structures derive the selection from member visibility instead of the
            ' ACTIVE_SELECTION code: v counts Visible members and vHid counts every member that is
            ' not VeryHidden, so vHid - v is the number of members in any other visibility state.
            If IsStructure Then
                Dim v, vHid As Integer
                Dim m As BExMember
                For Each m In Members
                    If m.Visiblity = BExMember.BExVisibility.Visible Then
                        v += 1
                    End If
                    If m.Visiblity <> BExMember.BExVisibility.VeryHidden Then
                        vHid += 1
                    End If
                Next
                ' Equal counts mean no member sits in a hidden-but-not-very-hidden state, which
                ' gives None; an empty member list also gives None (0 = 0). Example: 1 visible and
                ' 2 hidden gives v=1, vHid=3, so Single; 3 visible, 1 hidden and 1 very hidden
                ' gives v=3, vHid=4, so Multiple.
                If vHid = v Then
                    Return BExActiveSelection.None
                ElseIf v = 1 Then
                    Return BExActiveSelection.Single
                Else
                    Return BExActiveSelection.Multiple
                End If
            Else
                ' For ordinary characteristics "1" is Single, X is Multiple, a blank or empty code
                ' is None, and any other code throws.
                Select Case pDim.ACTIVE_SELECTION
                    Case "1"
                        Return BExActiveSelection.Single
                    Case cAxisX
                        Return BExActiveSelection.Multiple
                    Case cChaprIni, ""
                        Return BExActiveSelection.None
                    Case Else
                        Throw New System.Exception("BExDimesnion.ActiveSelection: Invalid ActiveSelection")
                End Select
            End If
        End Get
    End Property
    Public ReadOnly Property ActiveSelectionValue() As String
        'Get the current value, if the slice is single
        Get
            ' Only a Single selection has a value; None and Multiple return an empty string.
            If Me.ActiveSelection = BExActiveSelection.Single Then
                If Me.IsStructure Then
                    ' The first Visible member is the selected one; if ActiveSelection reported
                    ' Single but no member is Visible, this throws.
                    For Each m As BExMember In Me.Members
                        If m.Visiblity = BExMember.BExVisibility.Visible Then
                            Return m.ElementUID
                        End If
                    Next
                    Throw New Exception("Invalid Member")
                Else
                    ' Non-structures take the low value of the first filter, so at least one
                    ' filter must exist when the selection is Single.
                    Return Me.Filters(0).Low
                End If
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property AggregationAllowed() As Boolean
        'Weather the aggregationsis allowed, at this time
        '(this depends on the dimensioncativity like ActiveSelection)
        Get
            ' And/Or do not short-circuit, so ActiveSelection is evaluated on every call and any
            ' exception it throws surfaces here even in the OLAP case. Example: an OLAP list on a
            ' non-structure returns True; a structure with exactly one visible member and some
            ' hidden ones also returns True.
            Return (Request.Properties.ListFormat = BExProperties.BExListFormat.Olap And Not Me.IsStructure) Or _
                                Me.ActiveSelection = BExActiveSelection.Single
        End Get
    End Property
    Public ReadOnly Property Attributes() As BExAttributes
        'Get the attributes, projected on the dimension
        Get
            Return Me.pAtrs
        End Get
    End Property
    Public ReadOnly Property Axis() As BExAxis
        'Get the current axis
        Get
            ' Only X and Y name a real axis; an empty or any other AXIS code is reported as
            ' Slicer.
            Select Case pDim.AXIS
                Case cAxisX
                    Return BExAxis.Columns
                Case cAxisY
                    Return BExAxis.Rows
                Case Else
                    Return BExAxis.Slicer
            End Select
        End Get
    End Property
    Public ReadOnly Property CharacteristicMembers() As BExCharacteristicMembers
        'Characteristic Members
        Get
            Return pCharacteristicMembers
        End Get
    End Property
    Public ReadOnly Property ContainsKeyfigure() As Boolean
        'Weather the dimension is a structure containing keyfigures
        Get
            ' CONTAINS_KYF uses the same X marker as the column axis, so only the exact value "X"
            ' counts as True.
            Return pDim.CONTAINS_KYF = cAxisX
        End Get
    End Property
    Public ReadOnly Property CurrentHierarchy() As BExHierarchy
        'Get the current hierarchy
        Get
            Return Me.Hierarchies.CurrentHierarchy
        End Get
    End Property
    Public ReadOnly Property DetailsOnSelection() As Boolean
        'Get whether 'Details On Selection' is activated for the Dimension
        Get
            ' ServerVersion is compared with the threshold as a string. Below it, the setting is
            ' the fifth character (index 4) of FLAG2, and a FLAG2 shorter than five characters
            ' means False.
            If CommunicationFactory.SAPConnection.ServerVersion < "70014" Then
                If pDim.FLAG2.Length < 5 Then
                    Return False
                ElseIf pDim.FLAG2(4) = "X" Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' From the threshold on, any non-empty DETAIL_ON_SELECTION value counts as True.
                Return IIf(pDim.DETAIL_ON_SELECTION = "", False, True)
            End If
        End Get
    End Property
    Public ReadOnly Property DocumentationIntegrationURLMSD(ByVal iChavl As String) As String
        Get
            ' Asks the backend for a document link for one characteristic value; the command shape
            ' depends on whether the ABAP browser option is active.
            Dim param As New BExParameter
            Dim bytearray(0) As Byte
            Dim returnvalue As String = ""
            If BExUtil.isActiveANA_USE_ABAP_BROWSER Then
                param.Add("CMD", "DISPLAY_CELL_DOCUMENTS")
                param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
                param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
            Else
                param.Add("CMD", 0, "DOCUMENT_INTEGRATION_URL")
                param.Add("APPLICATION", 0, "SERVICES")
            End If
            ' For an ordinary characteristic iChavl is the value itself. For a structure it is
            ' used as a member key to look up the TLOGO and object name, and iChavl itself is sent
            ' as OBJNM when the member has no based-on object name.
            If Not Me.IsStructure Then
                param.Add("DOCTYPE", "MSD")
                param.Add("OBJNM", Me.InfoObject)
                param.Add("CHAVL", iChavl)
            Else
                param.Add("DOCTYPE", "META")
                param.Add("TLOGO", Me.Members.Item(iChavl).BasedOnTLOGO)
                If Me.Members.Item(iChavl).BasedOnObjectName = "" Then
                    param.Add("OBJNM", iChavl)
                Else
                    param.Add("OBJNM", Me.Members.Item(iChavl).BasedOnObjectName)
                End If
            End If
            ' The answer arrives in returnvalue; the one-byte array is passed only because
            ' BackendCall needs a buffer, and its content is not read here.
            Me.Request.DataProvider.Application.BackendCall(param.ToString, returnvalue, bytearray, False)
            Return returnvalue
        End Get
    End Property
    Public ReadOnly Property DocumentationIntegrationURLMeta(Optional ByVal iAttributeCaption As String = Nothing) As String
        Get
            ' Same request shape as DocumentationIntegrationURLMSD, but always asks for InfoObject
            ' metadata documentation.
            Dim param As New BExParameter
            Dim bytearray(0) As Byte
            Dim returnvalue As String = ""

            If BExUtil.isActiveANA_USE_ABAP_BROWSER Then
                param.Add("CMD", "DISPLAY_CELL_DOCUMENTS")
                param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
                param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
            Else
                param.Add("CMD", "DOCUMENT_INTEGRATION_URL")
                param.Add("APPLICATION", 0, "SERVICES")
            End If
            ' A supplied attribute caption replaces the dimension's own InfoObject as the
            ' documented object.
            If Not iAttributeCaption Is Nothing Then
                param.Add("OBJNM", iAttributeCaption)
            Else
                param.Add("OBJNM", Me.InfoObject)
            End If

            param.Add("DOCTYPE", "META")
            param.Add("TLOGO", "IOBJ")

            Me.Request.DataProvider.Application.BackendCall(param.ToString, returnvalue, bytearray, False)
            Return returnvalue
        End Get
    End Property
    Public ReadOnly Property HierarchyActiveSettings() As BExHierarchyActiveSettings
        Get
            ' The version is only checked while connected; without a connection the HIERACTTP code
            ' is read directly.
            If CommunicationFactory.Connected Then
                If CommunicationFactory.SAPConnection.ServerVersion < "70014" Then
                    Return BExHierarchyActiveSettings.Default
                End If
            End If

            ' Codes 1 to 3 map to the three specific settings; any other code, including empty, is
            ' Default.
            Select Case pDim.HIERACTTP
                Case "1"
                    Return BExHierarchyActiveSettings.Fix
                Case "2"
                    Return BExHierarchyActiveSettings.ActiveMandatory
                Case "3"
                    Return BExHierarchyActiveSettings.ActiveAndHierarchyMandatory
                Case Else
                    Return BExHierarchyActiveSettings.Default
            End Select
        End Get
    End Property
    Public ReadOnly Property Filters() As BExFilters
        'Get the filters which are filtering the diemsions
        Get
            Return Me.pFilters
        End Get
    End Property
    Public ReadOnly Property GetSortedMembers() As SortedList
        Get
            Dim table As SortedList = New SortedList()
            Dim mem As BExMember
            ' Orders members by their Position. SortedList.Add throws ArgumentException when two
            ' members share the same Position.
            For Each mem In Me.pMembers
                table.Add(mem.Position, mem)
            Next
            Return table
        End Get
    End Property
    Public ReadOnly Property GISAttribute() As String
        Get
            Return pDim.GISATTRINM
        End Get
    End Property
    Public ReadOnly Property GISType() As String
        Get
            Return pDim.GISTP
        End Get
    End Property
    Public ReadOnly Property Hierarchies() As BExHierarchies
        Get
            ' The hierarchies are synchronized on every read, so CurrentHierarchy also triggers a
            ' synchronization.
            Me.pHierarchies.Synchonrize()
            Return Me.pHierarchies
        End Get
    End Property
    Public ReadOnly Property HierarchyActive() As Boolean
        Get
            ' Only "" and "X" are valid; any other HRY_ACTIVE value throws instead of defaulting.
            Select Case pDim.HRY_ACTIVE
                Case ""
                    Return False
                Case "X"
                    Return True
                Case Else
                    Throw New Exception("Invalid Hierarchy active")
            End Select
        End Get
    End Property
    Public ReadOnly Property HierarchyDate() As String
        Get
            Return pDim.DATETO
        End Get
    End Property
    Public ReadOnly Property HierarchyDisaggregation() As BExHierarchyDisaggregation
        Get
            ' Below the version threshold HIER_DIS is ignored and Default is returned; unlike
            ' HierarchyActiveSettings, this check reads the connection without testing Connected
            ' first.
            If CommunicationFactory.SAPConnection.ServerVersion < "70014" Then
                Return BExHierarchyDisaggregation.Default
            End If

            ' Codes 1 to 4 map to the explicit disaggregation types; anything else, including
            ' empty, is Default.
            Select Case pDim.HIER_DIS
                Case "1"
                    Return BExHierarchyDisaggregation.None
                Case "2"
                    Return BExHierarchyDisaggregation.BottomUp
                Case "3"
                    Return BExHierarchyDisaggregation.TopDownNear
                Case "4"
                    Return BExHierarchyDisaggregation.TopDownFar
                Case Else
                    Return BExHierarchyDisaggregation.Default
            End Select
        End Get
    End Property
    Public ReadOnly Property HierarchyVersion() As String
        Get
            Return pDim.VERSION
        End Get
    End Property
    Public ReadOnly Property HierarchyName() As String
        Get
            Return pDim.HIENM

        End Get
    End Property
    Public ReadOnly Property HierarchySID() As String
        Get
            Return pDim.HIESID.ToString
        End Get
    End Property
    Public ReadOnly Property HierarchyNodePosition() As BExHierarchyNodePosition
        'Get the Nodeposition
        Get
            ' Only code "1" places nodes above their parent; every other value, including empty,
            ' means below.
            Select Case pDim.HRY_NODE_POSIT
                Case "1"
                    Return BExHierarchyNodePosition.AboveParent
                Case Else
                    Return BExHierarchyNodePosition.BelowParent
            End Select
        End Get
    End Property
    Public ReadOnly Property InfoObject() As String
        'Get the Infoobject
        Get
            Return Me.pDim.IOBJNM
        End Get
    End Property
    Public ReadOnly Property IsStructure() As Boolean
        Get
            ' Strict flag: "X" or "" only, anything else throws. ActiveSelection, Presentation,
            ' GetFilterText, GetMemberList and CreateFromDeSer all branch on this value, so the
            ' exception can surface through any of them.
            Select Case pDim.IS_STRUCTURE
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid IsStructure")
            End Select
        End Get
    End Property
    Public ReadOnly Property TLevelText(ByVal iIndex As Integer) As String
        'Get the short text of a level
        Get
            ' Linear search over the text levels; an index with no matching level yields an empty
            ' string rather than an error.
            For Each lvl As BExDeSer_TLevel In pDim.TLevels
                If lvl.TLEVEL = iIndex Then
                    Return lvl.TXTSH
                End If
            Next
            Return ""
        End Get
    End Property
    Public ReadOnly Property MaxTLevel() As Integer
        Get
            Return pDim.MAXTLEVEL
        End Get
    End Property
    Public ReadOnly Property MemberAccessMode() As BExMemberAccessMode
        Get
            ' One-letter codes map to access modes; any unknown or empty code falls back to
            ' Default.
            Select Case pDim.MEMBER_ACCESS_MODE
                Case "D"
                    Return BExMemberAccessMode.Dimension
                Case "Q"
                    Return BExMemberAccessMode.Query
                Case "A"
                    Return BExMemberAccessMode.Attributes
                Case "M"
                    Return BExMemberAccessMode.MasterData
                Case "P"
                    Return BExMemberAccessMode.CharacteristiRelation
                Case "T"
                    Return BExMemberAccessMode.TRex
                Case Else
                    Return BExMemberAccessMode.Default
            End Select
        End Get
    End Property
    Public ReadOnly Property Members() As BExMembers
        'Get the Members which are filtering the diemsions
        Get
            Return Me.pMembers
        End Get
    End Property
    Public ReadOnly Property MinTLevel() As Integer
        Get
            ' A MINTLEVEL of 0 is reported as 1; DrillToLevel uses this value to rebase level
            ' numbers.
            If pDim.MINTLEVEL = 0 Then
                Return 1
            Else
                Return pDim.MINTLEVEL
            End If
        End Get
    End Property
    Public ReadOnly Property NodeTypes() As BExNodeTypes
        'Current hierarchy negativ attributes
        Get
            Return Me.pNodeTypes
        End Get
    End Property
    Public ReadOnly Property Posit() As Integer
        'THE ZAEHLER
        Get
            Return pDim.POSIT
        End Get
    End Property
    Public ReadOnly Property PossiblePresentations() As System.Collections.IEnumerable
        'Get a collection of presentations items, which are possible for this dimension.
        'The items are of Data type BEXDimensionPresentation.
        Get
            ' None and Key are always offered; the three text-based styles are added only when at
            ' least one text length is supported.
            Dim ret As New ArrayList
            ret.Add(BExDimensionPresentation.None)
            ret.Add(BExDimensionPresentation.Key)
            If Me.SupportsText Then
                ret.Add(BExDimensionPresentation.KeyText)
                ret.Add(BExDimensionPresentation.TextKey)
                ret.Add(BExDimensionPresentation.Text)
            End If
            Return ret
        End Get
    End Property
    Public ReadOnly Property PossibleTextTypes() As System.Collections.IEnumerable
        'Get a collection of presentations items, which are possible for this dimension.
        'The items are of Data type BEXDimensionTextType
        Get
            ' Built in the order Default, Long, Middle, Short. Example: TXTSHFL = "Y" with the
            ' other two flags empty gives Default, Long, Middle.
            Dim ret As New ArrayList
            If Me.SupportsText Then
                ret.Add(BExDimensionTextType.Default)
            End If
            If Me.SupportsLongText Then
                ret.Add(BExDimensionTextType.Long)
            End If
            If Me.SupportsMiddleText Then
                ret.Add(BExDimensionTextType.Middle)
            End If
            If Me.SupportsShortText Then
                ret.Add(BExDimensionTextType.Short)
            End If
            Return ret
        End Get
    End Property
    Public ReadOnly Property PossibleSortTypes(Optional ByVal iSortObject As String = "") As System.Collections.IEnumerable
        'Get a collection of presentations items, which are possible for this dimension.
        'The items are of Data type BEXdimensionTextType
        Get
            Dim ret As New ArrayList
            Dim soj As String = iSortObject

            ' An empty sort object means the dimension's own InfoObject.
            If soj = "" Then
                soj = Me.InfoObject
            End If

            ' Text sorting depends on the text flags of whichever object is sorted: the dimension
            ' itself, or the named attribute. An attribute that cannot be found simply adds no
            ' Text entry.
            If Me.InfoObject = soj Then
                If Me.SupportsText Then
                    ret.Add(BExSortType.Text)
                End If
            Else
                Dim obj As BExAttribute = Me.Attributes.Item(soj)
                If Not obj Is Nothing Then
                    If obj.SupportsText Then
                        ret.Add(BExSortType.Text)
                    End If
                End If
            End If

            ' Key, Selection and Keyfigure are always offered; Hierarchy only while a hierarchy
            ' name is set.
            ret.Add(BExSortType.Key)
            If Me.HierarchyName <> String.Empty Then
                ret.Add(BExSortType.Hierarchy)
            End If
            ret.Add(BExSortType.Selection)
            ret.Add(BExSortType.Keyfigure)
            Return ret
        End Get
    End Property
    Public ReadOnly Property Presentation() As BExDimensionPresentation
        'Get the presentationstyle
        Get
            ' Many IOBJPRSNT codes collapse to the same style and differ only in text length,
            ' which TextType reports separately: for example E, F and G are all KeyText, while
            ' TextType reads them as Short, Middle and Long.
            Select Case pDim.IOBJPRSNT
                Case cChaprKeyText
                    Return BExDimensionPresentation.KeyText
                Case cChaprTextKey
                    Return BExDimensionPresentation.TextKey
                Case cChaprKey
                    Return BExDimensionPresentation.Key
                ' An empty code is valid only for structures, where it means Text; for an ordinary
                ' characteristic it throws.
                Case ""
                    If Me.IsStructure Then
                        Return BExDimensionPresentation.Text
                    Else
                        Throw New Exception("Invalid Presentation")
                    End If
                Case "1"
                    Return BExDimensionPresentation.Text
                Case "7"
                    Return BExDimensionPresentation.Text
                Case "5"
                    Return BExDimensionPresentation.Text
                Case "4"
                    Return BExDimensionPresentation.Text
                Case "E"
                    Return BExDimensionPresentation.KeyText
                Case "F"
                    Return BExDimensionPresentation.KeyText
                Case "G"
                    Return BExDimensionPresentation.KeyText
                Case "B"
                    Return BExDimensionPresentation.TextKey
                Case "C"
                    Return BExDimensionPresentation.TextKey
                Case "D"
                    Return BExDimensionPresentation.TextKey
                Case "6"
                    Return BExDimensionPresentation.None
                Case Else
                    Throw New Exception("Invalid Presentation")
            End Select
        End Get
    End Property
    Public ReadOnly Property PresentationText() As String
        'Get the corresponding to the presentationstyle of the dimension
        Get
            ' Delegates to the shared overload with the current Presentation, so an invalid
            ' IOBJPRSNT throws from Presentation first.
            Return PresentationText(Me.Presentation)
        End Get
    End Property
    Public Shared ReadOnly Property PresentationText(ByVal iPresentation As BExDimensionPresentation) As String
        'Get the corresponding to the a presentationstyle
        Get
            ' Only the five basic styles have a display text; the length-specific enum values
            ' (LongText, KeyAndTextLong and so on) throw.
            Select Case iPresentation
                Case BExDimensionPresentation.Key
                    Return BExAPITexts.Key
                Case BExDimensionPresentation.KeyText
                    Return BExAPITexts.KeyAndText
                Case BExDimensionPresentation.None
                    Return BExAPITexts.None
                Case BExDimensionPresentation.Text
                    Return BExAPITexts.Text
                Case BExDimensionPresentation.TextKey
                    Return BExAPITexts.TextAndKey
                Case Else
                    Throw New Exception("Invalid Presentation Text")
            End Select
        End Get
    End Property
    Public ReadOnly Property PresentationTextType() As String
        'Get the corresponding to the texttype of the dimension
        Get
            ' Delegates to the shared overload with the current TextType, which never throws, so
            ' every value reaching the shared mapping is one of its four cases.
            Return PresentationTextType(Me.TextType)
        End Get
    End Property
    Public Shared ReadOnly Property PresentationTextType(ByVal iTextType As BExDimensionTextType) As String
        'Get the corresponding to a texttype
        Get
            Select Case iTextType
                Case BExDimensionTextType.Default
                    Return BExAPITexts.Default
                Case BExDimensionTextType.Long
                    Return BExAPITexts.LongText
                Case BExDimensionTextType.Middle
                    Return BExAPITexts.MiddleText
                Case BExDimensionTextType.Short
                    Return BExAPITexts.ShortText
                Case Else
                    Throw New Exception("Invalid Presentation Text Type: " + iTextType.ToString)
            End Select
        End Get
    End Property
    Public ReadOnly Property Request() As BExRequest
        'Get the request the diminion belongs to
        Get
            Return Me.pRequest
        End Get
    End Property
    Public ReadOnly Property ResultSetAcessMode() As BExResultSetAcessMode
        'Get resultset acessmode
        Get
            ' Below the version threshold the mode is packed into the first character of FLAG2,
            ' and an empty FLAG2 means Default; from the threshold on, RS_ACCESS_MODE holds it.
            ' The codes 0, 1 and 2 are the same ones SetResultAccessMode sends.
            If CommunicationFactory.SAPConnection.ServerVersion < "70014" Then
                If pDim.FLAG2.Length = 0 Then
                    Return BExResultSetAcessMode.Default
                End If

                Select Case pDim.FLAG2(0)
                    Case "0"c
                        Return BExResultSetAcessMode.BookedValues
                    Case "1"c
                        Return BExResultSetAcessMode.ChaRelation
                    Case "2"c
                        Return BExResultSetAcessMode.MasterData
                    Case Else
                        Return BExResultSetAcessMode.Default
                End Select
            Else
                Select Case pDim.RS_ACCESS_MODE
                    Case "0"
                        Return BExResultSetAcessMode.BookedValues
                    Case "1"
                        Return BExResultSetAcessMode.ChaRelation
                    Case "2"
                        Return BExResultSetAcessMode.MasterData
                    Case Else
                        Return BExResultSetAcessMode.Default
                End Select
            End If
        End Get
    End Property
    Public ReadOnly Property SelectionMode() As BExSelectionMode
        'Get SelectionMode
        Get
            ' Below the version threshold SELECTION_MODE is not read at all.
            If CommunicationFactory.SAPConnection.ServerVersion < "70014" Then
                Return BExSelectionMode.Default
            Else
                Dim retval As BExSelectionMode
                ' The empty Case Else leaves retval at its zero value, which is [default], so
                ' unknown codes behave like a blank code.
                Select Case pDim.SELECTION_MODE
                    Case "", " "
                        retval = BExSelectionMode.Default
                    Case "P"
                        retval = BExSelectionMode.SingleValue
                    Case "S"
                        retval = BExSelectionMode.SelectOption
                    Case "I"
                        retval = BExSelectionMode.Interval
                    Case "M"
                        retval = BExSelectionMode.MultipleSingleValues
                    Case Else

                End Select
                Return retval
            End If
        End Get
    End Property
    Public ReadOnly Property SortDirection() As BExSortDirection
        'Get sortdirection
        Get
            ' Only A and D are valid; any other S_DIR throws. When a hierarchy was active at load
            ' time, this reads the hierarchy sort direction copied in by CreateFromDeSer.
            Select Case pDim.S_DIR
                Case "A"
                    Return BExSortDirection.Ascending
                Case "D"
                    Return BExSortDirection.Descending
                Case Else
                    Throw New Exception("SortDirection")
            End Select
        End Get
    End Property
    Public ReadOnly Property SortObject() As String
        'Get the sortobject
        Get
            Return pDim.S_OBJ
        End Get
    End Property
    Public ReadOnly Property SortType() As BExSortType
        'Get the sorttype
        Get
            ' S and F both report Selection; any other code throws. Sort sends the same letters,
            ' always using S for Selection.
            Select Case pDim.S_TYP
                Case "K"
                    Return BExSortType.Key
                Case "T"
                    Return BExSortType.Text
                Case "S", "F"
                    Return BExSortType.Selection
                Case "H"
                    Return BExSortType.Hierarchy
                Case "W"
                    Return BExSortType.Keyfigure
                Case Else
                    Throw New Exception("Invalid Sort Type")
            End Select
        End Get
    End Property
    Public ReadOnly Property StartLevel() As Integer
        'Get start level, if the hierarchy is filtering
        Get
            Return pDim.STRT_LVL
        End Get
    End Property
    Public ReadOnly Property Sumable() As Boolean
        'Get whether key figures are sumable
        Get
            ' Strict flag: "" or "X" only, anything else throws.
            Select Case Me.pDim.SUMABLE
                Case ""
                    Return False
                Case "X"
                    Return True
                Case Else
                    Throw New Exception("Invalid Summable")
            End Select
        End Get
    End Property
    Public ReadOnly Property Summation() As BExSuppressResult
        'Get Summation
        Get
            ' Reads the same NOSUMS code as SuppressResults, but maps any unknown or empty code to
            ' Never instead of throwing.
            Select Case pDim.NOSUMS
                Case "U"
                    Return BExSuppressResult.Always
                Case "C"
                    Return BExSuppressResult.Conditional
                Case Else
                    Return BExSuppressResult.Never
            End Select


        End Get
    End Property
    Public ReadOnly Property SupportsShortText() As Boolean
        Get
            ' A missing flag (empty) counts as supported; only the explicit cBOolFalse value
            ' disables the text length, and any other value throws.
            Select Case pDim.TXTSHFL
                Case "X"
                    Return True
                Case cBOolFalse
                    Return False
                Case ""
                    Return True
                Case Else
                    Throw New Exception("Invalide value of TXTSHFL")
            End Select
        End Get
    End Property
    Public ReadOnly Property SupportsMiddleText() As Boolean
        Get
            Select Case pDim.TXTMDFL
                Case "X"
                    Return True
                Case cBOolFalse
                    Return False
                Case ""
                    Return True
                Case Else
                    Throw New Exception("Invalide value of TXTMDFL")
            End Select
        End Get
    End Property
    Public ReadOnly Property SupportsLongText() As Boolean
        Get
            Select Case pDim.TXTLGFL
                Case "X"
                    Return True
                Case cBOolFalse
                    Return False
                Case ""
                    Return True
                Case Else
                    Throw New Exception("Invalide value of TXTSHFL")
            End Select
        End Get
    End Property
    Public ReadOnly Property SupportsText() As Boolean
        Get
            ' Or does not short-circuit, so all three flags are evaluated; an invalid value in any
            ' of them throws even when another flag is already True.
            Return SupportsLongText Or SupportsMiddleText Or SupportsShortText
        End Get
    End Property
    Public ReadOnly Property SuppressResults() As BExSuppressResult
        'Get whether empty results are suppresed
        Get
            ' Only an empty code is Never here; an unknown non-empty NOSUMS throws, whereas
            ' Summation would quietly return Never.
            Select Case Me.pDim.NOSUMS
                Case ""
                    Return BExSuppressResult.Never
                Case "U"
                    Return BExSuppressResult.Always
                Case "C"
                    Return BExSuppressResult.Conditional
                Case Else
                    Throw New Exception("Invalid Result Suppression in BExDimension,SuppressResults")
            End Select
        End Get
    End Property
    Public ReadOnly Property Text() As String
        'Get is the Texxt of the Dimension
        Get
            Return Me.pDim.IOBJTXT
        End Get
    End Property
    Public ReadOnly Property TextType() As BExDimensionTextType
        'Get the Texttype
        Get
            ' Gives the text length encoded in IOBJPRSNT, pairing with Presentation: for example F
            ' is KeyText with Middle, C is TextKey with Middle, and 5 is Text with Middle. The
            ' plain codes, 1, 6 and unknown codes all give Default.
            Select Case pDim.IOBJPRSNT
                Case cChaprKeyText, cChaprTextKey, cChaprKey
                    Return BExDimensionTextType.Default
                Case "G", "D", "4"
                    Return BExDimensionTextType.Long
                Case "F", "C", "5"
                    Return BExDimensionTextType.Middle
                Case "E", "B", "7"
                    Return BExDimensionTextType.Short
                Case Else
                    Return BExDimensionTextType.Default
            End Select
        End Get
    End Property
    Public ReadOnly Property Cumulation() As Boolean
        'Return whether the dimension is cumulated
        Get
            ' Only the exact flag "X" means cumulated.
            Return (pDim.CUMUL = "X")
        End Get
    End Property

    '- OPERATIONS ---------------
    Public Overloads Sub Collapse()
        'Collapses instance of BExDimension and brings it from the ROWS or COLUMNS on Slicer 
        Me.Expand(BExDimension.BExAxis.Slicer)

    End Sub

    ''' <summary>
    ''' Both Collapse overloads go through Expand with the Slicer axis, which sends a COLLAPSE
    ''' command with no AXIS value; the parent InfoObject is only sent when it is not empty.
    ''' </summary>
    Public Overloads Sub Collapse(ByVal iParentIobjnm As String)
        'Collapses instance of BExDimension and brings it from the ROWS or COLUMNS on Slicer with the possibility 
        'of deepening analysis data in the direction of a parent that is not the drilling direction.
        Me.Expand(BExDimension.BExAxis.Slicer, iParentIobjnm)
    End Sub
    ''' <summary>
    ''' Creates the child collections with a back-reference to this dimension; the record they
    ''' describe arrives later through CreateFromDeSer.
    ''' </summary>
    Friend Sub New(ByVal iRequest As BExRequest)
        'Constructor
        Me.pRequest = iRequest
        Me.pAtrs = New BExAttributes(Me)
        Me.pFilters = New BExFilters(Me)
        Me.pMembers = New BExMembers(Me)
        Me.pHierarchies = New BExHierarchies(Me)
        Me.pNodeTypes = New BExNodeTypes(Me)
        Me.pCharacteristicMembers = New BExCharacteristicMembers(Me)
    End Sub
    Friend Sub CreateFromDeSer(ByVal iDim As BExDeSer_Dim, ByVal iAtr() As BExDeSer_Atr, ByVal iCon() As BExDeSer_Con, ByVal iFac() As BExDeSer_Fac, ByVal iMem() As BExDeSer_Mem, ByVal iHrys() As BExDeSer_Hrys, ByVal iNodeTypes() As BExDeSer_NodeType)
        'Create Dimension from the XML Structure
        'The dimension coming from XML are allways Drilled Up / not cumulated, see BExRequest.OnBe.
        Me.pDim = iDim
        ' With an active hierarchy the hierarchy sort fields replace the normal ones, so
        ' SortObject, SortType and SortDirection then report the hierarchy sort.
        If Me.pDim.HRY_ACTIVE = "X" Then
            Me.pDim.S_OBJ = Me.pDim.HS_OBJ
            Me.pDim.S_TYP = Me.pDim.HS_TYP
            Me.pDim.S_DIR = Me.pDim.HS_DIR
        End If
        ' pDim must be assigned before this point because IsStructure, read just below, depends on
        ' it. Filters are built from the conditions and the fac records for this InfoObject.
        Me.pAtrs.CreateFromDeSer(iAtr)
        Me.pFilters.CreateFromDeSer(iCon, iFac, iDim.IOBJNM)
        If Me.IsStructure Then
            ' Only structures load their members from the XML records; for other dimensions
            ' pMembers stays as created in New.
            Me.pMembers.CreateFromDeSer(iMem, iDim.IOBJNM, iCon, iFac)

        End If
        Me.pHierarchies.CreateFromDeSer(iDim.HRYS)
        Me.pNodeTypes.CreateFromDeSer(iNodeTypes)

        ' Structures replace the characteristic members with a fresh collection holding one
        ' key/text tuple per Visible member; hidden and very hidden members are left out.
        If Me.IsStructure Then
            'Initialise characteristic Members
            Me.pCharacteristicMembers = New BExCharacteristicMembers(Me)
            For Each m As BExMember In Me.Members
                If m.Visiblity = BExMember.BExVisibility.Visible Then
                    Dim t As New BExCharacteristicMembers.KeyTextTuple
                    t.ChavlInt = m.ElementUID
                    t.ChavlExt = m.Member
                    t.Text = m.Text
                    Me.pCharacteristicMembers.AddCharacteristicMember(t)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Translates a read mode into the one-letter READ_MODE code that GetMemberList sends; any
    ''' other value throws.
    ''' </summary>
    Public Shared ReadOnly Property DimensionReadMode(ByVal iReadMode As BExDimensionReadMode) As String
        'Get the  the corresponding to the ReadMode
        Get
            Select Case iReadMode
                Case BExDimensionReadMode.DimensionTable
                    Return "D"
                Case BExDimensionReadMode.MasterdataTable
                    Return "M"
                Case BExDimensionReadMode.PostedValue
                    Return "Q"
                Case Else
                    Throw New Exception("Invalid Readmode: " + iReadMode.ToString)
            End Select
        End Get
    End Property
    Public Shared ReadOnly Property DimensionSortType(ByVal iSortType As BExDimension.BExSortType) As String
        'Get sortype text
        Get
            ' Maps each of the five sort types to its display text; any other value throws.
            Select Case iSortType
                Case BExSortType.Hierarchy
                    Return BExAPITexts.Hierarchy
                Case BExSortType.Key
                    Return BExAPITexts.Key
                Case BExSortType.Text
                    Return BExAPITexts.Text
                Case BExSortType.Selection
                    Return BExAPITexts.Selection
                Case BExSortType.Keyfigure
                    Return BExAPITexts.Keyfigure
                Case Else
                    Throw New Exception("Invalid DimensionSortType: " + iSortType.ToString)
            End Select
        End Get
    End Property
    Public ReadOnly Property DimensionSortType() As String
        'Get sortype text
        Get
            ' Goes through SortType, so an unknown S_TYP code throws before any text lookup.
            Return DimensionSortType(Me.SortType)
        End Get
    End Property
    Public Sub DrillToLevel(ByVal iLevel As String)
        'Drill to level
        Dim param As New BExParameter
        Dim lvl As Integer
        Dim strLevel As String

        ' Not used by the parse below, which relies on Int32.Parse's own number handling.
        Dim format As New NumberFormatInfo
        'parse the new level
        Try
            ' A numeric level is rebased so that the lowest level counts as 1. Example: iLevel "3"
            ' with MinTLevel 2 sends "2"; with MinTLevel 1 it sends "3".
            lvl = Int32.Parse(iLevel)
            strLevel = (lvl - Me.MinTLevel + 1).ToString
        Catch ex1 As FormatException
            ' Text that is not a number is sent unchanged as the level.
            strLevel = iLevel
        Catch ex2 As ArgumentException
            strLevel = iLevel
        End Try


        'build the parameter
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        ' ThrowServerStateNeeded has already run, so the command is only assembled once the server
        ' state has been checked.
        param.Add("CMD", "DRILL_TO_LEVEL")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("LEVEL", strLevel)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)


        'drill
        Me.Request.DataProvider.Application.Process(param)
    End Sub
    Public Overloads Sub Expand(ByVal iAxis As BExAxis, ByVal iParentIobjnm As String)
        'Drill a Dimension to another axis
        Dim param As New BExParameter
        Dim an As String
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()
        'Create the corresponding parameter
        Select Case iAxis
            Case BExAxis.Columns
                an = cAxisX
                param.Add("AXIS", an)
                param.Add("CMD", "EXPAND")
            Case BExAxis.Rows
                an = cAxisY
                param.Add("AXIS", an)
                param.Add("CMD", "EXPAND")
            Case BExAxis.Slicer
                param.Add("CMD", "COLLAPSE")
            Case Else
                ' An unrecognised axis returns after the server-state check but before anything is
                ' sent.
                Return
        End Select

        'Do the communication work
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        ' The parent InfoObject is optional; the one-argument overload passes an empty string, so
        ' no PARENT_IOBJNM is sent.
        If Not iParentIobjnm = "" Then
            param.Add("PARENT_IOBJNM", iParentIobjnm)
        End If
        Me.Request.DataProvider.Application.Process(param)
    End Sub
    Public Overloads Sub Expand(ByVal iAxis As BExAxis)
        'Drill a Dimension to another axis
        Me.Expand(iAxis, "")
    End Sub
    Public Overloads Function GetFilterText(ByVal iMaxLen As Integer) As String
        'Getfiltertext
        'Get the filtered members with the current ranges used
        If Me.IsStructure Then
            Return Me.pMembers.GetFilterText(iMaxLen)
        Else
            Return Me.pFilters.GetFilterText(iMaxLen, pDim.IOBJPRSNT)
        End If
    End Function
    Public Overloads Function GetFilterText(ByVal iMaxLen As Integer, ByVal iPresentationStyle As BExDimensionPresentation) As String
        'Getfiltertext
        'Get the filtered members with the override of preentationstyle

        If Me.IsStructure Then
            Return Me.pMembers.GetFilterText(iMaxLen)
        Else
            ' The basic styles are turned back into their one-character codes, except Text, which
            ' passes the word "TEXT"; None and the length-specific styles fall back to the
            ' dimension's own IOBJPRSNT code.
            Select Case iPresentationStyle
                Case BExDimensionPresentation.Key
                    Return Me.pFilters.GetFilterText(iMaxLen, cChaprKey)
                Case BExDimensionPresentation.KeyText
                    Return Me.pFilters.GetFilterText(iMaxLen, cChaprKeyText)
                Case BExDimensionPresentation.Text
                    Return Me.pFilters.GetFilterText(iMaxLen, "TEXT")
                Case BExDimensionPresentation.TextKey
                    Return Me.pFilters.GetFilterText(iMaxLen, cChaprTextKey)
                Case Else
                    Return Me.pFilters.GetFilterText(iMaxLen, Me.pDim.IOBJPRSNT)
            End Select
        End If
    End Function
    ''' <summary>
    ''' Returns a table with one row per member, in one of two layouts. Structures yield a single
    ''' Object column of BExMember objects. Other dimensions yield a CharacteristicValue column plus
    ''' a string column, filled from the backend's XML answer. A limit of 0 means no row limit.
    ''' </summary>
    Public Function GetMemberList(ByVal iTextType As BExDimensionTextType, ByVal iPresentation As BExDimensionPresentation, ByVal iReadMode As BExDimensionReadMode, ByVal iMaxRow As Integer) As DataTable
        'GetMemberList  

        Dim paramText As String
        Dim rs As String = "", bytearray(0) As Byte
        Dim param As BExParameter
        Dim reader As New XmlDocument
        Dim chainodes As XmlNodeList
        Dim childnodes As XmlNodeList

        Dim ch As XmlNode
        Dim chi As XmlNode

        Dim ret As New Data.DataTable
        Dim c As Integer

        If Me.IsStructure Then
            ' return tje members
            Dim mem As BExMember
            Dim row As DataRow

            ' The column is named after the InfoObject and typed Object so that it can hold
            ' BExMember instances.
            ret.Columns.Add(Me.InfoObject).DataType = GetType(Object)
            For Each mem In Me.Members
                ' Very hidden members are skipped and do not count toward the row limit.
                If mem.Visiblity <> BExMember.BExVisibility.VeryHidden Then

                    row = ret.NewRow

                    row(Me.InfoObject) = mem


                    ' The counter rises before the limit test, so with iMaxRow = 2 the third
                    ' eligible member ends the loop before being added, leaving two rows.
                    c = c + 1
                    If (c > iMaxRow) And (iMaxRow <> 0) Then Exit For
                    ret.Rows.Add(row)

                End If
            Next
        Else
            'not SetructureElementmember
            'Return the Values from Member List
            ' Build the paramter
            param = New BExParameter
            ' Each READ_MODE code comes from DimensionReadMode; an unsupported read mode throws
            ' there before any backend call.
            param.Add("INFOCUBE", 0, Me.Request.Properties.InfoCube) 'BEX_INFOCUBE
            param.Add("DIMENSION", 0, Me.InfoObject) 'BEX_DIMENSION
            param.Add("READ_MODE", 0, Me.DimensionReadMode(iReadMode)) 'BEX_READ_MODE
            param.Add("HANDLE", 0, Request.Handle)
            param.Add("APPLICATION", 0, "GET_MEMBERS") 'BEX_APPLICATION
            param.Add("HANDLE", 0, Request.Handle)
            param.Add("MAX_ROW", 0, iMaxRow.ToString)

            paramText = param.ToString

            Me.Request.DataProvider.Application.BackendCall(paramText, rs, bytearray, False)
            ' An empty answer returns a table with no columns at all, not an empty two-column
            ' table.
            If rs <> "" Then
                reader.LoadXml(rs)
                chainodes = reader.GetElementsByTagName("item")

                ' build the result table
                ret.Columns.Add(Me.InfoObject).DataType = GetType(CharacteristicValue)
                ' The second column is named "" for Key and KeyText and SORTCRITERIA for every
                ' other presentation; its content is chosen separately further down.
                If (iPresentation = BExDimensionPresentation.Key) Or (iPresentation = BExDimensionPresentation.KeyText) Then
                    ret.Columns.Add("", GetType(String))    'first node
                Else
                    ret.Columns.Add("SORTCRITERIA", GetType(String))    'first node
                End If

                For Each ch In chainodes
                    Dim row As DataRow
                    Dim chainus As CharacteristicValue

                    row = ret.NewRow
                    ' Each row's value object carries the requested text type and presentation, so
                    ' its ToString already renders the display text.
                    chainus = New CharacteristicValue(iTextType, iPresentation)

                    childnodes = ch.ChildNodes
                    'hand the internal key
                    For Each chi In childnodes
                        'chavl Int
                        If chi.Name.EndsWith("INT") Then
                            ' Children are matched by name suffix, in this order. The exact
                            ' CHAVL_INT_NC and CHAVL_EXT_NC names end in NC rather than INT or
                            ' EXT, so they fall through to their own branches. The CHATEXT
                            ' exclusion keeps a name ending in EXT from being taken as the
                            ' external key.
                            chainus.CharacteristicValueInternal = chi.InnerText
                        ElseIf chi.Name = CharacteristicValue.CHAVL_INT_NC Then
                            chainus.CharacteristicValueInternalNotCompounded = chi.InnerText
                        ElseIf chi.Name.EndsWith("EXT") AndAlso Not chi.Name.EndsWith(CharacteristicValue.CHATEXT) Then
                            chainus.CharacteristicValueExternal = chi.InnerText
                        ElseIf chi.Name = CharacteristicValue.CHAVL_EXT_NC Then
                            chainus.CharacteristicValueExternalNotCompounded = chi.InnerText
                        ElseIf chi.Name.EndsWith("TXTSH") Then
                            chainus.ShortText = chi.InnerText
                        ElseIf chi.Name.EndsWith("TXTLG") Then
                            chainus.LongText = chi.InnerText
                        ElseIf chi.Name.EndsWith("TXTMD") Then
                            chainus.MiddleText = chi.InnerText
                        End If
                    Next

                    c = c + 1
                    ' Same limit rule as the structure branch; the row being built when the limit
                    ' is passed is discarded.
                    If (c > iMaxRow) And (iMaxRow <> 0) Then Exit For
                    row(0) = chainus

                    Dim sortColumnContent As String

                    'insert second column for sort order or keys
                    Select Case iPresentation
                        ' Key-first styles sort by the external key and text-first styles by the
                        ' rendered text; any other presentation falls back to the external key.
                        Case BExDimensionPresentation.Key, _
                             BExDimensionPresentation.KeyText, _
                             BExDimensionPresentation.KeyAndTextshort, _
                             BExDimensionPresentation.KeyAndTextMiddle, _
                             BExDimensionPresentation.KeyAndTextLong
                            sortColumnContent = chainus.CharacteristicValueExternal
                        Case BExDimensionPresentation.Text, _
                             BExDimensionPresentation.TextKey, _
                             BExDimensionPresentation.LongText, _
                             BExDimensionPresentation.MiddleText, _
                             BExDimensionPresentation.ShortText, _
                             BExDimensionPresentation.TextAndKeyShort, _
                             BExDimensionPresentation.TextAndKeyMiddle, _
                             BExDimensionPresentation.TextAndKeyLong
                            sortColumnContent = chainus.Text
                        Case Else
                            sortColumnContent = chainus.CharacteristicValueExternal
                    End Select

                    row(1) = sortColumnContent
                    ret.Rows.Add(row)
                Next
            End If
        End If

        Return ret

    End Function
    Friend Function Serialize(ByVal iOnlyResult As Boolean) As BExDeSer_Dim
        'Serialize result
        If iOnlyResult Then
            'drop the name
            Dim tempdim As BExDeSer_Dim
            ' With iOnlyResult the IOBJTXT name is blanked before the record is handed back;
            ' otherwise pDim is returned as stored.
            tempdim = Me.pDim
            tempdim.IOBJTXT = ""
            Return tempdim
        Else
            Return Me.pDim
        End If
    End Function
    Public Sub SetDrillState(ByVal iPosition As String, ByVal iState As String, Optional ByVal iDrillState As String = Nothing, Optional ByVal iDataRow As String = Nothing, Optional ByVal iDataColumn As String = Nothing)
        'Set drill state
        Dim param As New BExParameter
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        'build the parameter
        param.Add("CMD", "SET_DRILL_STATE")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("POSITION", iPosition)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        ' The drill state, data row and data column are sent only together: if any one of them is
        ' Nothing, none of the three is added.
        If iDrillState IsNot Nothing AndAlso iDataRow IsNot Nothing _
           AndAlso iDataColumn IsNot Nothing Then
            param.Add("DRILL_STATE", iDrillState)
            param.Add("DATA_ROW", iDataRow)
            param.Add("DATA_COLUMN", iDataColumn)
        End If

        'run function
        Me.Request.DataProvider.Application.Process(param)

    End Sub
    ''' <summary>
    ''' Sends the hierarchy choice with ACTIVE as "X" or empty; version and date are added only when
    ''' non-empty.
    ''' </summary>
    Friend Sub SetHierarchy(ByVal iHierarchyName As String, ByVal iActive As Boolean, ByVal iVersion As String, ByVal iDate As String)
        'Set hierarchy
        Dim param As New BExParameter
        Dim active As String
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        If iActive Then
            active = "X"
        Else
            active = ""
        End If

        'build the parameter

        param.Add("CMD", "SET_HIERARCHY")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("ACTIVE", active)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("HIERARCHY_NAME", iHierarchyName)
        If iVersion <> "" Then
            param.Add("HIERARCHY_VERSION", iVersion)
        End If
        If iDate <> "" Then
            param.Add("HIERARCHY_DATE", iDate)
        End If
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)


        'run function
        Me.Request.DataProvider.Application.Process(param)

    End Sub
    Public Sub SetHierarchyState(ByVal iHierarchyState As BExHierarchyState)
        'Activate or deactivate Hierarchy

        Dim param As New BExParameter
        Dim s As String

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        ' Any state other than Active, including an undefined enum value, is sent as an empty
        ' ACTIVE flag.
        If iHierarchyState = BExHierarchyState.Active Then
            s = "X"
        Else
            s = ""
        End If

        'Build the parameter
        param.Add("CMD", "SET_HIERARCHY_STATE")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("ACTIVE", s)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        'run the function
        Me.Request.DataProvider.Application.Process(param)
    End Sub

    Public Sub SetNavigationState(ByVal iAxis As BExAxis, ByVal iPosition As Integer)
        'Set the navigation state of the dimension

        Dim s As String = "", param As New BExParameter

        ' Columns and rows use the same X and Y letters as the AXIS field; Slicer and any
        ' undefined axis are sent as an empty AXIS.
        Select Case iAxis
            Case BExDimension.BExAxis.Columns
                s = "X"
            Case BExDimension.BExAxis.Rows
                s = "Y"
            Case BExDimension.BExAxis.Slicer
                s = ""
        End Select

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        param.Add("CMD", "SET_NAV_STATE")
        ' ALL is always sent with an empty value alongside the position.
        param.Add("ALL", "")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("AXIS", s)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("POSITION", iPosition.ToString)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)

        Me.Request.DataProvider.Application.Process(param)
    End Sub

    Public Sub SetHierarchyState(ByVal iActive As Boolean)
        'Activate or deactivate Hierarchy

        Dim param As New BExParameter
        Dim s As String = ""
        If iActive Then s = "X"

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        'Build the parameter
        param.Add("CMD", "SET_HIERARCHY_STATE")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("ACTIVE", s)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        'run the function
        Me.Request.DataProvider.Application.Process(param)
    End Sub
    Public Sub SetPresentation(ByVal iPresentation As BExDimensionPresentation)
        'Set Presentation of the Dimension
        Dim param As New BExParameter
        Dim p As String

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        ' Each presentation value has its own keyword, including the length-specific ones that the
        ' Presentation getter never returns.
        Select Case iPresentation
            Case BExDimensionPresentation.KeyText
                p = "KEY_TEXT"
            Case BExDimensionPresentation.TextKey
                p = "TEXT_KEY"
            Case BExDimensionPresentation.Key
                p = "KEY"
            Case BExDimensionPresentation.None
                p = "NONE"
            Case BExDimensionPresentation.Text
                p = "TEXT"
            Case BExDimensionPresentation.KeyAndTextLong
                p = "KEY_TEXT_LG"
            Case BExDimensionPresentation.KeyAndTextMiddle
                p = "KEY_TEXT_MD"
            Case BExDimensionPresentation.KeyAndTextshort
                p = "KEY_TEXT_SH"
            Case BExDimensionPresentation.LongText
                p = "TEXT_LG"
            Case BExDimensionPresentation.MiddleText
                p = "TEXT_MD"
            Case BExDimensionPresentation.ShortText
                p = "TEXT_SH"
            Case BExDimensionPresentation.TextAndKeyLong
                p = "TEXT_KEY_LG"
            Case BExDimensionPresentation.TextAndKeyMiddle
                p = "TEXT_KEY_MD"
            Case BExDimensionPresentation.TextAndKeyShort
                p = "TEXT_KEY_SH"
            Case Else
                ' An undefined presentation returns after the server-state check without sending a
                ' command.
                Return 'invaid presentation
        End Select

        param.Add("CMD", "SET_PRESENTATION")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("PRESENTATION", p)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)

        Me.Request.DataProvider.Application.Process(param)
    End Sub
    Public Sub SetResultSuppression(ByVal iSuppressResult As BExSuppressResult)
        'Set ResultSuppression


        Dim param As New BExParameter
        Dim s As String

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        ' An undefined suppression value returns without sending anything.
        Select Case iSuppressResult
            Case BExSuppressResult.Always
                s = "ALWAYS"
            Case BExSuppressResult.Conditional
                s = "CONDITIONAL"
            Case BExSuppressResult.Never
                s = "NEVER"
            Case Else
                Return
        End Select

        param.Add("CMD", "SET_SUPPRESSION")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("RESULT_SUPPRESSION", s)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)

        Me.Request.DataProvider.Application.Process(param)

    End Sub
    Public Sub SetResultAccessMode(ByVal iAccessMode As BExResultSetAcessMode)
        'Set result access mode


        Dim param As New BExParameter
        Dim s As String = ""
        ' These codes are the ones ResultSetAcessMode reads back. Default and any undefined value
        ' send an empty RESULT_ACCESS, and this mapping runs before the server-state check.
        Select Case iAccessMode
            Case BExResultSetAcessMode.BookedValues
                s = "0"
            Case BExResultSetAcessMode.ChaRelation
                s = "1"
            Case BExResultSetAcessMode.Default
                s = ""
            Case BExResultSetAcessMode.MasterData
                s = "2"
        End Select
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        param.Add("CMD", "SET_RESULT_ACCESS")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("RESULT_ACCESS", s)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)

        Me.Request.DataProvider.Application.Process(param)

    End Sub
    Public Sub SetCumulation(ByVal iCumulated As Boolean)
        'Set Cumulation
        Dim param As New BExParameter

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        param.Add("CMD", "SET_CUMULATION")
        param.Add("IOBJNM", Me.InfoObject)
        ' ACTIVE is "X" to cumulate and empty to stop.
        If iCumulated Then
            param.Add("ACTIVE", "X")
        Else
            param.Add("ACTIVE", "")
        End If
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        Me.Request.DataProvider.Application.Process(param)
    End Sub

    Public Sub SetDetailOnSelection(ByVal iActive As Boolean)
        'Activate or deactivate 'Details on Selection' for the Dimension
        Dim param As New BExParameter
        ' IIf returns Object, which is converted back to the "X" or empty string assigned here.
        Dim active As String = IIf(iActive, "X", "")
        Dim detailOnSel As String = ""

        Me.Request.DataProvider.Application.ThrowServerStateNeeded()

        'Build the parameter
        param.Add("CMD", "SET_DETAIL_ON_SELECTION")
        param.Add("IOBJNM", Me.InfoObject)
        param.Add("ACTIVE", active)
        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)
        'run the function
        Me.Request.DataProvider.Application.Process(param)
    End Sub

    Public Sub Sort(ByVal iSortType As BExSortType, Optional ByVal iDirection As BExSortDirection = BExSortDirection.Ascending, Optional ByVal iObject As String = "")
        'Sort the dimension


        Dim param As New BExParameter
        Dim p As String
        Dim d As String = ""
        Me.Request.DataProvider.Application.ThrowServerStateNeeded()


        ' The letters match those read by SortType; an undefined sort type returns before any
        ' command is built.
        Select Case iSortType
            Case BExSortType.Hierarchy
                p = "H"
            Case BExSortType.Key
                p = "K"
            Case BExSortType.Text
                p = "T"
            Case BExSortType.Selection
                p = "S"
            Case BExSortType.Keyfigure
                p = "W"
            Case Else
                Return
        End Select

        ' An undefined direction leaves d empty.
        Select Case iDirection
            Case BExSortDirection.Ascending
                d = "A"
            Case BExSortDirection.Descending
                d = "D"
        End Select

        ' A Selection sort never sends the sort object or a direction. Example: Sort(Selection,
        ' Descending, "A1") sends only CMD, IOBJNM, SORT_TYPE S and the provider and workbook
        ' names.
        If iObject <> "" And p <> "S" Then
            param.Add("ATTRINM", iObject)
        End If

        param.Add("CMD", "SORT")

        ' A key figure sort names the structure member in iObject instead of this InfoObject, so
        ' IOBJNM is omitted. Example: Sort(Keyfigure, Descending, "M1") sends ATTRINM M1,
        ' STRUCTURE_MEMBER M1, SORT_TYPE W and SORT_DIRECTION D.
        If iSortType = BExSortType.Keyfigure Then
            param.Add("STRUCTURE_MEMBER", 1, iObject)

        Else
            param.Add("IOBJNM", Me.InfoObject)

        End If
        param.Add("SORT_TYPE", p)
        If p <> "S" Then
            param.Add("SORT_DIRECTION", d)
        End If

        param.Add("DATA_PROVIDER", Me.Request.DataProvider.Name)
        param.Add("WORKBOOK_NAME", Me.Request.DataProvider.Application.Name)


        'run function
        Me.Request.DataProvider.Application.Process(param)

    End Sub


    '- TYPE DEFINITIONS --------------
    Public Class CharacteristicValue

        ' MEMBER

        Friend Shared TXTLG As String = "TXTLG"
        ''' <summary>
        ''' GetMemberList matches child elements against CHAVL_INT_NC and CHAVL_EXT_NC exactly and
        ''' uses CHATEXT to exclude a name; the key and text fields there are matched by suffix
        ''' literals instead.
        ''' </summary>
        Friend Shared TXTSH As String = "TXTSH"
        Friend Shared TXTMD As String = "TXTMD"
        Friend Shared CHATEXT As String = "CHATEXT"
        Friend Shared CHAVL_EXT As String = "CHAVL_EXT"
        Friend Shared CHAVL_EXT_NC As String = "CHAVL_EXT_NC"
        Friend Shared CHAVL_INT As String = "CHAVL_INT"
        Friend Shared CHAVL_INT_NC As String = "CHAVL_INT_NC"

        ''' <summary>
        ''' The text fields stay Nothing until set; ToString treats Nothing and the empty string
        ''' differently when choosing the default text.
        ''' </summary>
        Private pChavlInt As String
        Private pChavlIntNc As String
        Private pChavlExt As String
        Private pChavlExtNc As String
        Private pTextShort As String
        Private pTextMiddle As String
        Private pTextLong As String
        ''' <summary>
        ''' The presentation and text type fixed at construction decide how ToString, and therefore
        ''' Text and a DataTable cell, render this value.
        ''' </summary>
        Private pPresentation As BExDimensionPresentation
        Private pTextType As BExDimensionTextType

        ' PROPERTY

        Public Property CharacteristicValueExternal() As String
            Get
                Return Me.pChavlExt
            End Get
            Set(ByVal Value As String)
                Me.pChavlExt = Value
            End Set
        End Property
        Public Property CharacteristicValueExternalNotCompounded() As String
            Get
                Return Me.pChavlExtNc
            End Get
            Set(ByVal Value As String)
                Me.pChavlExtNc = Value
            End Set
        End Property
        Public Property CharacteristicValueInternal() As String
            Get
                Return Me.pChavlInt
            End Get
            Set(ByVal Value As String)
                Me.pChavlInt = Value
            End Set
        End Property
        Public Property CharacteristicValueInternalNotCompounded() As String
            Get
                Return Me.pChavlIntNc
            End Get
            Set(ByVal Value As String)
                Me.pChavlIntNc = Value
            End Set
        End Property
        Public Property LongText() As String
            Get
                Return Me.pTextLong
            End Get
            Set(ByVal Value As String)
                Me.pTextLong = Value
            End Set
        End Property
        Public Property MiddleText() As String
            Get
                Return Me.pTextMiddle
            End Get
            Set(ByVal Value As String)
                Me.pTextMiddle = Value
            End Set
        End Property
        Public Property ShortText() As String
            Get
                Return Me.pTextShort
            End Get
            Set(ByVal Value As String)
                Me.pTextShort = Value
            End Set
        End Property
        Public ReadOnly Property Text() As String
            'get long text
            Get
                ' Text is the same rendered string as ToString, so it includes the key when the
                ' presentation asks for it.
                Return Me.ToString()
            End Get
        End Property

        ' METHOD

        Public Sub New()
            'constructor
            Me.pTextType = BExDimensionTextType.Default
            ' The parameterless form renders the best available text alone.
            Me.pPresentation = BExDimensionPresentation.Text
        End Sub
        Public Sub New(ByVal iTextType As BExDimensionTextType, ByVal iPresentation As BExDimensionPresentation)
            'Create with texttype and presentation
            Me.pTextType = iTextType
            Me.pPresentation = iPresentation
        End Sub
        ''' <summary>
        ''' Overrides Object.ToString, so a call through an Object reference, such as a DataTable
        ''' cell, also returns this description.
        ''' </summary>
        Public Overrides Function ToString() As String
            'cast to Text
            Dim t As String = ""
            Dim k As String

            ' build the description text
            If Me.pTextType = BExDimensionTextType.Default Then
                ' With the Default text type, the first text that is not Nothing wins, long before
                ' middle; a short text must also be non-empty, and failing all three the external
                ' key stands in. A long text set to "" still wins and leaves the text empty.
                If Not Me.pTextLong Is Nothing Then
                    t = Me.pTextLong
                ElseIf Not Me.pTextMiddle Is Nothing Then
                    t = Me.pTextMiddle
                ElseIf (Not Me.pTextShort Is Nothing) AndAlso (Me.pTextShort <> "") Then
                    t = Me.pTextShort
                Else
                    t = Me.pChavlExt
                End If
            End If
            If Me.pPresentation <> BExDimensionPresentation.Key Then
                ' An explicit text type picks exactly that length, but only when the default pass
                ' did not already fill in a text.
                If t = "" Then
                    If Me.pTextType = BExDimensionTextType.Long Then
                        t = Me.pTextLong
                    ElseIf Me.pTextType = BExDimensionTextType.Middle Then
                        t = Me.pTextMiddle
                    ElseIf Me.pTextType = BExDimensionTextType.Short Then
                        t = Me.pTextShort
                    End If
                End If
            Else
                ' Key presentation never shows text.
                t = ""
            End If

            If Me.pPresentation <> BExDimensionPresentation.Text Then
                ' The key is shown for every presentation except pure Text.
                k = Me.pChavlExt
            Else
                k = ""
            End If

            'assamble both texts
            If Me.pPresentation = BExDimensionPresentation.Key Then
                ' Example: external key A1, long text Alpha, Default text type: KeyText gives
                ' "A1[Alpha]", TextKey gives "Alpha[A1]", Key gives "A1", and Text gives "Alpha".
                Return k
            ElseIf Me.pPresentation = BExDimensionPresentation.Text Then
                Return t
            ElseIf Me.pPresentation = BExDimensionPresentation.KeyText Then
                Return k & "[" & t & "]"
            ElseIf Me.pPresentation = BExDimensionPresentation.TextKey Then
                Return t & "[" & k & "]"
            Else
                ' The length-specific and None presentations render as an empty string.
                Return ""
            End If
        End Function
    End Class

    ' ENUMERATIONS

    Public Enum BExActiveSelection As Integer
        'Type of how a dimension does not allow selecting a slice
        None  'None
        [Single] 'Single slice is available
        Multiple 'Muliple members are selectable
    End Enum
    Public Enum BExAxis As Integer
        'Type of positions of diemnsins on a table
        Rows  'Rows
        Columns 'Columns
        Slicer 'Slicer
    End Enum
    ''' <summary>
    ''' Only Text, Key, TextKey, KeyText and None are produced by the Presentation getter and
    ''' accepted by PresentationText; the length-specific values are understood only by
    ''' SetPresentation and by GetMemberList's sort column.
    ''' </summary>
    Public Enum BExDimensionPresentation As Integer
        Text = 0
        Key
        TextKey
        KeyText
        LongText
        MiddleText
        None
        ShortText
        TextAndKeyShort
        TextAndKeyMiddle
        TextAndKeyLong
        KeyAndTextshort
        KeyAndTextMiddle
        KeyAndTextLong
    End Enum
    ''' <summary>
    ''' Translated to the backend's one-letter read mode by DimensionReadMode.
    ''' </summary>
    Public Enum BExDimensionReadMode As Integer
        'Read from what kind of data
        PostedValue
        DimensionTable
        MasterdataTable
    End Enum
    ''' <summary>
    ''' Default is the last value, so the zero value of this enum is Short; the CharacteristicValue
    ''' constructors therefore set the text type explicitly.
    ''' </summary>
    Public Enum BExDimensionTextType As Integer
        'How is the description of the dimension made up
        [Short]
        Middle
        [Long]
        [Default]
    End Enum
    Public Enum BExHierarchyActiveSettings As Integer
        [Default]
        Fix
        ActiveMandatory
        ActiveAndHierarchyMandatory
    End Enum
    Public Enum BExHierarchyDisaggregation As Integer
        [Default]
        None
        BottomUp
        TopDownNear
        TopDownFar
    End Enum
    Public Enum BExHierarchyNodePosition As Integer
        'Position of Parent besides the Nodes
        BelowParent
        AboveParent
    End Enum
    Public Enum BExHierarchyState As Integer
        'State of the Hierarchy
        Active
        Inactive
    End Enum
    Public Enum BExMemberAccessMode As Integer
        Attributes
        Query
        Dimension
        CharacteristiRelation
        TRex
        MasterData
        [Default]
    End Enum
    ''' <summary>
    ''' Default is set to 3, and BookedValues restarts the numbering at 0, so ChaRelation is 1 and
    ''' MasterData is 2.
    ''' </summary>
    Public Enum BExResultSetAcessMode As Integer
        'Accessmode for the Dimension
        [Default] = 3  'Invalid
        BookedValues = 0  'BEX_RESULT_SET_ACCESS_BOOKED_VALUES
        ChaRelation  'BEX_RESULT_SET_ACCESS_CHA_RELATION
        MasterData  'BEX_RESULT_SET_ACCESS_MASTER_DATA
    End Enum
    ''' <summary>
    ''' MultipleSingleValues is pinned to 5 while the other values run from 0 to 3; SelectionMode
    ''' relies on [default] being the zero value.
    ''' </summary>
    Public Enum BExSelectionMode As Integer
        [default]
        SingleValue
        SelectOption
        Interval
        MultipleSingleValues = 5
    End Enum
    Public Enum BExSortDirection As Integer
        'Diretions for sorting Dimensions
        Ascending  'Sort direction ascending
        Descending 'Sort direction descending
    End Enum
    ''' <summary>
    ''' Sort and SortType translate these to and from the letters H, K, S, T and W.
    ''' </summary>
    Public Enum BExSortType As Integer
        'Types for sorting Dimensions
        Hierarchy 'Sort type hierarchy
        Key 'Sort type key
        Selection 'Sort type selection
        Text  'Sort type text
        Keyfigure
    End Enum
    ''' <summary>
    ''' Never is the zero value, which matches Summation's fallback for unknown codes.
    ''' </summary>
    Public Enum BExSuppressResult As Integer
        Never
        Conditional
        Always
    End Enum

End Class
