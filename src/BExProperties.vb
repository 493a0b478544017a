Option Strict On
Option Explicit On 

''' <summary>
''' Wrapper class for API user. This class gives information about properties of the current query and the workbook/Webapplication.
''' </summary>
''' <remarks></remarks>
<Microsoft.VisualBasic.ComClass(BExProperties.ClassId, BExProperties.InterfaceId, BExProperties.EventsId)> _
Public Class BExProperties

#Region "Class Id"
    ''' <summary>
    ''' These GUIDs fix the COM identity of the class, its interface and its events. Changing
    ''' them breaks clients registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "E9DF6404-3EAB-417C-A4E2-EE0E05C8F609"
    Public Const InterfaceId As String = "34A9C84B-2049-4E6B-AEE6-7CB73B040412"
    Public Const EventsId As String = "B01FEA95-5625-444D-8390-2C227DAEFF62"
#End Region

#Region "Constants"
    ''' <summary>
    ''' Property IDs as they arrive in BExDeSer_Properties.ID. They are used as Hashtable keys
    ''' with exact string comparison, so the leading zeros are part of the key.
    ''' </summary>
    Private Const cPropertyCurrencyTranslationName As String = "0000000106"
    Private Const cPropertyTargetCurrency As String = "0000000105"
    Private Const cPropertyCurrencyTranslationType As String = "0000000112"
    Private Const cPropertyDisplayDocumentLinksOnData As String = "0000000023"
    Private Const cPropertyDisplayDocumentLinksOnMasterData As String = "0000000022"
    Private Const cPropertyDisplayDocumentLinksOnMetaData As String = "0000000021"
    Private Const cPropertyDisplayDragAndRelateLinks As String = "0000000030"
    Private Const cPropertyDisplayScalingFactors As String = "0000000101"
    Private Const cPropertyFlatList As String = "0000000010"
    Private Const cPropertyInfoCube As String = "0000010003"
    Private Const cPropertyNoZero As String = "0000000108"
    Private Const cPropertyNoInput As String = "0000005000"
    Private Const cPropertyQuery As String = "0000010004"
    Private Const cPropertyQuery_COMPUID As String = "0000010002"
    Private Const cPropertyUniversalHierActiveOnRows As String = "0000000040"
    Private Const cPropertyUniversalHierActiveOnCols As String = "0000000041"
    Private Const cPropertyUniversalHierStartLevelRows As String = "0000000042"
    Private Const cPropertyUniversalHierStartLevelColumns As String = "0000000043"
    Private Const cPropertyQueryAuthor As String = "0000010005"
    Private Const cPropertyQueryModifiedUser As String = "0000010006"
    Private Const cPropertyQueryKeyDate As String = "0000010007"
    Private Const cPropertyQueryModifiedTime As String = "0000010008"
    Private Const cPropertyQueryDescription As String = "0000009001"
    Private Const cPropertyQueryLastRefreshed As String = "0000010010"
    Private Const cPropertyResultPosition As String = "0000000104"
    Private Const cPropertyRolluptime As String = "0000010012"
    Private Const cPropertySignPresentation As String = "0000000102"
    Private Const cPropertySuppressRepeatedKeyValues As String = "0000000100"
    Private Const cPropertyStr1Suppression As String = "0000000120"
    Private Const cPropertyStr2Suppression As String = "0000000121"
    Private Const cPropertySystemUser As String = "0000010011"
    Private Const cPropertyZeroPresentation As String = "0000000109"
    Private Const cPropertyZeroText As String = "0000000113"
    Private Const cPropertyTempQuery As String = "0000000256"
#End Region

#Region "Enums"
    ''' <summary>
    ''' Enum for setting the value of the ZeroSuppression in the class BExProperties in combination with the enum BExZeroSuppressionAxis.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExZeroSuppression
        ''' <summary>
        ''' The enums are visible to COM callers with implicit values counting from 0.
        ''' Reordering them changes the numbers callers pass, and several getters fall back to
        ''' whichever member has value 0.
        ''' </summary>
        Active
        AllValuesEqaulZero
        None
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the ZeroSuppressionAxis in the class BExProperties in combination with the enum BExZeroSuppression.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExZeroSuppressionAxis
        RowsAndColumns
        Rows
        Columns
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the ZeroPresentation in the class BExProperties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExZeroPresentation
        Display
        NoUnit
        Clear
        Text
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the ResultPositionColumns in the class BExProperties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExResultPositionColumns
        Bottom
        Top
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the ResultPositionRows in the class BExProperties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExResultPositionRows
        Left
        Right
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the SignPresentation in the class BExProperties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExSignPresentation
        [Default]
        Before
        After
        Bracket
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the ListFormat in the class BExProperties.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExListFormat
        Flat
        Olap
    End Enum
    ''' <summary>
    ''' Enum for setting the value of the TempQuery in the class BExProperties.
    ''' </summary>
    Public Enum BExTempQuery
        ''' <summary>
        ''' Stored codes "0", "1" and "2" map in order to these members.
        ''' </summary>
        [false]
        TrueNew
        TrueModified
    End Enum
    Public Enum BExCurrencyTranslationType
        Original
        Query
    End Enum
