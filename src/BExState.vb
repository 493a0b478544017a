' Wraps the deserialized state, texts and grid edits of a request for COM clients. BExState turns
' the one-character flags of a BExDeSer_State ("X", "", "0", "1", "2", "N") into Booleans and
' enums. It also resolves structure names to dimensions of its owning BExRequest. CreateFromDeSer
' must run before any state property is read, because pState stays Nothing until then. BExTexts
' collects text records from deserialized arrays or from converted RFC table rows. BExChangeLog
' keeps one BExChange per edited grid cell and converts time input, while PendingChange and Clear
' consult the request state, the variable container and the message list.
Option Strict On
Option Explicit On 

Imports System.Drawing
Imports com.sap.bi.et

''' <summary>
''' A state serves as a switch to subsequent display of data
''' </summary>
''' <remarks>
''' All states which are not in the ''Def''-State can be identified
''' by their access ID
''' All States which are kind of a root can be identified by their
''' structure information ID
''' <para>
''' The BExState provides Read-Access to State Information which is sent after an OpenBEx() - Call
''' </para>
''' </remarks>
<ComClass(BExState.ClassId, BExState.InterfaceId, BExState.EventsId)> Public NotInheritable Class BExState

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are passed to the ComClass attribute on the class, so COM clients find the
    ''' class and its interfaces through them; changing any of them changes the registered identity.
    ''' </summary>
    Public Const ClassId As String = "BA1C7F7F-DCB5-4C1F-8B54-5FEF48168E2D"
    Public Const InterfaceId As String = "CFECC784-4C8F-4734-AE7E-EA3A7C26E12B"
    Public Const EventsId As String = "843D4836-F318-4D81-9972-922B445B0B30"
#End Region

#Region "internal Data"
    ''' <summary>
    ''' Set once by the constructor; Structure1 and Structure2 look up their dimensions in this
    ''' request's Dimensions collection.
    ''' </summary>
    Private pRequest As BExRequest 'request that this state belongs to

    ''' <summary>
    ''' Nothing until CreateFromDeSer assigns it, and Serialize hands back this same reference, so
    ''' state read in can be written out again.
    ''' </summary>
    Private pState As BExDeSer_State
    Private pOnline As Boolean
#End Region

