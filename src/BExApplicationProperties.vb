' Holds the per-workbook settings of a BExApplication and converts them to and from a flat list of
' BExDeSer_Properties ID/value pairs. CreateFromDeSer walks a loaded list and sends each known ID
' through the matching property setter, so loading has the same side effects as setting a value by
' hand. Serialize builds the list back in a fixed order. Flags travel as "X" or an empty string,
' enums as their integer text, and the password as plain text read out of a SecureString. The
' AllowDragAndDrop setter calls back into the owning application, and Theme and StyleUpdateMode
' raise ThemeChanged only when the value really changes.
Option Strict Off
Option Explicit On

Imports BExCommon
Imports BExCommon.Constants
Imports System.Security

Public NotInheritable Class BExApplicationProperties

    ''' <summary>
    ''' Serialize writes only Design as "X" under WORKBOOK_MODE; Analysis, the constructor default,
    ''' becomes an empty string.
    ''' </summary>
    Public Enum BExApplicationMode
        Design
        Analysis
    End Enum
    ''' <summary>
    ''' Stored and serialized as its integer value (Always 0, Add 1, Never 2), so reordering the
    ''' members changes what saved lists mean.
    ''' </summary>
    Public Enum BExStyleUpdateMode
        Always
        Add
        Never
    End Enum

    ''' <summary>
    ''' Also serialized as integer text, under PARENT_MODE; the constructor starts it at Calculated.
    ''' </summary>
    Public Enum BExParentMode
        Calculated
        DataProvider
        WorkbookId
    End Enum

    ''' <summary>
    ''' Raised by the Theme and StyleUpdateMode setters, and only when the new value differs from
    ''' the stored one.
    ''' </summary>
    Friend Delegate Sub ThemeChangedEventHandler()
    Friend Event ThemeChanged As ThemeChangedEventHandler
    ''' <summary>
    ''' Raised by the AllowDragAndDrop setter on every set, even when the value is unchanged, after
    ''' the owning application has been notified.
    ''' </summary>
    Public Delegate Sub DragAndDropChangedEventHandler()
    Public Event DragAndDropChanged As DragAndDropChangedEventHandler
    Private pApplicationMode As BExApplicationMode
    Private pProperties(13) As BExDeSer_Properties
    ''' <summary>
    ''' Field initializers give defaults that hold until CreateFromDeSer or a setter overrides them;
    ''' the constructor sets further defaults.
    ''' </summary>
    Private pAllowDragAndDrop As Boolean = True
    Private pMeltVariables As Boolean = True
    Private pForceVarScreen As Boolean = False
    ''' <summary>
    ''' Placeholder texts, replaced on load by the values stored under the IDs #NV and #NU.
    ''' </summary>
    Private pNotExistsValue As String = "#NV"
    Private pNotUniqueValue As String = "#NU"
    Private pOldRangeForVarValues
    Private pDPListSaveAndReuseVar As New Hashtable
    Private pExitMacroOnRefresh As String
    Private pExitMacroOnRefreshDeactivated As String
    Private pNoWrap As Boolean
    ''' <summary>
    ''' Holds the password for the object's lifetime; ConvertToSecureString clears and refills it,
    ''' and the Password getter copies it back into a plain String.
    ''' </summary>
    Private pPassword As New SecureString
    Private pProcessVariablesOnRefresh As Boolean
    Private pProtectWB As Boolean
    Private pRefreshWBOnOpen As Boolean
    Private pStyleUpdateMode As BExStyleUpdateMode
    Private pTheme As String
    Private pTransferMode As BExApplication.BExTransferMode
    Private pShowPersVariables As Boolean
    Private pApplication As BExApplication
    Private pParentMode As BExParentMode
    Private pParentValue As String
    Private pSupportSingleDataProviderRefresh As Boolean
    Private pUseOptimizeStorage As Boolean
    Private pWorkbookId As String
    Private pOptimizeForLargeWorkbook As Boolean

    Public Property ApplicationMode() As BExApplicationMode
        Get
            ApplicationMode = pApplicationMode
        End Get
        Set(ByVal Value As BExApplicationMode)
            pApplicationMode = Value
        End Set
    End Property

    Public Property AllowDragAndDrop() As Boolean
        Get
            AllowDragAndDrop = pAllowDragAndDrop
        End Get
        Set(ByVal Value As Boolean)
            ' The owning application is flagged and its buffer submitted before listeners hear of
            ' the change. pApplication must be non-null here, so this setter, including when
            ' reached from CreateFromDeSer, depends on the constructor having received a real
            ' application.
            pAllowDragAndDrop = Value
            pApplication.SetServerStateChanged()
            pApplication.SubmitBuffer()
            RaiseEvent DragAndDropChanged()
        End Set
    End Property

    Public Property ExitMacroOnRefreshDeactivated() As String
        Get
            ExitMacroOnRefreshDeactivated = pExitMacroOnRefreshDeactivated
        End Get
        Set(ByVal Value As String)
            pExitMacroOnRefreshDeactivated = Value
        End Set
    End Property

    Public Property ExitMacroOnRefresh() As String
        Get
            ExitMacroOnRefresh = pExitMacroOnRefresh
        End Get
        Set(ByVal Value As String)
            pExitMacroOnRefresh = Value
        End Set
    End Property

    Public Property MeltVariables() As Boolean
        Get
            MeltVariables = pMeltVariables
        End Get
        Set(ByVal Value As Boolean)
            pMeltVariables = Value
        End Set
    End Property

    Public Property NoWrap() As Boolean
        Get
            NoWrap = pNoWrap
        End Get
        Set(ByVal Value As Boolean)
            pNoWrap = Value
        End Set
    End Property

    Public Property NotUniqueValue() As String
        Get
            NotUniqueValue = pNotUniqueValue
        End Get
        Set(ByVal Value As String)
            pNotUniqueValue = Value
        End Set
    End Property

    Public Property NotExistsValue() As String
        Get
            NotExistsValue = pNotExistsValue
        End Get
        Set(ByVal Value As String)
            pNotExistsValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading returns a plain-text copy of the secure store. Writing replaces it, except that
    ''' Nothing or an empty string leaves the previous password in place.
    ''' </summary>
    Public Property Password() As String
        Get
            Return ConvertToUnSecureString(pPassword)
        End Get
        Set(ByVal Value As String)
            ConvertToSecureString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Clears before appending so that a new password replaces the old one instead of extending it;
    ''' because of the length check, this method can never leave the store empty.
    ''' </summary>
    Private Sub ConvertToSecureString(ByVal iString As String)
        If Not (iString Is Nothing) AndAlso iString.Length > 0 Then
            pPassword.Clear()
            Dim myChar As Char
            For Each myChar In iString
                pPassword.AppendChar(myChar)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the secure contents to unmanaged memory and builds a managed string from them. The
    ''' Finally block then zeroes and frees that memory whether or not the read succeeded.
    ''' </summary>
    Private Function ConvertToUnSecureString( _
      ByVal iString As SecureString) As String
        Dim tString As IntPtr = IntPtr.Zero
        Try
            tString = _
              Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(iString)
            Return Runtime.InteropServices.Marshal.PtrToStringUni(tString)
        Finally
            Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(tString)
        End Try
    End Function

    Public Property ProcessVariableOnRefresh() As Boolean
        Get
            ProcessVariableOnRefresh = pProcessVariablesOnRefresh
        End Get
        Set(ByVal Value As Boolean)
            pProcessVariablesOnRefresh = Value
        End Set
    End Property

    Public Property ShowPersVariables() As Boolean
        Get
            ShowPersVariables = pShowPersVariables
        End Get
        Set(ByVal Value As Boolean)
            pShowPersVariables = Value
        End Set
    End Property

    Public Property SupportSingleDataProviderRefresh() As Boolean
        Get
            SupportSingleDataProviderRefresh = pSupportSingleDataProviderRefresh
        End Get
        Set(ByVal Value As Boolean)
            pSupportSingleDataProviderRefresh = Value
        End Set
    End Property

    Public Property ProtectWB() As Boolean
        Get
            ProtectWB = pProtectWB
        End Get
        Set(ByVal Value As Boolean)
            pProtectWB = Value
        End Set
    End Property

    Public Property RefreshWBOnOpen() As Boolean
        Get
            RefreshWBOnOpen = pRefreshWBOnOpen
        End Get
        Set(ByVal Value As Boolean)
            pRefreshWBOnOpen = Value
        End Set
    End Property

    Public Property StyleUpdateMode() As BExStyleUpdateMode
        Get
            StyleUpdateMode = pStyleUpdateMode
        End Get
        Set(ByVal Value As BExStyleUpdateMode)
            ' Compares before storing so that ThemeChanged fires only on a real change. For
            ' example, Always to Never raises it once, and Never to Never raises nothing.
            Dim bChanged As Boolean = CBool(IIf(Value = pStyleUpdateMode, False, True))
            pStyleUpdateMode = Value
            If bChanged Then RaiseEvent ThemeChanged()
        End Set
    End Property

    Public Property Theme() As String
        Get
            Theme = pTheme
        End Get
        Set(ByVal sValue As String)
            ' VB string equality treats Nothing and "" as equal, so setting "" while pTheme is
            ' Nothing stores "" without raising ThemeChanged.
            Dim bChanged As Boolean = CBool(IIf(sValue = pTheme, False, True))
            pTheme = sValue
            If bChanged Then RaiseEvent ThemeChanged()
        End Set
    End Property

    Public Property TransferMode() As BExApplication.BExTransferMode
        Get
            TransferMode = pTransferMode
        End Get
        Set(ByVal Value As BExApplication.BExTransferMode)
            pTransferMode = Value
        End Set
    End Property

    Public Property ParentMode() As BExParentMode
        Get
            ParentMode = pParentMode
        End Get
        Set(ByVal Value As BExParentMode)
            pParentMode = Value
        End Set
    End Property

    Public Property ParentValue() As String
        Get
            ParentValue = pParentValue
        End Get
        Set(ByVal Value As String)
            pParentValue = Value
        End Set
    End Property

    Public Property UseOptimizeStorage() As Boolean
        Get
            Return pUseOptimizeStorage
        End Get
        Set(ByVal value As Boolean)
            pUseOptimizeStorage = value
        End Set
    End Property

    Public Property WorkbookId() As String
        Get
            ' Callers never see Nothing: an unset id reads as an empty string, although the setter
            ' can still store Nothing.
            If pWorkbookId Is Nothing Then
                Return ""
            End If
            Return pWorkbookId
        End Get
        Set(ByVal value As String)
            pWorkbookId = value
        End Set
    End Property

    Public Property OptimizeForLargeWorkbook() As Boolean
        Get
            Return pOptimizeForLargeWorkbook
        End Get
        Set(ByVal value As Boolean)
            pOptimizeForLargeWorkbook = value
        End Set
    End Property

    ''' <summary>
    ''' Sets defaults beyond the field initializers: variables processed on refresh, personal
    ''' variables shown, workbook unprotected, Analysis mode, transfer before navigation, Calculated
    ''' parent mode and optimized storage on. pWorkbookId starts as "" so that Serialize writes an
    ''' empty string rather than Nothing.
    ''' </summary>
    Friend Sub New(ByVal iApplication As BExApplication)
        Dim ParameterClass As New BExParameter
        ProcessVariableOnRefresh = True
        Me.ShowPersVariables = True
        Me.ProtectWB = False
        pApplication = iApplication
        TransferMode = BExApplication.BExTransferMode.TransferBeforeNavigation
        Me.ApplicationMode = BExApplicationMode.Analysis
        pParentMode = BExParentMode.Calculated
        pParentValue = ""
        pWorkbookId = ""
        Me.UseOptimizeStorage = True
    End Sub

    ''' <summary>
    ''' Applies each ID/value pair through the property setters, so a loaded ALLOW_DRAG_AND_DROP
    ''' calls into the application and a changed THEME or STYLE_UPDATE_MODE raises ThemeChanged. A
    ''' Nothing array is ignored, unknown IDs fall through the Select Case with no effect, and a
    ''' repeated ID ends up with its last value.
    ''' </summary>
    Public Sub CreateFromDeSer(ByVal iPropties() As BExDeSer_Properties)
        Dim Propty As BExDeSer_Properties

        If Not (iPropties Is Nothing) Then
            For Each Propty In iPropties
                Select Case Propty.ID
                    ' A flag is true only for the value "X"; any other text, including an empty
                    ' string, sets it false.
                    Case "ALLOW_DRAG_AND_DROP" : AllowDragAndDrop = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "REFRESH_EXIT_MACRO" : ExitMacroOnRefresh = Propty.VALUE
                    Case "PROCESS_VARIABLE" : ProcessVariableOnRefresh = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "SHOW_PERS_VARIABLES" : ShowPersVariables = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "MELT_VARIABLES" : MeltVariables = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "PROTECT_WORKBOOK" : ProtectWB = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "REFRESH_WB_ON_OPEN" : RefreshWBOnOpen = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "REFRESH_EXIT_MACRO_DEACTIVATED" : ExitMacroOnRefreshDeactivated = Propty.VALUE
                    ' Goes through the Password setter, so an empty stored password leaves any
                    ' current password unchanged.
                    Case "WORKBOOK_PASSWORD" : Password = CStr(Propty.VALUE)
                    Case "THEME" : Theme = Propty.VALUE
                    ' Enum values arrive as integer text: "2" parses to Never. An empty value
                    ' keeps the current setting. Non-numeric text makes Integer.Parse throw, which
                    ' stops the loop and leaves only the earlier pairs applied.
                    Case "STYLE_UPDATE_MODE" : If (Propty.VALUE <> "") Then StyleUpdateMode = CType(Integer.Parse(Propty.VALUE), BExStyleUpdateMode)
                    Case "TRANSFER_MODE" : If (Propty.VALUE <> "") Then TransferMode = CType(Integer.Parse(Propty.VALUE), BExApplication.BExTransferMode)
                    Case "PARENT_MODE" : If (Propty.VALUE <> "") Then ParentMode = CType(Integer.Parse(Propty.VALUE), BExParentMode)
                    Case "PARENT_VALUE" : ParentValue = Propty.VALUE
                    ' Written to the field rather than through the setter, and only when
                    ' non-empty, so a blank entry keeps the existing id.
                    Case "WORKBOOK_ID" : If (Propty.VALUE <> "") Then pWorkbookId = Propty.VALUE
                    Case "#NV" : NotExistsValue = CStr(Propty.VALUE)
                    Case "#NU" : NotUniqueValue = CStr(Propty.VALUE)
                    Case "NO_WRAP" : NoWrap = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "SUPPORT_SINGLE_DP_REFRESH" : SupportSingleDataProviderRefresh = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "USE_OPTIMIZE_STORAGE" : UseOptimizeStorage = CBool(IIf(Propty.VALUE = "X", True, False))
                    Case "OPTIMIZE_LARGE_WORKBOOK" : OptimizeForLargeWorkbook = CBool(IIf(Propty.VALUE = "X", True, False))
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a new array of ID/value pairs in a fixed order, using the same encodings that
    ''' CreateFromDeSer reads: "X" or "" for flags and integer text for enums. For example,
    ''' ParentMode DataProvider becomes "1".
    ''' </summary>
    Friend Function Serialize() As BExDeSer_Properties()
        Dim Propty As BExDeSer_Properties
        Dim a_List As New ArrayList

        Propty.ID = "ALLOW_DRAG_AND_DROP"
        Propty.VALUE = IIf(pAllowDragAndDrop, "X", "")
        a_List.Add(Propty)
        Propty.ID = "REFRESH_EXIT_MACRO"
        Propty.VALUE = pExitMacroOnRefresh
        a_List.Add(Propty)
        ' The deactivated exit macro is written only when it holds non-blank text after trimming,
        ' whereas REFRESH_EXIT_MACRO above is always written.
        If Trim(Me.ExitMacroOnRefreshDeactivated) <> "" Then
            Propty.ID = "REFRESH_EXIT_MACRO_DEACTIVATED"
            Propty.VALUE = Me.ExitMacroOnRefreshDeactivated
            a_List.Add(Propty)
        End If
        Propty.ID = "PROCESS_VARIABLE"
        Propty.VALUE = IIf(Me.ProcessVariableOnRefresh, "X", "")
        a_List.Add(Propty)
        Propty.ID = "MELT_VARIABLES"
        Propty.VALUE = IIf(Me.MeltVariables, "X", "")
        a_List.Add(Propty)
        Propty.ID = "PROTECT_WORKBOOK"
        Propty.VALUE = IIf(Me.ProtectWB, "X", "")
        a_List.Add(Propty)
        Propty.ID = "REFRESH_WB_ON_OPEN"
        Propty.VALUE = IIf(Me.RefreshWBOnOpen, "X", "")
        a_List.Add(Propty)
        Propty.ID = "WORKBOOK_PASSWORD"
        ' The password is stored in the list as plain text taken from the secure store.
        Propty.VALUE = Me.Password
        a_List.Add(Propty)
        Propty.ID = "THEME"
        Propty.VALUE = Me.Theme
        a_List.Add(Propty)
        Propty.ID = "STYLE_UPDATE_MODE"
        Propty.VALUE = CInt(pStyleUpdateMode).ToString
        a_List.Add(Propty)
        Propty.ID = "TRANSFER_MODE"
        Propty.VALUE = CInt(pTransferMode).ToString
        a_List.Add(Propty)
        Propty.ID = "#NV"
        Propty.VALUE = pNotExistsValue
        a_List.Add(Propty)
        Propty.ID = "#NU"
        Propty.VALUE = pNotUniqueValue
        a_List.Add(Propty)
        Propty.ID = "NO_WRAP"
        Propty.VALUE = IIf(Me.NoWrap, "X", "")
        a_List.Add(Propty)
        ' Encodes ApplicationMode as a flag: "X" for Design and empty for Analysis.
        Propty.ID = "WORKBOOK_MODE"
        Propty.VALUE = CStr(IIf(Me.ApplicationMode = BExApplicationMode.Design, "X", ""))
        a_List.Add(Propty)
        Propty.ID = "SHOW_PERS_VARIABLES"
        Propty.VALUE = CStr(IIf(pShowPersVariables, "X", ""))
        a_List.Add(Propty)
        Propty.ID = "WORKBOOK_ID"
        Propty.VALUE = pWorkbookId
        a_List.Add(Propty)
        Propty.ID = "PARENT_MODE"
        Propty.VALUE = CInt(pParentMode).ToString
        a_List.Add(Propty)
        Propty.ID = "PARENT_VALUE"
        Propty.VALUE = pParentValue
        a_List.Add(Propty)
        Propty.ID = "SUPPORT_SINGLE_DP_REFRESH"
        Propty.VALUE = CStr(IIf(pSupportSingleDataProviderRefresh, "X", ""))
        a_List.Add(Propty)
        Propty.ID = "USE_OPTIMIZE_STORAGE"
        Propty.VALUE = CStr(IIf(pUseOptimizeStorage, "X", ""))
        a_List.Add(Propty)
        Propty.ID = "OPTIMIZE_LARGE_WORKBOOK"
        Propty.VALUE = CStr(IIf(pOptimizeForLargeWorkbook, "X", ""))
        a_List.Add(Propty)
        ' Passing the element type to ToArray yields a typed BExDeSer_Properties array instead of
        ' an Object array, which the CType then narrows.
        Return CType(a_List.ToArray(GetType(BExDeSer_Properties)), BExDeSer_Properties())
    End Function
End Class