#End Region

#Region "Private Members"
    ''' <summary>
    ''' The raw array from the last CreateFromDeSer, duplicates included. pTable holds the
    ''' lookup form, keyed by property ID.
    ''' </summary>
    Private pProperties() As BExDeSer_Properties
    Private pRequest As BExRequest
    Private pTable As System.Collections.IDictionary

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Leaves pRequest as Nothing. Every setter and the fallback in Serialize dereference
    ''' pRequest, so such an instance can only read properties loaded through CreateFromDeSer.
    ''' </summary>
    Friend Sub New()
        pTable = New Hashtable
    End Sub
    Friend Sub New(ByVal iRequest As BExRequest)
        pTable = New Hashtable
        pRequest = iRequest
    End Sub
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Function for getting the currency translation type. If the translation type exists the method returns a string with this translation type. If it
    ''' does not exit, the function returns an empty string.
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks></remarks>

    Public Function CurrencyTranslationType() As String
        ' if existing Currency Translaction Type return currency type else just return empty string
        If pTable.Contains(cPropertyCurrencyTranslationType) Then
            ' Returns the raw code, such as "3". CurrTranslationType and
            ' ConsiderQueryDefinitonForCurrency give the decoded form of the same entry.
            Return pTable(cPropertyCurrencyTranslationType).ToString
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Intialize the object with the properties.
    ''' </summary>
    ''' <param name="iPropties"></param>
    ''' <remarks></remarks>
    Public Sub CreateFromDeSer(ByVal iPropties() As BExDeSer_Properties)
        Dim vProperty As BExDeSer_Properties
        Dim vIsQuery As Boolean

        ' Kept as given, so Serialize hands back this same array. If iPropties is Nothing, For
        ' Each throws after both pProperties and pTable are already replaced, leaving an empty
        ' table.
        pProperties = iPropties
        ' Table clearing. For properties which are changed after the first time the hashtable was filled.
        pTable = New Hashtable
        ' The first entry for an ID wins. Later duplicates stay in pProperties, which
        ' Serialize returns, but are not visible through the getters. A Nothing key makes the
        ' Hashtable throw ArgumentNullException.
        For Each vProperty In iPropties
            If Not pTable.Contains(vProperty.ID) Then
                pTable.Add(vProperty.ID, vProperty.VALUE)
                If vProperty.ID = cPropertyQuery Then
                    vIsQuery = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Serialize the the content to provide it to the caller.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Serialize() As BExDeSer_Properties()
        ' The fallback runs only when CreateFromDeSer has never run. It builds a minimal set
        ' from the data provider and caches it, so later calls return this same array even if
        ' the data provider changes. It dereferences pRequest, so it throws on an instance
        ' built with the parameterless constructor.
        If (pProperties Is Nothing) Then
            ' The upper bound of 1 gives two slots: the query at 0 and the InfoCube at 1.
            pProperties = New BExDeSer_Properties(1) {}
            With pProperties
                pProperties.SetValue(New BExDeSer_Properties With {.ID = cPropertyQuery, .VALUE = pRequest.DataProvider.Query}, 0)
                pProperties.SetValue(New BExDeSer_Properties With {.ID = cPropertyInfoCube, .VALUE = pRequest.DataProvider.InfoCube}, 1)
            End With
        End If
        Return pProperties
    End Function