#Region "public data access"

    Public Enum BExCurrencyAvailability
        NoCurrencyAvailable
        NoCurrencyDefinition
        CurrencyDefinition
    End Enum

    Public Enum BExInputMode
        Display
        Change
        NoInput
    End Enum

    Public Enum SumPosition
        DefaultPosition
        BottomRight
        TopLeft
    End Enum

    Public ReadOnly Property CurrencyAvailability() As BExCurrencyAvailability
        Get
            ' In VB a Nothing string equals "", so a missing code also yields
            ' NoCurrencyDefinition. "N" and any code not listed both give NoCurrencyAvailable.
            Select Case pState.CURKZ
                Case ""
                    Return BExCurrencyAvailability.NoCurrencyDefinition
                Case "N"
                    Return BExCurrencyAvailability.NoCurrencyAvailable
                Case "X"
                    Return BExCurrencyAvailability.CurrencyDefinition
                Case Else
                    Return BExCurrencyAvailability.NoCurrencyAvailable
            End Select
        End Get
    End Property

    Public ReadOnly Property FlatList() As Boolean
        Get
            ' Only "X" and ""/Nothing are accepted; any other code throws, so a new flag value
            ' from the backend fails on read instead of being guessed.
            Select Case pState.FLAT_LIST
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-Flatlist")
            End Select
        End Get
    End Property

    Public ReadOnly Property Input() As BExInputMode
        Get
            ' "0" is Display and "1" is Change; every other code, including empty, is NoInput.
            ' AddChange only accepts edits when an online state reports Change.
            Select Case pState.INPUTMODE
                Case "0"
                    Return BExInputMode.Display
                Case "1"
                    Return BExInputMode.Change
                Case Else
                    Return BExInputMode.NoInput
            End Select
        End Get
    End Property

    Public ReadOnly Property Invalid() As Boolean
        Get
            ' "X" means the state is invalid. PendingChange reports pending work whenever this is
            ' True, and Clear keeps the change log while it is True.
            Select Case pState.INVALID
                Case "X"
                    Return True
                Case ""
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property IsOnline() As Boolean
        Get
            ' And (not AndAlso) evaluates both sides, so pState.SRDATE is read even when there is
            ' no connection and pState must already be set.
            If Communication.CommunicationFactory.Connected And pState.SRDATE IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Flag that indicates whether dynamic receivers exist in the infocube member dimension
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property HasDynamicRecievers() As Boolean
        Get
            ' Same mapping as the other flags: "X" is True, ""/Nothing is False.
            Select Case pState.HAS_DYN_RRI
                Case "X"
                    Return True
                Case ""
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property NumberOfCharsOnColumns() As Integer
        Get
            ' These four counts are passed through from the deserialized state without checks.
            Return pState.N_CHARS_ON_COLS
        End Get
    End Property

    Public ReadOnly Property NumberOfCharsOnRows() As Integer
        Get
            Return pState.N_CHARS_ON_ROWS
        End Get
    End Property

    Public ReadOnly Property NumberOfStuctOnColumns() As Integer
        Get
            Return pState.N_STRUC_ON_COLS
        End Get
    End Property

    Public ReadOnly Property NumberOfStructOnRows() As Integer
        Get
            Return pState.N_STRUC_ON_ROWS
        End Get
    End Property

    Public ReadOnly Property Periv() As String
        Get
            Return pState.PERIV
        End Get
    End Property

    Public ReadOnly Property ShowDocumentsOnData() As Boolean
        Get
            ' Every getter for the documents, structure, sum-position, message and hierarchy flags
            ' calls CheckOnline before reading pState.
            CheckOnline()

            Select Case pState.SHOW_DOCUMENTS_DATA
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-ShowDocumentsOnData")
            End Select
        End Get
    End Property

    Public ReadOnly Property ShowDocumentsOnMasterData() As Boolean
        Get
            CheckOnline()

            Select Case pState.SHOW_DOCUMENTS_MAST
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-ShowDocumentsOnMasterData")
            End Select
        End Get
    End Property

    Public ReadOnly Property ShowDocumentsOnMetaData() As Boolean
        Get
            CheckOnline()

            Select Case pState.SHOW_DOCUMENTS_META
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-ShowDocumentsOnMetaData")
            End Select
        End Get
    End Property

    Public ReadOnly Property Structure1EltSidFix() As String
        Get
            CheckOnline()
            Return pState.STRUC1_ELTSID_FIX
        End Get
    End Property

    Public ReadOnly Property Structure2EltSidFix() As String
        Get
            CheckOnline()
            Return pState.STRUC2_ELTSID_FIX
        End Get
    End Property

    Public ReadOnly Property Structure1() As BExDimension
        Get
            ' The name comes from Structure1ObjName, so a missing or unknown name behaves as
            ' Dimensions.Item does for that key.
            Return pRequest.Dimensions.Item(Structure1ObjName)
        End Get
    End Property

    Public ReadOnly Property Structure2() As BExDimension
        Get
            Return pRequest.Dimensions.Item(Structure2ObjName)
        End Get
    End Property

    Public ReadOnly Property Structure1ObjName() As String
        Get
            CheckOnline()
            Return pState.STRUC1_IOBJNM
        End Get
    End Property

    Public ReadOnly Property Structure2ObjName() As String
        Get
            CheckOnline()
            Return pState.STRUC2_IOBJNM
        End Get
    End Property

    Public ReadOnly Property Structure1SIDIndex() As String
        Get
            CheckOnline()
            Return pState.STRUC1_SID_INDEX
        End Get
    End Property

    Public ReadOnly Property Structure2SIDIndex() As String
        Get
            CheckOnline()
            Return pState.STRUC2_SID_INDEX
        End Get
    End Property

    Public ReadOnly Property SumPositColumns() As SumPosition
        Get
            CheckOnline()

            ' "1" maps to BottomRight and "2" to TopLeft; empty or any other code gives
            ' DefaultPosition.
            Select Case pState.SUMPOSIT_COLUMNS
                Case "1"
                    Return SumPosition.BottomRight
                Case "2"
                    Return SumPosition.TopLeft
                Case Else
                    Return SumPosition.DefaultPosition
            End Select
        End Get
    End Property

    Public ReadOnly Property SumPositRows() As SumPosition
        Get
            CheckOnline()

            Select Case pState.SUMPOSIT_ROWS
                Case "1"
                    Return SumPosition.BottomRight
                Case "2"
                    Return SumPosition.TopLeft
                Case Else
                    Return SumPosition.DefaultPosition
            End Select
        End Get
    End Property

    Public ReadOnly Property SupportsNewLines() As Boolean
        Get
            ' True only when NEW_ROWS is "X" and neither axis has an active hierarchy. Or
            ' evaluates both flags, so an unknown code in either one throws even if the other is
            ' already "X". Example: NEW_ROWS "X" with UHRY_ACTIVE_ROWS "X" gives False.
            If pState.NEW_ROWS = "X" Then
                If UhryActiveColumns Or UhryActiveRows Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property SuppressMessageList() As String
        Get
            CheckOnline()
            Return pState.SUPPRESS_MESSAGE_LIST
        End Get
    End Property

    Public ReadOnly Property UhryActiveRows() As Boolean
        Get
            CheckOnline()

            ' Hierarchy flags are strict: anything other than "X" or ""/Nothing throws.
            Select Case pState.UHRY_ACTIVE_ROWS
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-UhryActiveRows")
            End Select
        End Get
    End Property

    Public ReadOnly Property UhryActiveColumns() As Boolean
        Get
            CheckOnline()

            Select Case pState.UHRY_ACTIVE_COLUMNS
                Case "X"
                    Return True
                Case ""
                    Return False
                Case Else
                    Throw New Exception("Invalid State type in " & " BExState-UhryActiveColumns")
            End Select
        End Get
    End Property

    Public ReadOnly Property SRDate() As String
        Get
            ' IsOnline tests SRDATE for Nothing, but this getter calls ToString directly, so it
            ' needs a state whose SRDATE is set.
            Return pState.SRDATE.ToString
        End Get
    End Property

    Private Sub CheckOnline()
    End Sub

    ''' <summary>
    ''' Exception whose message is built by BExAPITexts.DataProviderNotOnline from the data
    ''' provider's name; the Friend constructor lets only this assembly create it.
    ''' </summary>
    Public NotInheritable Class BExNotOnline
        Inherits Exception

        Private pDataProvider As BExDataProvider

        Friend Sub New(ByVal iDataProvider As BExDataProvider)
            MyBase.New(BExAPITexts.DataProviderNotOnline(iDataProvider.Name))
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Only the owning request is stored here; the state itself arrives later through
    ''' CreateFromDeSer.
    ''' </summary>
    Friend Sub New(ByVal iRequest As BExRequest)
        pRequest = iRequest
    End Sub

    ''' <summary>
    ''' Replaces the whole state object at once, so every property reflects the newest deserialized
    ''' state.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iState As BExDeSer_State)
        pOnline = True
        pState = iState
    End Sub

    Friend Function Serialize() As BExDeSer_State
        Return pState
    End Function

End Class

''' <summary>
''' Read-only view of one BExDeSer_Text: TextID, Text and FS return the TXTID, TXT and FS fields
''' unchanged.
''' </summary>
Public Class BExText

    Private pText As BExDeSer_Text
    Private pContent As String

    Friend Sub New(ByVal iText As BExDeSer_Text)
        pText = iText
    End Sub

    Friend Function Serialize() As BExDeSer_Text
        Return pText
    End Function

    Public ReadOnly Property TextID() As String
        Get
            Return pText.TXTID
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pText.TXT
        End Get
    End Property

    Public ReadOnly Property FS() As String
        Get
            Return pText.FS
        End Get
    End Property

End Class

''' <summary>
''' Enumerating this collection yields the raw BExDeSer_Text records themselves, not BExText
''' wrappers.
''' </summary>
Public Class BExTexts
    Implements IEnumerable

    Private pDic As IList

    Public ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    Friend Sub New()
        ' ArrayList keeps insertion order and accepts duplicate records.
        pDic = New ArrayList
    End Sub

    Private Shared Function ConvertToDeSer(ByVal iText As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXT) As BExDeSer_Text
        ' Fills the function's implicit return variable field by field, copying Fs, Txt and Txtid
        ' from the RFC row.
        ConvertToDeSer.FS = iText.Fs
        ConvertToDeSer.TXT = iText.Txt
        ConvertToDeSer.TXTID = iText.Txtid
    End Function

    Friend Sub CreateFromDeSer(ByVal iTexts() As BExDeSer_Text)
        Dim lCurrText As BExDeSer_Text

        ' Appends without clearing first, so two calls accumulate both sets of texts.
        For Each lCurrText In iTexts
            pDic.Add(lCurrText)
        Next
    End Sub

    Friend Sub CreateFromDeSerAbap(ByVal iTexts As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXTTable)
        Dim lCurrText As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXT
        Dim lConvertedText As BExDeSer_Text

        ' Each RFC row is converted with ConvertToDeSer so that both sources store the same record
        ' type.
        For Each lCurrText In iTexts
            lConvertedText = ConvertToDeSer(lCurrText)
            pDic.Add(lConvertedText)
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return pDic.GetEnumerator
    End Function

End Class

''' <summary>
''' One change to one cell in the grid
''' </summary>
''' <remarks></remarks>
Public Class BExChange

    ''' <summary>
    ''' Holds the value already converted by AddChange; for time cells this is a DateTime on
    ''' 1900-01-01.
    ''' </summary>
    Private pValue As Object
    Private pOldValue As Object
    Private pColumn As Integer
    Private pRow As Integer
    Private pDataType As Char

    Public Sub New(ByVal iValue As Object, ByVal iOldValue As Object, ByVal iColumn As Integer, ByVal iRow As Integer, ByVal iDataType As Char)
        pValue = iValue
        pOldValue = iOldValue
        pColumn = iColumn
        pRow = iRow
        pDataType = iDataType
    End Sub

    ''' <summary>
    ''' Returns the already converted Value (taking into account formatting and the datatype in the grid)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Value() As Object
        Get
            Return pValue
        End Get
    End Property

    Public ReadOnly Property ValueString() As String
        Get
            ' Formats the value for transfer. A DateTime before 1901 with data type "T" becomes
            ' "TIME: HHmmss". A year of 1899 becomes "DATE:19000101", and 1900-01-01 itself
            ' becomes "DATE:19000102". Other dates become "DATE:yyyyMMdd". Example: 18:00 on
            ' 1900-01-01 with type "T" gives "TIME: 180000", but with any other type it gives
            ' "DATE:19000102".
            If TypeOf pValue Is DateTime Then
                If CDate(pValue).Year < 1901 And CStr(pDataType) = "T" Then
                    Return "TIME: " & CDate(pValue).ToString("HHmmss")
                Else
                    If CDate(pValue).Year = 1899 Then
                        Return "DATE:19000101"
                    Else
                        If CDate(pValue).Year = 1900 And CDate(pValue).Month = 1 And CDate(pValue).Day = 1 Then
                            Return "DATE:19000102"
                        Else
                            Return "DATE:" & CDate(pValue).ToString("yyyyMMdd")
                        End If
                    End If
                End If
            Else
                If TypeOf pValue Is Double Then
                    ' Fixed-point with 15 decimals and the current culture's separator, e.g. 2.5
                    ' gives "2.500000000000000"; values that are neither dates nor doubles give
                    ' "".
                    Return CDbl(pValue).ToString("F15")
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property OldValue() As Object
        Get
            Return pOldValue
        End Get
    End Property

    Public ReadOnly Property Column() As Integer
        Get
            Return pColumn
        End Get
    End Property

    Public ReadOnly Property Row() As Integer
        Get
            Return pRow
        End Get
    End Property

End Class

''' <summary>
'''  Class for the list of changes made in the grid.
'''  Each change is placed in a dictionary with the  position (internal) as
'''  a unique key (since only one value can be entered in each grid cell)
''' </summary>
''' <remarks></remarks>
Public Class BExChangeLog
    Implements IEnumerable

#Region "internal data"

    ''' <summary>
    ''' Hashtable keyed by Point(column, row) holding BExChange values, so a cell has at most one
    ''' entry.
    ''' </summary>
    Private pDic As IDictionary
    Private pDataProvider As BExDataProvider

#End Region

#Region "public access"

    ''' <summary>
    ''' Data type for time related data in edit mode. 
    ''' This is needed for conversion of values in array of values (variant with data)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cDataTypeTime As String = "T"

    ''' <summary>
    ''' Excel Coded Errors
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ErrDiv0 As Integer = -2146826281
    ''' <summary>
    ''' Together with ErrDiv0, these codes are matched against CInt of a double entered in
    ''' AddChange; a double equal to any of them is rejected.
    ''' </summary>
    Public Const ErrNA As Integer = -2146826246
    Public Const ErrName As Integer = -2146826259
    Public Const ErrNull As Integer = -2146826288
    Public Const ErrNum As Integer = -2146826252
    Public Const ErrRef As Integer = -2146826265
    Public Const ErrValue As Integer = -2146826273

    ''' <summary>
    ''' A handler reports new lines by setting the ByRef flag; PendingChange raises this only once
    ''' until ResetNewLinesAsked is called.
    ''' </summary>
    Public Delegate Sub DoNewLinesExistEventHandler(ByRef cNewLines As Boolean)
    Public Event DoNewLinesExist As DoNewLinesExistEventHandler

    ''' <summary>
    ''' nValueSyntaxCorrect False means the input was rejected. nChangeAdded True means the entry
    ''' for the cell was replaced or removed.
    ''' </summary>
    Public Class AddChangeResult
        Public nValueSyntaxCorrect As Boolean
        Public nChangeAdded As Boolean
    End Class

    ' zum Lesen:
    Public ReadOnly Property Count() As Integer
        Get
            Count = pDic.Count
        End Get
    End Property

    ' zum Lesen:
    Default Public ReadOnly Property CurrentValue(ByVal iColumn As Integer, ByVal iRow As Integer) As Object
        Get
            Dim lPosition As Point
            ' Maps the coordinates through Grid.CellColumn and CellRow to a key, returning the
            ' logged value for that key if present and the grid's own data otherwise.
            lPosition.X = pDataProvider.Result.Grid.CellColumn(iColumn, iRow)
            lPosition.Y = pDataProvider.Result.Grid.CellRow(iColumn, iRow)
            If pDic.Contains(lPosition) Then
                CurrentValue = CType(pDic.Item(lPosition), BExChange).Value
            Else
                CurrentValue = pDataProvider.Result.Grid.Data(iColumn, iRow)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Are there changes that need to be transfered to the backend ?
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property PendingChange() As Boolean
        Get
            Dim lNewLines As Boolean
            ' Nothing is pending until the variable container is submitted. After that the result
            ' is True if new lines exist, any change is logged, or the request state is Invalid. A
            ' missing request or state counts as not invalid.
            If Not pDataProvider.Application.VariableContainer.Submitted Then
                Return False
            Else
                If Not pNewLinesAlreadyAskedInRoundtrip Then
                    ' Asks the event handlers once and caches the answer, so repeated reads in one
                    ' round trip do not raise the event again.
                    RaiseEvent DoNewLinesExist(lNewLines)
                    pNewLinesExist = lNewLines
                    pNewLinesAlreadyAskedInRoundtrip = True
                End If
                Dim lReturn As Boolean
                lReturn = pNewLinesExist Or pDic.Count > 0
                If pDataProvider.Request Is Nothing Then
                    Return lReturn
                Else
                    If pDataProvider.Request.State Is Nothing Then
                        Return lReturn
                    Else
                        Return lReturn Or pDataProvider.Request.State.Invalid
                    End If
                End If

            End If

        End Get
    End Property


