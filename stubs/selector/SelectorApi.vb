' Stand-in for the outside value-help selector API (an assembly of the front end that cannot
' be had here): the context the library builds for a value help, the selections it reads back,
' the interfaces the library implements for structure members, and the value-help parameters of
' variables. Only the members the library calls. The dialog itself is in SelUIDialog.vb.

Namespace com.sap.bi.et.selector.api

    Public Enum SELTPresentation
        Key
        Text
        KeyAndText
        TextAndKey
        KeyText = KeyAndText
        TextKey = TextAndKey
    End Enum

    Public Enum SELTSupport
        SELTSupportNo
        SELTSupportYes
    End Enum

    Public Enum SELTProcessResult
        SELTProcessedOK
        SELTProcessedError
    End Enum

    Public Enum SELTCaller
        Planning
        HistoryValueHelp
        StructureMembers
    End Enum

    ''' <summary>
    ''' In the order of the library's BExDimension.BExMemberAccessMode, with which the library
    ''' compares it.
    ''' </summary>
    Public Enum SELTReadMode
        Attribute
        Query
        Dimension_or_Cube
        Relation
        TRex_Search
        Master_Data
        Default_Read_Mode
    End Enum

    Public Enum SELTMultiplicity
        None
        [Single]
        Multiple
    End Enum

    Public Enum SELTSelectorType
        [Single]
        Multiple
    End Enum

    Public Enum SELTLowHighFlag
        Empty
        Low_Selection
    End Enum

    Public Interface ISelHierarchy
    End Interface
    Public Interface ISelHierarchies
    End Interface
    Public Interface ISelHierNodeValue
    End Interface
    Public Interface ISelHierNodeValues
    End Interface
    Public Interface ISelPersonalValues
    End Interface
    Public Interface ISelSelectionConditions
    End Interface
    Public Interface ISelHierSelectionConditions
    End Interface
    Public Interface ISelAttributes
    End Interface
    Public Interface ISelVariables
    End Interface
    Public Interface ISelVariable
    End Interface

    Public Class SelPersFilterCondition
    End Class

    Public Interface ISelInfoObject
        ReadOnly Property Name() As String
        Property HierMultiplicity() As SELTMultiplicity
        Property ValueMultiplicity() As SELTMultiplicity
        Property RangeMultiplicity() As SELTMultiplicity
        Property IsHierarchyActive() As Boolean
        Property AllowExcludeOption() As Boolean
        Property AllowRestrictions() As Boolean
        Property SessionHandle() As String
        Property ReadMode() As SELTReadMode
        ReadOnly Property IsTimeDependent() As Boolean
        ReadOnly Property IsStructureTimeDependent() As Boolean
    End Interface

    Public Interface ISelAttribute
        ReadOnly Property AllowValueHelp() As Boolean
        Property AllowValues() As Boolean
    End Interface

    Public Interface ISelSelectedValue
        Property ValueLowExt() As String
        Property ValueLowText() As String
    End Interface

    Public Interface ISelFullSelectedValue
        Inherits ISelSelectedValue
        Property ValueLowInt() As String
        Property ValueLowIntNC() As String
        Property ValueLowExtNC() As String
        Property ValueHighInt() As String
        Property ValueHighIntNC() As String
        Property ValueHighExt() As String
        Property ValueHighText() As String
        Property ValueOperator() As String
        Property ValueSign() As String
        Property HierName() As String
        Property HierText() As String
        Property HierDateTo() As String
        Property HierDateToExt() As String
        Property HierDateToText() As String
        Property NodeIObjName() As String
        Property InfoObjectName() As String
        Property LowFlag() As Integer
        Property HighFlag() As Integer
        Property HierNameFlag() As SELTLowHighFlag
        Property HierDateToFlag() As SELTLowHighFlag
    End Interface

    Public Interface ISelFullSelectedValues
        Inherits IEnumerable
        Function CreateSelectedValue() As ISelFullSelectedValue
        Sub Add(ByVal iValue As ISelFullSelectedValue)
        Sub Clear()
        ReadOnly Property Count() As Integer
    End Interface

    Public Interface ISelSelectionValues
        Sub Add(ByVal iSelectionValue As ISelSelectionValue)
        ReadOnly Property Count() As Integer
        Function Contains(ByVal iKey As String) As Boolean
        Function CreateSelectionValues() As ISelSelectionValues
        Default ReadOnly Property Item(ByVal iIndex As Integer) As ISelSelectionValue
        Default ReadOnly Property Item(ByVal iKey As String) As ISelSelectionValue
        Sub Remove(ByVal iSelectionValue As ISelSelectionValue)
    End Interface

    Public Interface ISelContext
        ReadOnly Property SelectionObject() As ISelInfoObject
        Property Selections() As ISelFullSelectedValues
        Property DisplayFormat() As SELTPresentation
        Property SelectorType() As SELTSelectorType
        Property ValueSource() As ISelGetMetaData
        Property AllowExpandCollapse() As Boolean
    End Interface

    Public Interface ISelGetMetaData
        Sub BindValues(ByVal cDataGrid As System.Windows.Forms.DataGrid, ByVal iInfoObject As ISelInfoObject)
        Sub ValidateHierSelections(ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByRef iSelValues As ISelFullSelectedValues)
        ReadOnly Property SupportsValidations() As SELTSupport
        ReadOnly Property FavouritesCOM() As ISelPersonalValues
        Function FetchValues(ByVal iInfoObjectName As String) As Boolean
        ReadOnly Property HierNodeValuesCOM() As ISelHierNodeValues
        ReadOnly Property HierSearchResultsCOM() As ISelSelectionValues
        ReadOnly Property HistoryCOM() As ISelPersonalValues
        Sub LoadChildNodes(ByVal iInfoObject As ISelInfoObject, ByVal cParentNode As ISelHierNodeValue, ByVal iSelectionConditions As ISelSelectionConditions, Optional ByVal iHierarchy As ISelHierarchy = Nothing)
        Function LoadHierarchies(ByVal iInfoObjectName As String, ByVal cHierarchies As ISelHierarchies) As SELTProcessResult
        Function LoadInfoObject(ByVal iInfoObjectName As String, ByVal cInfoObject As ISelInfoObject) As SELTProcessResult
        Sub LoadSettings(ByVal cInfoObject As ISelInfoObject)
        Sub LoadValues(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, Optional ByVal iReturnValues As Boolean = False)
        Function MergeValues() As Boolean
        Sub SaveHistory(ByVal iInfoObject As ISelInfoObject)
        Sub SaveSettings(ByVal iInfoObject As ISelInfoObject)
        ReadOnly Property SearchResultsCOM() As ISelSelectionValues
        ReadOnly Property SupportsAttributes() As SELTSupport
        ReadOnly Property SupportsFavourites() As SELTSupport
        ReadOnly Property SupportsHierNodes() As SELTSupport
        ReadOnly Property SupportsHierSearch() As SELTSupport
        ReadOnly Property SupportsHistory() As SELTSupport
        ReadOnly Property SupportsSearch() As SELTSupport
        ReadOnly Property SupportsSettings() As SELTSupport
        ReadOnly Property SupportsThreading() As Boolean
        ReadOnly Property SupportsValues() As SELTSupport
        ReadOnly Property SupportsVariables() As SELTSupport
        ReadOnly Property ValuesCOM() As ISelSelectionValues
        Sub LoadVariables(ByVal iInfoObject As ISelInfoObject)
        ReadOnly Property VariablesCOM() As ISelVariables
        Sub LoadHierSearchResults(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelHierSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, ByVal iHierarchy As ISelHierarchy)
        Sub LoadSearchResults(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, Optional ByVal iReturnValues As Boolean = False)
        Sub SaveFavourites(ByVal iInfoObject As ISelInfoObject, Optional ByVal iValueSetType As String = "F")
        Sub LoadFavourites(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions As SelPersFilterCondition(), Optional ByVal iValueSetType As String = "F")
        Sub LoadHistory(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions As SelPersFilterCondition(), Optional ByVal bFlagAllowContainsPattern As Boolean = False)
        Function LoadFavouriteChildren(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions As SelPersFilterCondition(), ByVal iValueSetId As String) As ISelPersonalValues
        Sub SaveUserFavourites(ByVal iInfoObject As ISelInfoObject, ByVal iPersonalValues As ISelPersonalValues, ByVal iValueSetId As String, ByVal iValueSetText As String)
        Sub LoadHierNodes(ByVal iInfoObject As ISelInfoObject, ByVal iHierachy As ISelHierarchy, ByVal iSelectionConditions As ISelSelectionConditions, Optional ByVal iReturnValues As Boolean = False, Optional ByVal iWithRestNodes As Boolean = False)
        Sub DeleteFavourites(ByVal iInfoObject As ISelInfoObject, ByVal iDeleteValues As ISelPersonalValues, Optional ByVal iValueSetType As String = "F", Optional ByVal iValueSetId As String = Nothing)
        Function CreateNewVariable() As ISelVariable
        ReadOnly Property HierHistoryCOM() As ISelPersonalValues
        Sub LoadHierHistory(ByVal cInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByVal iSelConditions As SelPersFilterCondition())
        Sub SaveHierHistory(ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy)
        ReadOnly Property SupportsHierHistory() As SELTSupport
        Sub ValidateInputString(ByVal iStringValue As String, ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByRef eSelValues As ISelFullSelectedValues, ByRef eErrorValues As ISelFullSelectedValues, ByRef eErrorString As String)
        Sub ValidateVariableValues(ByVal iVariables As ISelVariables, ByVal iInfoObject As ISelInfoObject, ByRef eSelValues As ISelFullSelectedValues)
        Sub GetValuesForVariables(ByVal iInfoObject As ISelInfoObject, ByVal iVariables As ISelVariables, ByRef eSelValues As ISelFullSelectedValues)
        ReadOnly Property SupportsContextFreeVariableConversion() As SELTSupport
    End Interface

    Public Interface ISelSelectionValue
        Function AttributeKey(ByVal iAttributeName As String) As String
        Function AttributeText(ByVal iAttributeName As String) As String
        Property ChildrenCOM() As ISelSelectionValues
        Property IsLeafNode() As Boolean
        ReadOnly Property DisplayText() As String
        ReadOnly Property InternalValue() As String
        Property LongText() As String
        Property MediumText() As String
        Property NodeIObjName() As String
        Property ShortText() As String
        Property TechName() As String
        ReadOnly Property InternalValueNC() As String
        ReadOnly Property ExternalValueNC() As String
    End Interface

    ''' <summary>
    ''' One picked value or range.
    ''' </summary>
    Public Class SelFullSelectedValue
        Implements ISelFullSelectedValue

        Public Property ValueLowExt As String Implements ISelSelectedValue.ValueLowExt
        Public Property ValueLowText As String Implements ISelSelectedValue.ValueLowText
        Public Property ValueLowInt As String Implements ISelFullSelectedValue.ValueLowInt
        Public Property ValueLowIntNC As String Implements ISelFullSelectedValue.ValueLowIntNC
        Public Property ValueLowExtNC As String Implements ISelFullSelectedValue.ValueLowExtNC
        Public Property ValueHighInt As String Implements ISelFullSelectedValue.ValueHighInt
        Public Property ValueHighIntNC As String Implements ISelFullSelectedValue.ValueHighIntNC
        Public Property ValueHighExt As String Implements ISelFullSelectedValue.ValueHighExt
        Public Property ValueHighText As String Implements ISelFullSelectedValue.ValueHighText
        Public Property ValueOperator As String = "EQ" Implements ISelFullSelectedValue.ValueOperator
        Public Property ValueSign As String = "I" Implements ISelFullSelectedValue.ValueSign
        Public Property HierName As String Implements ISelFullSelectedValue.HierName
        Public Property HierText As String Implements ISelFullSelectedValue.HierText
        Public Property HierDateTo As String Implements ISelFullSelectedValue.HierDateTo
        Public Property HierDateToExt As String Implements ISelFullSelectedValue.HierDateToExt
        Public Property HierDateToText As String Implements ISelFullSelectedValue.HierDateToText
        Public Property NodeIObjName As String Implements ISelFullSelectedValue.NodeIObjName
        Public Property InfoObjectName As String Implements ISelFullSelectedValue.InfoObjectName
        Public Property LowFlag As Integer Implements ISelFullSelectedValue.LowFlag
        Public Property HighFlag As Integer Implements ISelFullSelectedValue.HighFlag
        Public Property HierNameFlag As SELTLowHighFlag Implements ISelFullSelectedValue.HierNameFlag
        Public Property HierDateToFlag As SELTLowHighFlag Implements ISelFullSelectedValue.HierDateToFlag
    End Class

    Public Class SelFullSelectedValues
        Implements ISelFullSelectedValues

        Private pValues As New List(Of ISelFullSelectedValue)

        Public Function CreateSelectedValue() As ISelFullSelectedValue Implements ISelFullSelectedValues.CreateSelectedValue
            Return New SelFullSelectedValue()
        End Function

        Public Sub Add(ByVal iValue As ISelFullSelectedValue) Implements ISelFullSelectedValues.Add
            pValues.Add(iValue)
        End Sub

        Public Sub Clear() Implements ISelFullSelectedValues.Clear
            pValues.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer Implements ISelFullSelectedValues.Count
            Get
                Return pValues.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pValues.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The characteristic a value help runs for, and how values may be picked.
    ''' </summary>
    Public Class SelInfoObject
        Implements ISelInfoObject, ISelAttribute

        Private pName As String

        Public Sub New(ByVal iName As String)
            pName = iName
        End Sub

        Public ReadOnly Property Name() As String Implements ISelInfoObject.Name
            Get
                Return pName
            End Get
        End Property

        Public Property InfoProvider As String
        Public Property HierarchyName As String
        Public Property HierarchyVersion As String
        Public Property HierarchyDate As Date
        Public Property HierMultiplicity As SELTMultiplicity = SELTMultiplicity.Multiple Implements ISelInfoObject.HierMultiplicity
        Public Property ValueMultiplicity As SELTMultiplicity = SELTMultiplicity.Multiple Implements ISelInfoObject.ValueMultiplicity
        Public Property RangeMultiplicity As SELTMultiplicity = SELTMultiplicity.Multiple Implements ISelInfoObject.RangeMultiplicity
        Public Property IsHierarchyActive As Boolean Implements ISelInfoObject.IsHierarchyActive
        Public Property AllowExcludeOption As Boolean = True Implements ISelInfoObject.AllowExcludeOption
        Public Property AllowRestrictions As Boolean Implements ISelInfoObject.AllowRestrictions
        Public Property SessionHandle As String Implements ISelInfoObject.SessionHandle
        Public Property ReadMode As SELTReadMode = SELTReadMode.Default_Read_Mode Implements ISelInfoObject.ReadMode
        Public Property IsTimeDependent As Boolean Implements ISelInfoObject.IsTimeDependent
        Public Property IsStructureTimeDependent As Boolean Implements ISelInfoObject.IsStructureTimeDependent
        Public Property AllowValueHelp As Boolean = True Implements ISelAttribute.AllowValueHelp
        Public Property AllowValues As Boolean = True Implements ISelAttribute.AllowValues
    End Class

    Public Class SelContext
        Implements ISelContext

        Private pSelectionObject As SelInfoObject

        Public Sub New(ByVal iCaller As SELTCaller, ByVal iSelectionObject As SelInfoObject)
            Caller = iCaller
            pSelectionObject = iSelectionObject
        End Sub

        Public ReadOnly Property Caller As SELTCaller

        Public ReadOnly Property SelectionObject() As ISelInfoObject Implements ISelContext.SelectionObject
            Get
                Return pSelectionObject
            End Get
        End Property

        Public Property Selections As ISelFullSelectedValues = New SelFullSelectedValues() Implements ISelContext.Selections
        Public Property DisplayFormat As SELTPresentation Implements ISelContext.DisplayFormat
        Public Property SelectorType As SELTSelectorType = SELTSelectorType.Multiple Implements ISelContext.SelectorType
        Public Property ValueSource As ISelGetMetaData Implements ISelContext.ValueSource
        Public Property AllowExpandCollapse As Boolean = True Implements ISelContext.AllowExpandCollapse
    End Class

    Public NotInheritable Class SELContextFactory

        Private Sub New()
        End Sub

        Public Shared Function GetDefaultContext(ByVal iCaller As SELTCaller, ByVal iInfoObject As String, Optional ByVal iInfoProvider As String = Nothing, _
                                                 Optional ByVal iHierarchyName As String = Nothing, Optional ByVal iHierarchyVersion As String = Nothing, _
                                                 Optional ByVal iHierarchyDate As Date = Nothing, Optional ByVal iHierarchyNode As String = "", _
                                                 Optional ByVal iHierarchySID As String = Nothing) As SelContext
            Dim lObject As New SelInfoObject(iInfoObject)
            lObject.InfoProvider = iInfoProvider
            lObject.HierarchyName = iHierarchyName
            lObject.HierarchyVersion = iHierarchyVersion
            lObject.HierarchyDate = iHierarchyDate
            If iCaller = SELTCaller.HistoryValueHelp Then
                lObject.ValueMultiplicity = SELTMultiplicity.Single
                lObject.RangeMultiplicity = SELTMultiplicity.None
            End If
            Return New SelContext(iCaller, lObject)
        End Function
    End Class

    Public NotInheritable Class SELConvert

        Private Sub New()
        End Sub

        Public Shared Property IsReadModePRequired As Boolean
    End Class

    Public NotInheritable Class SelGetMetaData

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The planning values a value help offers besides master data.
        ''' </summary>
        Public Shared lDtTable As System.Data.DataTable
    End Class

    ''' <summary>
    ''' The value-help parameters of a variable.
    ''' </summary>
    Public Class SelVHParameters

        Public Structure Sel_VarId
            Public VNAM As String
            Public HANDLE As String
        End Structure

        Public Structure Sel_Hierarchy
            Public DATETO As String
            Public DATETOFLAG As String
            Public HIENM As String
            Public HIENMFLAG As String
            Public HIESID As Integer
            Public SVER As String
            Public VERSION As String
            Public VERSIONFLAG As String
        End Structure

        Public Structure Sel_NodeDr
            Public FLAG As String
            Public HIESID As Integer
            Public NODELEVEL As Integer
            Public RETURNLEVEL As Integer
            Public SID As Integer
            Public SNID As Integer
            Public SVER As Integer
        End Structure

        Public Structure Sel_NodeDescription
            Public BUFL As String
            Public EXCL As String
            Public HIEUNIQUE As String
            Public RESOLVE As String
            Public SVER As String
            Public HIESID As Integer
            Public MAXLEVEL As Integer
            Public RETURNL_C As Integer
            Public NodeDrs() As Sel_NodeDr
        End Structure

        Public Structure Sel_RangeSID
            Public HIGH As String
            Public HIGHFLAG As String
            Public KEYFL As String
            Public LOW As String
            Public LOWFLAG As String
            Public OPT As String
            Public SIGN As String
            Public SIDHIGH As Integer
            Public SIDLOW As Integer
        End Structure

        Public Structure Sel_Range
            Public KEYFL1 As String
            Public Range() As Sel_RangeSID
        End Structure

        Public Structure Sel_Sids
            Public RSSID As Integer
        End Structure

        Public Structure Sel_TablDr
            Public KEYFL As String
            Public TABFIELD As String
            Public TABLNM As String
        End Structure

        Public Structure Sel_SelDr
            Public CHANM As String
            Public CONSTSEL As String
            Public CUM_USED As String
            Public FDIBFL As String
            Public FEMS As String
            Public FEMSN As String
            Public LOCK As String
            Public NCUM_USED As String
            Public SELTYP As String
            Public STRUC As String
            Public CHANMID As Integer
            Public SID As Integer
            Public NODEDR As Sel_NodeDescription
            Public RANGE As Sel_Range
            Public EqSids() As Sel_Sids
            Public TableDr() As Sel_TablDr
        End Structure

        Public Structure Sel_VHParameters
            Public F4_MODE As String
            Public F4_TYPE As String
            Public INFOPROV As String
            Public IOBJNM As String
            Public KEY_DATE As String
            Public PRSNT1 As String
            Public VAR_ID As Sel_VarId
            Public Hierarchies() As Sel_Hierarchy
            Public SelDr() As Sel_SelDr
        End Structure

        Private pParameters As Sel_VHParameters

        Public Sub New(ByVal iParameters As Sel_VHParameters)
            pParameters = iParameters
        End Sub

        Public ReadOnly Property Parameters() As Sel_VHParameters
            Get
                Return pParameters
            End Get
        End Property
    End Class

End Namespace

Namespace com.sap.bi.et.selector.dialog
End Namespace