#Region "SetXYZ"
    'Setter methods associated with emnums and the saved values.
    ''' <summary>
    ''' Set the Currency Translation parameter.
    ''' </summary>
    ''' <param name="iTargetCurrency"></param>
    ''' <param name="iTranslationMethod"></param>
    ''' <param name="iConsiderQueryDefinition"></param>
    ''' <remarks></remarks>
    Public Sub SetCurrencyTranslation(ByVal iTargetCurrency As String, ByVal iTranslationMethod As String, ByVal iConsiderQueryDefinition As Boolean)
        Dim vParameter As New BExParameter
        Dim vConsiderQueryModus As String

        ' This overload has no show-original flag: considering the query sends "3", otherwise
        ' "0".
        If iConsiderQueryDefinition Then
            vConsiderQueryModus = "3"
        Else
            vConsiderQueryModus = "0"
        End If
        vParameter.Add("CMD", "CURRENCY_CONVERSION")
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("TARGET_CURRENCY", iTargetCurrency)
        vParameter.Add("CUR_CONV_METHOD", iTranslationMethod)
        vParameter.Add("CUR_CONV_TYPE", vConsiderQueryModus)
        ' Setters only send a command and never touch pTable. The getters show a change only
        ' after CreateFromDeSer is called again with fresh data.
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the Currency translation parameter.
    ''' </summary>
    ''' <param name="iConsiderQueryDefinition"></param>
    ''' <remarks></remarks>
    Public Sub SetCurrencyTranslation(ByVal iConsiderQueryDefinition As Boolean)
        Dim vParameter As New BExParameter
        Dim lCurrencyModifier As String
        ' This overload sends only the command, the mode and the workbook name, without a data
        ' provider, target currency or method. True sends "1" and false sends "0".
        If iConsiderQueryDefinition Then
            lCurrencyModifier = "1"
        Else
            lCurrencyModifier = "0"
        End If
        vParameter.Add("CMD", "CURRENCY_CONVERSION")
        vParameter.Add("CUR_CONV_TYPE", lCurrencyModifier)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the Currency translation parameter.
    ''' </summary>
    ''' <param name="iTargetCurrency"></param>
    ''' <param name="iTranslationMethod"></param>
    ''' <param name="iConsiderQueryDefinition"></param>
    ''' <param name="iShowOriginal"></param>
    ''' <remarks></remarks>
    Public Sub SetCurrencyTranslation(ByVal iTargetCurrency As String, ByVal iTranslationMethod As String, ByVal iConsiderQueryDefinition As Boolean, ByVal iShowOriginal As Boolean)
        Dim vParameter As New BExParameter()
        Dim vConsiderQueryModus As String
        ' CUR_CONV_TYPE packs two flags. Consider query and show original gives "1", consider
        ' query only gives "3", show original only gives "0", and neither gives "2".
        ' CurrTranslationType and ConsiderQueryDefinitonForCurrency decode these same four
        ' codes, so a value set here reads back as set.
        If iConsiderQueryDefinition Then
            vParameter.Add("QUERY_DEFINITION", "X")
            If iShowOriginal Then vConsiderQueryModus = "1" Else vConsiderQueryModus = "3"
        Else
            If iShowOriginal Then vConsiderQueryModus = "0" Else vConsiderQueryModus = "2"
        End If
        vParameter.Add("CMD", "CURRENCY_CONVERSION")
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("TARGET_CURRENCY", iTargetCurrency)
        vParameter.Add("CUR_CONV_METHOD", iTranslationMethod)

        vParameter.Add("CUR_CONV_TYPE", vConsiderQueryModus)

        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set options for display links.
    ''' </summary>
    ''' <param name="iDisplay"></param>
    ''' <remarks></remarks>
    Public Sub SetDisplayLinksForDocumentsOnData(ByVal iDisplay As Boolean)
        Dim vParameter As New BExParameter
        Dim DisplayLinks As String
        ' Boolean flags go to the server as "X" for true and an empty string for false. The
        ' getters test for "X" in the same way.
        If iDisplay Then DisplayLinks = "X" Else DisplayLinks = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("SHOW_TRAN_DOCUMENTS", DisplayLinks)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set options for display links.
    ''' </summary>
    ''' <param name="iDisplay"></param>
    ''' <remarks></remarks>
    Public Sub SetDisplayLinksForDocumentsOnMasterData(ByVal iDisplay As Boolean)
        Dim vParameter As New BExParameter
        Dim DisplayLinks As String
        If iDisplay Then DisplayLinks = "X" Else DisplayLinks = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("SHOW_MAST_DOCUMENTS", DisplayLinks)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set options for display links.
    ''' </summary>
    ''' <param name="iDisplay"></param>
    ''' <remarks></remarks>
    Public Sub SetDisplayLinksForDocumentsOnMetaData(ByVal iDisplay As Boolean)
        Dim vParameter As New BExParameter
        Dim DisplayLinks As String
        If iDisplay Then DisplayLinks = "X" Else DisplayLinks = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("SHOW_META_DOCUMENTS", DisplayLinks)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set options for Drag and Relate links.
    ''' </summary>
    ''' <param name="iDisplay"></param>
    ''' <remarks></remarks>
    Public Sub SetDisplayLinksForDragAndRelate(ByVal iDisplay As Boolean)
        Dim vParameter As New BExParameter
        Dim DisplayLinks As String
        If iDisplay Then DisplayLinks = "X" Else DisplayLinks = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("SHOW_BOR_OBJECTS", DisplayLinks)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the scaling factor. If iDisplay is true, this method set the scaling factor.
    ''' </summary>
    ''' <param name="iDisplay"></param>
    ''' <remarks></remarks>
    Public Sub SetDisplayScalingFactor(ByVal iDisplay As Boolean)
        Dim vParameter As New BExParameter
        Dim DisplayScalingFactor As String
        If iDisplay Then DisplayScalingFactor = "X" Else DisplayScalingFactor = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("SHOW_SCALING_FACTORS", DisplayScalingFactor)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Switch the modus of the sheet to input-ready and a immediately data upload.
    ''' </summary>
    ''' <param name="iNoInput"></param>
    ''' <remarks></remarks>
    Public Sub SetAllowInput(ByVal iNoInput As Boolean)
        Dim vParameter As New BExParameter
        Dim NoInput As String
        ' True sends ACTIVE "X" and false sends an empty string.
        If iNoInput Then NoInput = "X" Else NoInput = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("CMD", "SET_INPUT_MODE")
        vParameter.Add("ACTIVE", NoInput)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the supress repeated key value.
    ''' </summary>
    ''' <param name="iSuppress"></param>
    ''' <remarks></remarks>
    Public Sub SetSupppressRepeatedKeyValues(ByVal iSuppress As Boolean)
        Dim vParameter As New BExParameter
        Dim lSupress As String
        If iSuppress Then lSupress = "X" Else lSupress = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("CMD", "SET_NOMULTTXT")
        vParameter.Add("NOMULTTXT", lSupress)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the list format.
    ''' </summary>
    ''' <param name="iListFormat"></param>
    ''' <remarks></remarks>
    Public Sub SetListFormat(ByVal iListFormat As BExListFormat)
        Dim vParameter As New BExParameter
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        ' A value outside the enum adds no FLAT_LIST entry. ACTIVE "X" is sent in every case.
        Select Case iListFormat
            Case BExListFormat.Flat
                vParameter.Add("FLAT_LIST", "X")
            Case BExListFormat.Olap
                vParameter.Add("FLAT_LIST", "")
        End Select
        vParameter.Add("ACTIVE", "X")
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the result position column.
    ''' </summary>
    ''' <param name="iResultPosition"></param>
    ''' <remarks></remarks>
    Public Sub SetResultPositionColumns(ByVal iResultPosition As BExResultPositionColumns)
        Dim vParameter As New BExParameter
        Dim lResultPosition As String = ""
        Select Case iResultPosition
            ' Columns go on axis "Y". A value outside the enum sends an empty RESULT_POSITION.
            Case BExResultPositionColumns.Bottom
                lResultPosition = "BOTTOM"
            Case BExResultPositionColumns.Top
                lResultPosition = "TOP"

        End Select
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("CMD", "SET_RESULT_POSITION")
        vParameter.Add("RESULT_POSITION", lResultPosition)
        vParameter.Add("AXIS", "Y")
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the result position row.
    ''' </summary>
    ''' <param name="iResultPosition"></param>
    ''' <remarks></remarks>
    Public Sub SetResultPositionRows(ByVal iResultPosition As BExResultPositionRows)
        Dim vParameter As New BExParameter
        Dim lResultPosition As String = ""
        Select Case iResultPosition
            ' Rows go on axis "X" and reuse the column keywords: Right is sent as "BOTTOM" and
            ' Left as "TOP". A value outside the enum leaves RESULT_POSITION empty.
            Case BExResultPositionRows.Right
                lResultPosition = "BOTTOM"
            Case BExResultPositionRows.Left
                lResultPosition = "TOP"
        End Select
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("CMD", "SET_RESULT_POSITION")
        vParameter.Add("RESULT_POSITION", lResultPosition)
        vParameter.Add("AXIS", "X")
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the sign.
    ''' </summary>
    ''' <param name="iSignPresentation"></param>
    ''' <remarks></remarks>
    Public Sub SetSignPresentation(ByVal iSignPresentation As BExSignPresentation)
        Dim vParameter As New BExParameter
        Dim lsignPresentation As String = ""
        Select Case iSignPresentation
            Case BExSignPresentation.After
                lsignPresentation = "2"
            Case BExSignPresentation.Before
                lsignPresentation = "1"
            Case BExSignPresentation.Bracket
                lsignPresentation = "3"
            ' Default and Before both send "1", so Default reads back as Before from
            ' SignPresentation.
            Case BExSignPresentation.Default
                lsignPresentation = "1"
        End Select
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("CMD", "SET_PROPERTIES")
        vParameter.Add("SIGN_PRESENTATION", lsignPresentation)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the Universal Hierarchy Presentation on rows.
    ''' </summary>
    ''' <param name="iActive"></param>
    ''' <param name="iLevel"></param>
    ''' <remarks></remarks>
    Public Sub SetUniversalPresentationHierarchyOnRows(ByVal iActive As Boolean, ByVal iLevel As Integer)
        Dim vParameter As New BExParameter
        Dim lActive As String
        If iActive Then lActive = "X" Else lActive = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("UHRY_ACTIVE_ROWS", lActive)
        ' The level is sent only when the hierarchy is switched on. Otherwise iLevel is
        ' ignored.
        If iActive Then vParameter.Add("UHRY_LEVEL_ROWS", iLevel.ToString)
        vParameter.Add("ACTIVE", "X")
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub
    ''' <summary>
    ''' Set the Universal Hierarchy Presentation on columns.
    ''' </summary>
    ''' <param name="iActive"></param>
    ''' <param name="iLevel"></param>
    ''' <remarks></remarks>
    Public Sub SetUniversalPresentationHierarchyOnColumns(ByVal iActive As Boolean, ByVal iLevel As Integer)
        Dim vParameter As New BExParameter
        Dim lActive As String
        If iActive Then lActive = "X" Else lActive = ""
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("UHRY_ACTIVE_COLUMNS", lActive)
        ' The level is sent only when the hierarchy is switched on. Otherwise iLevel is
        ' ignored.
        If iActive Then vParameter.Add("UHRY_LEVEL_COLUMNS", iLevel.ToString)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the zero presentation.
    ''' </summary>
    ''' <param name="iZeroPresentation"></param>
    ''' <param name="iZeroText"></param>
    ''' <remarks></remarks>
    Public Sub SetZeroPresentation(ByVal iZeroPresentation As BExZeroPresentation, ByVal iZeroText As String)
        Dim lZeroPresentation As String = ""
        Dim vParameter As New BExParameter
        ' Codes "0" to "3" match those decoded by the ZeroPresentation getter. A value outside
        ' the enum sends an empty ZERO_PRESENTATION.
        Select Case iZeroPresentation
            Case BExZeroPresentation.Clear
                lZeroPresentation = "2"
            Case BExZeroPresentation.Display
                lZeroPresentation = "0"
            Case BExZeroPresentation.NoUnit
                lZeroPresentation = "1"
            Case BExZeroPresentation.Text
                lZeroPresentation = "3"
        End Select
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("ZERO_PRESENTATION", lZeroPresentation)
        ' ZERO_TEXT is sent with every presentation mode, not only with Text.
        vParameter.Add("ZERO_TEXT", iZeroText)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the property for the zero suppression.
    ''' </summary>
    ''' <param name="iZeroSuppression"></param>
    ''' <param name="iZeroSuppressionAxis"></param>
    ''' <param name="iApplyToMembersOfStructure1"></param>
    ''' <param name="iApplyToMembersOfStructure2"></param>
    ''' <remarks></remarks>
    Public Sub SetZeroSuppression(ByVal iZeroSuppression As BExZeroSuppression, ByVal iZeroSuppressionAxis As BExZeroSuppressionAxis, ByVal iApplyToMembersOfStructure1 As Boolean, ByVal iApplyToMembersOfStructure2 As Boolean)
        Dim lZeroSuppression As String = ""
        Dim lSuppressionStr1 As String
        Dim lSuppressionStr2 As String
        Dim vParameter As New BExParameter
        If iApplyToMembersOfStructure1 Then lSuppressionStr1 = "X" Else lSuppressionStr1 = ""
        If iApplyToMembersOfStructure2 Then lSuppressionStr2 = "X" Else lSuppressionStr2 = ""
        ' Mapping iZeroSuppression enumeration value to parameter.
        Select Case iZeroSuppression
            Case BExZeroSuppression.None
                lZeroSuppression = ""
            Case BExZeroSuppression.Active
                ' Mapping ZeroSuppressionAxis enumeration value to parameter.
                Select Case iZeroSuppressionAxis
                    Case BExZeroSuppressionAxis.Rows
                        lZeroSuppression = "6"
                    Case BExZeroSuppressionAxis.Columns
                        lZeroSuppression = "2"
                    ' Also catches an axis value outside the enum, which is then treated as
                    ' both axes.
                    Case Else 'BExZeroSuppressionAxis.RowsAndColumns
                        lZeroSuppression = "X"
                End Select
            Case BExZeroSuppression.AllValuesEqaulZero
                Select Case iZeroSuppressionAxis
                    Case BExZeroSuppressionAxis.Rows
                        lZeroSuppression = "3"
                    Case BExZeroSuppressionAxis.Columns
                        lZeroSuppression = "1"
                    Case Else ' BExZeroSuppressionAxis.RowsAndColumns
                        lZeroSuppression = "4"
                End Select
        End Select
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        ' Set parameter for zero suppression.
        vParameter.Add("ZERO_SUPPRESSION", lZeroSuppression)
        ' Set parameter structure 1 if structure 1 exist.
        If pRequest.Dimensions.Structure1 IsNot Nothing Then
            vParameter.Add("STRUCTURE_NAME", 1, pRequest.Dimensions.Structure1.InfoObject)
            vParameter.Add("SUPPRESSION", 1, lSuppressionStr1)
        End If
        ' Set parameter structure 2 if structure 2 exist.
        If pRequest.Dimensions.Structure2 IsNot Nothing Then
            vParameter.Add("STRUCTURE_NAME", 2, pRequest.Dimensions.Structure2.InfoObject)
            vParameter.Add("SUPPRESSION", 2, lSuppressionStr2)
        End If
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub

    ''' <summary>
    ''' Set the value for zero text.
    ''' </summary>
    ''' <param name="iZeroText"></param>
    ''' <remarks></remarks>
    Public Sub SetZeroText(ByVal iZeroText As String)
        Dim vParameter As New BExParameter
        vParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)
        vParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        vParameter.Add("ZERO_TEXT", iZeroText)
        pRequest.DataProvider.Application.Process(vParameter)
    End Sub