#End Region

    Public Sub New(ByVal iDataProvider As BExDataProvider)
        pDic = New Hashtable
        pDataProvider = iDataProvider
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Yields BExChange objects in Hashtable order, which is not the order the edits were made.
        GetEnumerator = pDic.Values.GetEnumerator()
    End Function

    ''' <summary>
    ''' Cached answer of DoNewLinesExist and whether it was already asked; Clear resets only the
    ''' answer, and ResetNewLinesAsked resets both.
    ''' </summary>
    Dim pNewLinesExist As Boolean
    Dim pNewLinesAlreadyAskedInRoundtrip As Boolean
    ''' <summary>
    ''' Validates and converts one edit, then updates the entry for that cell. An edit that equals
    ''' the value already logged returns early without touching the dictionary. An edit that equals
    ''' the original grid value removes the cell's entry instead of adding one.
    ''' </summary>
    Public Function AddChange(ByVal iValue As Object, ByVal iCurrValueChangelog As Object, ByVal iOrgValue As Object, ByVal iColumn As Integer, ByVal iRow As Integer, ByVal iDataType As Char) As AddChangeResult
        Dim lPosition As Point
        Dim lReturn As New AddChangeResult
        Dim lConvertedValue As Object = Nothing
        Dim lOrgValueIsResettingLastChanged As Boolean = False

        lReturn.nValueSyntaxCorrect = False
        lReturn.nChangeAdded = False

        ' The input mode is only checked when the state is online; offline edits skip this check,
        ' but Request and State must not be Nothing.
        If pDataProvider.Request.State.IsOnline Then
            If Not pDataProvider.Request.State.Input = BExState.BExInputMode.Change Then
                Return lReturn
            End If
        End If

        ' iColumn and iRow are 1-based within the data area; with FirstDataCell (3,5), iColumn 1
        ' and iRow 2 address grid cell (3,6).
        Dim lColumn As Integer = pDataProvider.Result.Grid.FirstDataCell.X + iColumn - 1
        Dim lRow As Integer = pDataProvider.Result.Grid.FirstDataCell.Y + iRow - 1
        If Not pDataProvider.Result.Grid.Inputable(lColumn, lRow) Then
            Return lReturn
        End If

        ' A DateTime is accepted as is; it returns early when it equals the logged value and is
        ' marked as a reset when it equals the original value.
        If TypeOf iValue Is DateTime Then
            lConvertedValue = iValue
            lReturn.nValueSyntaxCorrect = True
            If TypeOf iCurrValueChangelog Is DateTime Then
                If CDate(iCurrValueChangelog).Equals(CDate(iValue)) Then
                    'do not change dictionary, since already the same value is in the changelog
                    Return lReturn
                Else
                    If TypeOf iOrgValue Is DateTime Then
                        If CDate(iValue).Equals(CDate(iOrgValue)) Then
                            lOrgValueIsResettingLastChanged = True
                        End If
                    End If
                End If
            End If
        Else
            ' Time cells take a numeric fraction of a day and turn it into a DateTime on
            ' 1900-01-01, which ValueString then sends as TIME.
            If CType(iDataType, String) = cDataTypeTime Then
                Try
                    Dim lTempValue As Double = Convert.ToDouble(iValue)
                    ' Only a fraction of one day is accepted as a time; a negative value or one
                    ' that rounds to a full day is rejected, with nValueSyntaxCorrect still False.
                    If lTempValue < 0 OrElse lTempValue >= 1 OrElse lTempValue * 3600 * 24 >= 3600 * 24 - 0.5 Then
                        Return lReturn
                    End If
                    ' time always includes date 000001.01.1900; year smaller than 1901 indicates this situation 
                    Dim miliSecond As Integer = CInt(lTempValue * 3600 * 24)
                    ' Example: 0.51 gives CInt(44064) seconds, so hours = 12 with 864 left,
                    ' minutes = 14 with 24 left, seconds = 24, giving 12:14:24.
                    Dim hours As Integer = CInt(Math.Floor(CDbl(miliSecond / (60 * 60))))
                    miliSecond -= CInt(hours * 3600)
                    Dim minutes As Integer = CInt(Math.Floor(CDbl(miliSecond / 60)))
                    miliSecond -= CInt(minutes * 60)
                    Dim seconds As Integer = Convert.ToInt32(Math.Floor(CDec(miliSecond)))

                    lConvertedValue = New DateTime(1900, 1, 1, hours, minutes, seconds)
                    Try
                        Dim lValueNewToCompare As Double = Convert.ToDouble(iValue)
                        ' Syntax is marked correct before the logged and original values are
                        ' converted, so if those fail to convert, the caught exception leaves the
                        ' new time accepted without a reset check.
                        lReturn.nValueSyntaxCorrect = True
                        Dim lValueOldToCompare As Double = Convert.ToDouble(iCurrValueChangelog)
                        If lValueNewToCompare = lValueOldToCompare Then
                            'do not change dictionary, since already the same value is in the changelog
                            Return lReturn
                        Else
                            Dim lValueOrgToCompare As Double = Convert.ToDouble(iOrgValue)
                            ' Rounding to 7 decimals lets float noise count as equal, e.g.
                            ' 0.50000000001 matches an original of 0.5, while the match against
                            ' the logged value is exact.
                            If (Math.Round(CDbl(lValueNewToCompare), 7)) = Math.Round(CDbl(lValueOrgToCompare), 7) Then
                                lOrgValueIsResettingLastChanged = True
                            End If
                        End If
                    Catch lExcpt As System.InvalidCastException
                    Catch lExcpt As System.FormatException
                    End Try
                Catch lExcpt As InvalidCastException
                    Return lReturn
                Catch lExcpt As FormatException
                    Return lReturn
                End Try
            ElseIf TypeOf iValue Is Double Then
                Try
                    ' CInt on a double outside the Integer range throws OverflowException, an
                    ' ArithmeticException; it is only traced, and the value is then accepted, e.g.
                    ' 1E12.
                    Select Case CInt(iValue)
                        Case ErrNull, ErrDiv0, ErrValue, ErrRef, ErrName, ErrNum, ErrNA
                            lReturn.nValueSyntaxCorrect = False
                            lReturn.nChangeAdded = False
                            Return lReturn
                    End Select
                Catch lExc As ArithmeticException
                    Trace.WriteLine("AddChange: " & lExc.Message)
                End Try
                lReturn.nValueSyntaxCorrect = True
                lConvertedValue = iValue
                Try
                    Dim lValueNewToCompare As Double = Convert.ToDouble(iValue)
                    Dim lValueOrgToCompare As Double = Convert.ToDouble(iOrgValue)
                    ' Same 7-decimal comparison as for times, but against the original value only;
                    ' an original that cannot be converted leaves the reset flag False.
                    If (Math.Round(CDbl(lValueNewToCompare), 7)) = (Math.Round(CDbl(lValueOrgToCompare), 7)) Then
                        lOrgValueIsResettingLastChanged = True
                    Else
                        lOrgValueIsResettingLastChanged = False
                    End If
                Catch lExcpt As System.InvalidCastException
                Catch lExcpt As System.FormatException
                End Try
            Else
                ' Any other input type, such as a string, is rejected without conversion.
                Return lReturn
            End If
        End If

        If lReturn.nValueSyntaxCorrect Then
            ' The key uses iColumn and iRow as passed in. An old entry is always removed first, so
            ' restoring the original value deletes the cell's change while still reporting
            ' nChangeAdded. The logged value passed in becomes the change's OldValue.
            lPosition.X = iColumn
            lPosition.Y = iRow
            If pDic.Contains(lPosition) Then
                pDic.Remove(lPosition)
            End If
            lReturn.nChangeAdded = True
            If Not lOrgValueIsResettingLastChanged Then
                pDic.Add(lPosition, New BExChange(lConvertedValue, iCurrValueChangelog, iColumn, iRow, iDataType))
            End If
        End If
        AddChange = lReturn
    End Function

    Public Sub Clear(ByVal iForceClear As Boolean)
        ' Unless forced, entries survive while the request state is Invalid or the worst message
        ' is an Error, so they can be sent again; the asked flag is not reset here.
        If Not iForceClear Then
            If pDataProvider.Request IsNot Nothing AndAlso pDataProvider.Request.State IsNot Nothing Then
                If pDataProvider.Request.State.Invalid Then
                    'no clearing because of async
                    Return
                End If
            End If
            If pDataProvider.Application.Messages.WorstMessageType = BExMessage.MessageType.Error Then
                Return
            End If
        End If
        pDic.Clear()
        pNewLinesExist = False
    End Sub

    Public Sub ResetNewLinesAsked()
        ' Resets both fields, so the next PendingChange raises DoNewLinesExist again.
        pNewLinesExist = False
        pNewLinesAlreadyAskedInRoundtrip = False
    End Sub

End Class