#End Region

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Property for getting the currency translation type.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExCurrencyTranslationType</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrTranslationType() As BExCurrencyTranslationType
        Get
            If pTable.Contains(cPropertyCurrencyTranslationType) Then
                ' Codes "0" and "1" decode as Original, and "2" and "3" as Query. Any other
                ' stored value matches no case, so the getter ends without Return and yields
                ' the enum default, Original. A missing entry gives Query.
                Select Case pTable(cPropertyCurrencyTranslationType).ToString
                    Case "0"
                        Return BExCurrencyTranslationType.Original
                    Case "1"
                        Return BExCurrencyTranslationType.Original
                    Case "2"
                        Return BExCurrencyTranslationType.Query
                    Case "3"
                        Return BExCurrencyTranslationType.Query
                    Case Else
                End Select
            Else
                Return BExCurrencyTranslationType.Query
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for consider query definition for currency.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConsiderQueryDefinitonForCurrency() As Boolean
        Get
            If pTable.Contains(cPropertyCurrencyTranslationType) Then
                ' Codes "1" and "3" mean the query definition is considered. Any other stored
                ' value ends the getter without Return, giving False. A missing entry gives
                ' True.
                Select Case pTable(cPropertyCurrencyTranslationType).ToString
                    Case "0"
                        Return False
                    Case "1"
                        Return True
                    Case "2"
                        Return False
                    Case "3"
                        Return True
                    Case Else
                End Select
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the currency translation name.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrencyTranslationName() As String
        Get
            If pTable.Contains(cPropertyCurrencyTranslationName) Then
                Return pTable(cPropertyCurrencyTranslationName).ToString
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the currency name. If the parameter exists it will return this target currency, else it returns an empty string.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrencyName() As String
        Get
            ' CurrencyName and TargetCurrency read the same key and always return the same
            ' text.
            If pTable.Contains(cPropertyTargetCurrency) Then
                Return pTable(cPropertyTargetCurrency).ToString
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the target currency. If the parameter exists it will return this target currency, else it returns an empty string.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TargetCurrency() As String
        Get
            If pTable.Contains(cPropertyTargetCurrency) Then
                Return pTable(cPropertyTargetCurrency).ToString
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the broker properties. If the property exists it will return the document property for data.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayDocumentLinksOnData() As Boolean
        Get
            ' Item on a missing key gives Nothing instead of throwing, so a missing entry, or
            ' one stored as Nothing, reads as False.
            If pTable.Item(cPropertyDisplayDocumentLinksOnData) IsNot Nothing AndAlso pTable(cPropertyDisplayDocumentLinksOnData).ToString = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the broker properties. if the property exists, it will return the document property for master data.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayDocumentLinksOnMasterData() As Boolean
        Get
            ' A missing entry, or one stored as Nothing, reads as False without an exception.
            If pTable.Item(cPropertyDisplayDocumentLinksOnMasterData) IsNot Nothing AndAlso pTable(cPropertyDisplayDocumentLinksOnMasterData).ToString = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the broker properties. If the property exists, it will return the document property for metadata.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayDocumentLinksOnMetaData() As Boolean
        Get
            ' A missing entry, or one stored as Nothing, reads as False without an exception.
            If pTable.Item(cPropertyDisplayDocumentLinksOnMetaData) IsNot Nothing AndAlso pTable(cPropertyDisplayDocumentLinksOnMetaData).ToString = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Property for getting the broker properties. If this property exists, it will return the drag and relate document property.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayDragAndRelateLinks() As Boolean
        Get
            ' A missing entry, or one stored as Nothing, reads as False without an exception.
            If pTable.Item(cPropertyDisplayDragAndRelateLinks) IsNot Nothing AndAlso pTable(cPropertyDisplayDragAndRelateLinks).ToString = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the scalingfactor property.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayScalingFactor() As Boolean
        Get
            Try
                ' There is no Contains check here. A missing entry yields Nothing, ToString
                ' throws NullReferenceException, and the catch turns that into False with a
                ' trace line.
                If pTable(cPropertyDisplayScalingFactors).ToString = "X" Then
                    Return True
                Else
                    Return False
                End If
            Catch nullex As System.NullReferenceException
                Trace.WriteLine("BExProperties.DisplayScalingFactors: " + nullex.Message)
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Propertie for getting the name of the Info Cube.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InfoCube() As String
        Get
            If pTable.Contains(cPropertyInfoCube) Then
                Return CStr(pTable(cPropertyInfoCube))
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Property for getting the list format.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExlistFormat</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ListFormat() As BExListFormat
        Get
            ' Only "X" means flat. A missing entry or any other value gives Olap.
            If pTable.Contains(cPropertyFlatList) Then
                If pTable(cPropertyFlatList).ToString = "X" Then
                    Return BExListFormat.Flat
                Else
                    Return BExListFormat.Olap
                End If
            Else
                Return BExListFormat.Olap
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the query name.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Query() As String
        Get
            If pTable.Contains(cPropertyQuery) Then
                Return CStr(pTable(cPropertyQuery))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for gettings the COMPUID.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryCOMPUID() As String
        Get
            If pTable.Contains(cPropertyQuery_COMPUID) Then
                Return CStr(pTable(cPropertyQuery_COMPUID))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the author of the query. The property returns an empty string if the author property not exit, else it will give back the author name.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryAuthor() As String
        Get
            If pTable.Contains(cPropertyQueryAuthor) Then
                Return CStr(pTable(cPropertyQueryAuthor))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the description ot the query.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryDescription() As String
        Get
            If pTable.Contains(cPropertyQueryDescription) Then
                Return CStr(pTable(cPropertyQueryDescription))
            Else
                ' With no description stored, the query name is returned wrapped in double
                ' quotes; for example, query Q gives "Q" with the quotes included. A blank or
                ' whitespace-only name gives "".
                If Trim(Query) = "" Then
                    Return ""
                Else
                    Return """" + Query + """"
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Propertie for getting the query keydate.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryKeyDate() As String
        Get
            If pTable.Contains(cPropertyQueryKeyDate) Then
                Return CStr(pTable(cPropertyQueryKeyDate))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the last refresh time of the query.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryLastRefreshedTime() As String
        Get
            If pTable.Contains(cPropertyQueryLastRefreshed) Then
                Return CStr(pTable(cPropertyQueryLastRefreshed))
            Else
                ' Unlike the other string getters, a missing entry throws a plain Exception
                ' whose message is the property name, instead of returning "".
                Throw New Exception("QueryLastRefreshedTime")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the modified time of the query.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryModifiedTime() As String
        Get
            If pTable.Contains(cPropertyQueryModifiedTime) Then
                Return CStr(pTable(cPropertyQueryModifiedTime))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Propertie for getting the query modifier.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QueryModifier() As String
        Get
            If pTable.Contains(cPropertyQueryModifiedUser) Then
                Return CStr(pTable(cPropertyQueryModifiedUser))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the result position columns.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExResultPositionColumns</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ResultPositionColumns() As BExResultPositionColumns
        Get
            ' One property code carries both result positions: "1" means columns Bottom and
            ' rows Right, "2" Top and Left, "3" Bottom and Left, "4" Top and Right.
            ' ResultPositionRows decodes the same code, so both getters must change together.
            ' A missing entry reads as Nothing, matches no case and gives Bottom.
            Select Case CStr(pTable(cPropertyResultPosition))
                Case "1", "3"
                    Return BExResultPositionColumns.Bottom
                Case "2", "4"
                    Return BExResultPositionColumns.Top
                Case Else
                    Return BExResultPositionColumns.Bottom
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the result position rows.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExResultPositionRows</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ResultPositionRows() As BExResultPositionRows
        Get
            ' The same code as ResultPositionColumns, read for the other axis. "2" and "3"
            ' give Left. "1", "4", a missing entry or any other value give Right.
            Select Case CStr(pTable(cPropertyResultPosition))
                Case "2", "3"
                    Return BExResultPositionRows.Left
                Case "1", "4"
                    Return BExResultPositionRows.Right
                Case Else
                    Return BExResultPositionRows.Right
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the rolluptime. If the property exists it gives back the rolluptime, else it gives back an empty string.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Rolluptime() As String
        Get
            If pTable.Contains(cPropertyRolluptime) Then
                Return CStr(pTable(cPropertyRolluptime))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Propertie for getting the sign presentation.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExSignPresentation</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SignPresentation() As BExSignPresentation
        Get
            ' "1", "2" and "3" mirror the codes sent by SetSignPresentation. A missing entry
            ' or any other value gives Default.
            Select Case CStr(pTable(cPropertySignPresentation))
                Case "1"
                    Return BExSignPresentation.Before
                Case "2"
                    Return BExSignPresentation.After
                Case "3"
                    Return BExSignPresentation.Bracket
                Case Else
                    Return BExSignPresentation.Default
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Property for giving back if key values of the structure element is supress.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SuppressRepeatedKeyValues() As Boolean
        Get
            ' A missing entry reads as Nothing, which is not "X", so it gives False.
            If CStr(pTable(cPropertySuppressRepeatedKeyValues)) = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the temporary query property. If the property not exit it gives back false.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExTempQuery</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TempQuery() As BExTempQuery
        Get
            If pTable.Contains(cPropertyTempQuery) Then
                ' An unknown code ends the getter without Return and gives [false], the enum
                ' default. A missing entry gives the same.
                Select Case CStr(pTable(cPropertyTempQuery))
                    Case "0"
                        Return BExTempQuery.[false]
                    Case "1"
                        Return BExTempQuery.TrueNew
                    Case "2"
                        Return BExTempQuery.TrueModified
                End Select
            Else
                Return BExTempQuery.[false]
            End If
        End Get
    End Property
    ''' <summary>
    '''  Property for getting the universal hierarichy presentation on rows.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UniversalHierarchyOnRows() As Boolean
        Get
            ' A missing entry skips both Returns and yields False, the Boolean default.
            If pTable.Contains(cPropertyUniversalHierActiveOnRows) Then
                If pTable(cPropertyUniversalHierActiveOnRows).ToString = "X" Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    ''' <summary>
    '''  Property for getting the universal hierarichy presentation on columns.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UniversalHierarchyOnColumns() As Boolean
        Get
            ' A missing entry skips both Returns and yields False, the Boolean default.
            If pTable.Contains(cPropertyUniversalHierActiveOnCols) Then
                If pTable(cPropertyUniversalHierActiveOnCols).ToString = "X" Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for giving back the universal hierarchy start level rows.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UnivHierarchyStartLevelRows() As Integer
        Get
            If pTable.Contains(cPropertyUniversalHierStartLevelRows) Then
                ' Integer.Parse throws FormatException for a stored value that is empty or not
                ' a number, and OverflowException beyond Integer range. Only a missing entry
                ' gives 0.
                Return Integer.Parse(pTable(cPropertyUniversalHierStartLevelRows).ToString)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for giving back the universal hierarchy start level columns.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UnivHierarchyStartLevelColumns() As Integer
        Get
            If pTable.Contains(cPropertyUniversalHierStartLevelColumns) Then
                ' Integer.Parse throws for an empty, non-numeric or out-of-range stored value.
                ' Only a missing entry gives 0.
                Return Integer.Parse(pTable(cPropertyUniversalHierStartLevelColumns).ToString)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Propertie for get the user.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property User() As String
        Get
            If pTable.Contains(cPropertySystemUser) Then
                Return CStr(pTable(cPropertySystemUser))
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the zero presentation. If the parameter zero presentation, display will give back.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExZeroPresentation</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ZeroPresentation() As BExZeroPresentation
        Get
            Dim vString As String
            ' A missing entry or an unknown code matches no case, so the getter ends without
            ' Return and gives the enum default, Display.
            vString = CStr(pTable(cPropertyZeroPresentation))
            Select Case vString
                Case "0"
                    Return BExZeroPresentation.Display
                Case "1"
                    Return BExZeroPresentation.NoUnit
                Case "2"
                    Return BExZeroPresentation.Clear
                Case "3"
                    Return BExZeroPresentation.Text
                Case Else
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the zero suppression presentation.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExZeroSuppression</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ZeroSuppression() As BExZeroSuppression
        Get
            ' A missing entry reads as Nothing, which VB compares equal to "", so it falls to
            ' None.
            Select Case (CStr(pTable(cPropertyNoZero)))
                Case "X", "2", "6" ' 2: only columns, 6: only rows
                    Return BExZeroSuppression.Active
                    ' suppression where all members are equal zero
                Case "1", "3", "4" ' 3 only rows, 1 only columns, 4 rows and column
                    Return BExZeroSuppression.AllValuesEqaulZero
                    ' no zero members are suppressed
                Case Else
                    Return BExZeroSuppression.None
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the zero suppression axis.
    ''' </summary>
    ''' <value></value>
    ''' <returns>BExZeroSuppressionAxis</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ZeroSuppressionAxis() As BExZeroSuppressionAxis
        Get
            If pTable.Contains(cPropertyNoZero) Then
                ' "" and " " both count as both axes, consistent with None being sent as "".
                ' Any other stored value ends the getter without Return and gives the enum
                ' default, RowsAndColumns.
                Select Case pTable(cPropertyNoZero).ToString
                    Case "", " ", "X", "4"
                        Return BExZeroSuppressionAxis.RowsAndColumns
                    Case "1", "2"
                        Return BExZeroSuppressionAxis.Columns
                    Case "3", "6"
                        Return BExZeroSuppressionAxis.Rows
                    Case Else
                End Select
            Else
                Return BExZeroSuppressionAxis.RowsAndColumns
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for getting the zero text.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ZeroText() As String
        Get
            ' There is no Contains check and no fallback, so a missing entry returns Nothing
            ' rather than "".
            Return CStr(pTable(cPropertyZeroText))

        End Get
    End Property
    ''' <summary>
    ''' Property for getting the input modus.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AllowInput() As Boolean
        Get
            ' The stored flag is inverted: "X" means input is not allowed. Any other stored
            ' value gives True, and a missing entry gives False.
            If pTable.Contains(cPropertyNoInput) Then
                If pTable(cPropertyNoInput).ToString() = "X" Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        End Get
    End Property
    ''' <summary>
    ''' Property for apply zero suppression to members of structure 1. If the property is existing, give back true, else false.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplyZeroSuppressionToMembersOfStructure1() As Boolean
        Get
            ' A missing entry reads as Nothing, which is not "X", so it gives False.
            If CStr(pTable(cPropertyStr1Suppression)) = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Property for apply zero suppression to members of structure 2. If the property is existing, give back true, else false.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplyZeroSuppressionToMembersOfStructure2() As Boolean
        Get
            ' A missing entry reads as Nothing, which is not "X", so it gives False.
            If CStr(pTable(cPropertyStr2Suppression)) = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

End Class
