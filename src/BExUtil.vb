' Reads feature switches for the client from the server connection's custom properties, lets
' per-user registry values override them, and writes optional performance and memory traces. Every
' flag property goes through CheckServerFlag, which first honours a registry debug override, then
' returns a caller-chosen default when no connection exists, and otherwise compares the server
' property with a target value. ResolveParameter handles the richer ON, OFF and FORCED values,
' letting the registry refine an ON, OFF or empty server value. The nested BExTrace class keeps a
' shared stack of open trace entries: StartTrace pushes one, and EndTrace pops entries down to the
' matching ID. Each popped entry is appended to a semicolon-separated file and echoed to
' System.Diagnostics.Trace, and the trace options are server flags read lazily on first use.
Imports System.Security
Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication


''' <summary>
''' Holds only constants and Shared members, so callers never need an instance; the only mutable
''' state lives in the nested BExTrace class.
''' </summary>
Public Class BExUtil
    'past client versions => Merlin Server
    Private Const c700_ANA_02_GLOB_VARIANTS As String = "700_ANA_02_GLOB_VRNT"
    Private Const c700_ANA_01_VAR_MESS As String = "700_ANA_01_VAR_MESS"

    'current version client versions => Ganja Server
    Private Const cANA_VARIANT_F4IMM As String = "ANA_VARIANT_F4IMM"
    Private Const cANA_USE_OPTIMIZE_STORAGE As String = "ANA_USE_OPTIMIZE_STG"

    Private Const cANA_VAR_MSG_COMP As String = "ANA_VAR_MSG_COMP"
    Private Const cANA_CTX_SENS_DBL_CLK As String = "ANA_CTX_SENS_DBL_CLK"
    Private Const cANA_SHOW_COMMENTS As String = "ANA_SHOW_COMMENTS"
    Private Const cANA_PROCESS_DELTAS As String = "ANA_PROCESS_DELTAS"
    Private Const cANA_CACHE_WORKBOOK As String = "ANA_CACHE_WORKBOOK"

    Private Const cANA_ATTR_NEW_LINES As String = "ANA_ATTR_NEW_LINES"
    Private Const cANA_ALLOW_DP_SORT As String = "ANA_ALLOW_DP_SORT"
    Private Const cANA_DP_COPY_PROMPT As String = "ANA_DP_COPY_PROMPT"
    Private Const cANA_ALLOW_STR_SORT As String = "ANA_ALLOW_STR_SORT"
    Private Const cANA_DONT_OVERWRITEWB As String = "ANA_DONT_OVERWRITEWB"
    Private Const cANA_SAVE_VAR_VALUES As String = "ANA_SAVE_VAR_VALUES"
    Private Const cANA_SHOW_VALUES_HIER As String = "ANA_SHOW_VALUES_HIER"
    Private Const cANA_SKIP_FEND_CHK As String = "ANA_SKIP_FEND_CHK"
    Private Const cANA_TRUST_XL2010 As String = "ANA_TRUST_XL2010"
    Private Const cANA_ENH_VARIANT_SAVE As String = "ANA_ENH_VARIANT_SAVE"
    Private Const cANA_USE_COMPRESSION As String = "ANA_USE_COMPRESSION"
    Private Const cANA_USE_ABAP_BROWSER As String = "ANA_USE_ABAP_BROWSER"
    Private Const cANA_USE_OLD_FLTRFUNC As String = "ANA_USE_OLD_FLTRFUNC"
    Private Const cANA_SET_REFRESH_OPEN As String = "ANA_SET_REFRESH_OPEN"
    Private Const cANA_ENHANCE_REFRESH As String = "ANA_ENHANCE_REFRESH"
    Private Const cANA_NODE_VAR_RESOLVE As String = "ANA_NODE_VAR_RESOLVE"
    ''' <summary>
    ''' These follow the same rule as the constants above: each is passed unchanged to the server
    ''' and, under the debug override, to the registry.
    ''' </summary>
    Private Const cServerFlagDesignModeOpt As String = "ANA_DESIGNMODE_OPT"
    Private Const cServerFlagSerializeParts As String = "ANA_SERIALIZE_PARTS"
    Private Const cServerFlagSingleDPRefreshNew As String = "ANA_SINGLEDPREFR_NEW"
    Private Const cServerFlagUseSidGrid As String = "ANA_USE_SIDGRID"
    Private Const cServerFlagUseSidGridWithBuffer As String = "ANA_USE_SIDGRIDWBUF"
    Private Const cServerFlagUseSidGridDelta As String = "ANA_USE_SIDGRIDDELTA"
    Private Const cServerFlagUseSidGridMass As String = "ANA_USE_SIDGRIDMASS"
    Private Const cServerFlagManHierInput As String = "ANA_MAN_HIER_INPUT"
    Private Const cANA_NON_EXIST_MDVAL As String = "ANA_NON_EXIST_MDVAL"
    Private Const cIsReadModePRequired As String = "ANA_READMODE_P_REQUI"
    Private Const cRRMXQueryVariable As String = "ANA_RRMX_VARIABLE"


    ''' <summary>
    ''' Values recognised by ResolveParameter in a server property or a registry override. Select
    ''' Case and the &lt;&gt; tests compare them case-sensitively, so "on" is not taken as ON.
    ''' </summary>
    Private Const cDefault As String = "CURRENT"
    Private Const cEmpty As String = ""
    Private Const cON As String = "ON"
    Private Const cOFF As String = "OFF"
    Private Const cFORCED As String = "FORCED"       'On NWBC an Registry Entry like this should not be relevant
    Private Const cFORCEDON As String = "FORCEDON"       'On NWBC an Registry Entry like this should not be relevant
    Private Const cFORCEDOFF As String = "FORCEDOFF"       'On NWBC an Registry Entry like this should not be relevant


    Public Shared ReadOnly Property Temp() As String
        Get
            ' A Static local is evaluated only on the first read and then reused for the life of
            ' the process. A later change of pWorkbookTrusted or of the environment therefore does
            ' not move the folder. IIf evaluates both GetEnvironmentVariable calls before choosing
            ' one.
            Static strTemp As String = CStr(IIf(BExApplication.pWorkbookTrusted, Environment.GetEnvironmentVariable("BW"), Environment.GetEnvironmentVariable("TEMP")))
            Return strTemp
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_USE_OPTIMIZE_STG'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActive_USE_OPTIMIZE_STORAGE() As Boolean
        Get
            ' Like every feature property here, this passes True as the default. With no server
            ' connection the feature counts as on; with a connection the property must be exactly
            ' "X".
            Return CheckServerFlag(cANA_USE_OPTIMIZE_STORAGE, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag '700_ANA_01_VAR_MESS'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>

    Public Shared ReadOnly Property isActive700_ANA_01_VAR_MESS() As Boolean
        Get
            ' Or evaluates both sides. The feature is on when the server reports at least the
            ' given version or the flag is set. It is also on when there is no connection, since
            ' both helpers then return True.
            Return CheckServerVersion("70015") Or CheckServerFlag(c700_ANA_01_VAR_MESS, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag '700_ANA_02_GLOB_VRNT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActive700_ANA_02_GLOB_VARIANTS() As Boolean
        Get
            ' Reports only the server flag; unlike isActive700_ANA_01_VAR_MESS, there is no
            ' version shortcut.
            Return CheckServerFlag(c700_ANA_02_GLOB_VARIANTS, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_VARIANT_F4IMM'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_VARIANT_F4IMM() As Boolean
        Get
            Return CheckServerFlag(cANA_VARIANT_F4IMM, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_VAR_MSG_COMP'
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' This flag requires the use of version '700_ANA_01_VAR_MESS'
    ''' </remarks>
    Public Shared ReadOnly Property isActiveANA_VAR_MSG_COMP() As Boolean
        Get
            ' The flag alone is not enough: the version-or-flag check of
            ' isActive700_ANA_01_VAR_MESS must also pass. AndAlso skips that check when the flag
            ' is off.
            isActiveANA_VAR_MSG_COMP = CheckServerFlag(cANA_VAR_MSG_COMP, "X", True) AndAlso isActive700_ANA_01_VAR_MESS
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_CTX_SENS_DBL_CLK'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_CTX_SENS_DBL_CLK() As Boolean
        Get
            Return CheckServerFlag(cANA_CTX_SENS_DBL_CLK, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_SHOW_COMMENTS'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SHOW_COMMENTS() As Boolean
        Get
            Return CheckServerFlag(cANA_SHOW_COMMENTS, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_PROCESS_DELTAS'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_PROCESS_DELTAS() As Boolean
        Get
            Return CheckServerFlag(cANA_PROCESS_DELTAS, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_CACHE_WORKBOOK'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>

    Public Shared ReadOnly Property isActiveANA_CACHE_WORKBOOK() As Boolean
        Get
            Return CheckServerFlag(cANA_CACHE_WORKBOOK, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_ATTR_NEW_LINES'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_ATTR_NEW_LINES() As Boolean
        Get
            Return CheckServerFlag(cANA_ATTR_NEW_LINES, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_ALLOW_DP_SORT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_ALLOW_DP_SORT() As Boolean
        Get
            Return CheckServerFlag(cANA_ALLOW_DP_SORT, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_DP_COPY_PROMPT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_DP_COPY_PROMPT() As Boolean
        Get
            Dim b As Boolean
            ' Same single flag lookup as the other properties; the local variable only holds the
            ' result before returning it.
            b = CheckServerFlag(cANA_DP_COPY_PROMPT, "X", True)
            Return b
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_ALLOW_STR_SORT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_ALLOW_STR_SORT() As Boolean
        Get
            Return CheckServerFlag(cANA_ALLOW_STR_SORT, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_DONT_OVERWRITEWB'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_DONT_OVERWRITEWB() As Boolean
        Get
            Return CheckServerFlag(cANA_DONT_OVERWRITEWB, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'cANA_SAVE_VAR_VALUES'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SAVE_VAR_VALUES() As Boolean
        Get
            Return CheckServerFlag(cANA_SAVE_VAR_VALUES, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'cANA_SHOW_VALUES_HIER'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SHOW_VALUES_HIER() As Boolean
        Get
            Return CheckServerFlag(cANA_SHOW_VALUES_HIER, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_SKIP_FEND_CHK'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SKIP_FEND_CHK() As Boolean
        Get
            Return CheckServerFlag(cANA_SKIP_FEND_CHK, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_TRUST_XL2010'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_TRUST_XL2010() As Boolean
        Get
            Return CheckServerFlag(cANA_TRUST_XL2010, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_ENH_VARIANT_SAVE'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_ENH_VARIANT_SAVE() As Boolean
        Get
            Return CheckServerFlag(cANA_ENH_VARIANT_SAVE, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_USE_COMPRESSION'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_COMPRESSION() As Boolean
        Get
            Return CheckServerFlag(cANA_USE_COMPRESSION, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'ANA_USE_ABAP_BROWSER'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_ABAP_BROWSER() As Boolean
        Get
            Return CheckServerFlag(cANA_USE_ABAP_BROWSER, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_USE_OLD_FLTRFUNC'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_OLD_FLTRFUNC() As Boolean
        Get
            Return CheckServerFlag(cANA_USE_OLD_FLTRFUNC, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'ANA_SET_REFRESH_OPEN'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SET_REFRESH_OPEN() As Boolean
        Get
            Return CheckServerFlag(cANA_SET_REFRESH_OPEN, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_DESIGNMODE_OPT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_DESIGNMODE_OPT() As Boolean
        Get
            Return CheckServerFlag(cServerFlagDesignModeOpt, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_SERIALIZE_PARTS'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SERIALIZE_PARTS() As Boolean
        Get
            Return CheckServerFlag(cServerFlagSerializeParts, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_USE_SIDGRID'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_SIDGRID() As Boolean
        Get
            Return CheckServerFlag(cServerFlagUseSidGrid, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_USE_SIDGRID_W_BUF'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_SIDGRIDWBUF() As Boolean
        Get
            Return CheckServerFlag(cServerFlagUseSidGridWithBuffer, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_USE_SIDGRIDDELTA'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_SIDGRIDDELTA() As Boolean
        Get
            Return CheckServerFlag(cServerFlagUseSidGridDelta, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_USE_SIDGRIDMASS'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_USE_SIDGRIDMASS() As Boolean
        Get
            Return CheckServerFlag(cServerFlagUseSidGridMass, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_MAN_HIER_INPUT'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_MAN_HIER_INPUT() As Boolean
        Get
            Return CheckServerFlag(cServerFlagManHierInput, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_SINGLEDPREFR_NEW'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_SINGLEDPREFR_NEW() As Boolean
        Get
            Return CheckServerFlag(cServerFlagSingleDPRefreshNew, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_NON_EXIST_MDVAL'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_NON_EXIST_MDVAL() As Boolean
        Get
            Return CheckServerFlag(cANA_NON_EXIST_MDVAL, "X", True)
        End Get
    End Property


    ''' <summary>
    ''' Returns the value for the flag 'isActiveANA_NODE_VAR_RESOLVE'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isActiveANA_NODE_VAR_RESOLVE() As Boolean
        Get
            Return CheckServerFlag(cANA_NODE_VAR_RESOLVE, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_READMODE_P_REQUI'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsReadModePRequired() As Boolean
        Get
            Return CheckServerFlag(cIsReadModePRequired, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value for the flag 'ANA_RRMX_VARIABLE'
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsRRMXQueryVariable() As Boolean
        Get
            Return CheckServerFlag(cRRMXQueryVariable, "X", True)
        End Get
    End Property

    ''' <summary>
    ''' Without a connection the server is assumed new enough. Otherwise the version string is
    ''' handed to the connection object, which does the comparison.
    ''' </summary>
    Public Shared Function CheckServerVersion(ByVal iLeastServerVersion As String) As Boolean
        If CommunicationFactory.SAPConnection Is Nothing Then
            Return True
        End If

        Return CommunicationFactory.SAPConnection.CheckServerVersion(iLeastServerVersion)
    End Function

    ''' <summary>
    ''' Overrides Registry Mock 
    ''' </summary>
    ''' <param name="iFlag">Name of the flag in cusprop file</param>
    ''' <param name="iTargetValue">Check for equality</param>
    ''' <returns>True if the server flag equals iTargetValue</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckServerFlag(ByVal iFlag As String, Optional ByVal iTargetValue As String = "X", Optional ByVal iDefault As Boolean = True) As Boolean
        Dim lString As String

        ' Debug override: only when the registry setting DEBUG_FEATURE is "X" does a local
        ' registry value with the flag's own name decide the result. That value gives True for "X"
        ' or "TRUE" in any case and False for anything else. If the value is absent, resolution
        ' continues with the server as usual.
        If (BExRegistryServices.RegistryGet("Analyzer", "DEBUG_FEATURE", "") = "X") Then
            Dim iValue As String = Nothing
            iValue = GetRegistryValue(iFlag)
            If iValue IsNot Nothing Then
                Return CheckRegistryValue(iValue, "X")
            End If
        End If

        ' The caller chooses the fallback when no connection exists: the feature properties pass
        ' True, and the trace options in BExTrace pass False.
        If CommunicationFactory.SAPConnection Is Nothing Then
            Return iDefault
        End If

        ' The property is fetched on every call and nothing is cached here, so a changed value
        ' shows up on the next query.
        lString = CommunicationFactory.SAPConnection.CustomPropertyGet(iFlag)

        ' String.Equals is ordinal and case-sensitive, and comparing with Nothing yields False.
        ' Example: with target "X", a property "X" gives True, while "x", "" or a missing property
        ' give False.
        Return iTargetValue.Equals(lString)
    End Function

    ''' <summary>
    ''' Returns true if the flag in the registry is set to "X" or "TRUE"
    ''' </summary>
    ''' <param name="iFlag">Name of the flag to be checked in registry</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckRegistryFlag(ByVal iFlag As String) As Boolean
        ' Follows the same rule as the debug override in CheckServerFlag, but has no server
        ' fallback. A missing key or value, or a failed read, gives False.
        Dim lValue As String = Nothing
        lValue = GetRegistryValue(iFlag)
        If lValue IsNot Nothing Then
            Return CheckRegistryValue(lValue, "X")
        End If
        Return False
    End Function

    Public Shared Function GetRegistryValue(ByVal iFlag As String) As String
        Dim lNewValue As String = Nothing

        ' Any exception is written to the trace and swallowed, which leaves lNewValue as Nothing.
        ' Callers therefore treat an unreadable registry exactly like an absent value.
        Try
            Dim lRegBEx As Microsoft.Win32.RegistryKey
            ' Opens the key read-only under HKEY_CURRENT_USER, so only the current user's settings
            ' are seen. If the key is missing, the method returns Nothing.
            lRegBEx = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\Analyzer", False)
            If lRegBEx IsNot Nothing Then
                ' ToString turns non-string registry types into text. A DWORD 1 becomes "1", which
                ' CheckRegistryValue does not count as set.
                If lRegBEx.GetValue(iFlag) IsNot Nothing Then
                    lNewValue = lRegBEx.GetValue(iFlag).ToString
                End If
                lRegBEx.Close()
            End If
        Catch secEx As SecurityException
            Trace.WriteLine("BExUtil.GetRegistryValue: System.Security.SecurityException" & secEx.Message)
        Catch unaEx As UnauthorizedAccessException
            Trace.WriteLine("BExUtil.GetRegistryValue: System.UnauthorizedAccessException" & unaEx.Message)
        Catch ex As Exception
            Trace.WriteLine("BExUtil.GetRegistryValue: Exception " & ex.Message)
        End Try

        Return lNewValue

    End Function


    Public Shared Function CheckRegistryValue(ByVal iValue As String, Optional ByVal iTargetValue As String = "X") As Boolean

        ' ToUpper makes the test case-insensitive, so "x", "True" and "TRUE" all count. Nothing
        ' and every other text, including "1" or "YES", give False.
        If iValue Is Nothing Then
            Return False
        ElseIf iValue.ToUpper.Equals("X") Or iValue.ToUpper.Equals("TRUE") Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Shared Function CheckServerSingleDPRefresh() As Boolean

        ' True if either the older property name ANA_SINGLEDPREFRESH or the newer
        ' ANA_SINGLEDPREFR_NEW is "X". Or evaluates both lookups. With no connection, both return
        ' the default True.
        If CheckServerFlag("ANA_SINGLEDPREFRESH", "X", True) Or _
            CheckServerFlag(cServerFlagSingleDPRefreshNew, "X", True) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function CheckServerEnhanceRefreshMenu() As Boolean

        ' A single flag lookup with the default True. The feature is on without a connection, and
        ' with a connection only when the property is "X".
        If CheckServerFlag(cANA_ENHANCE_REFRESH, "X", True) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves a multi-state setting rather than a plain "X" flag. FORCEDON and FORCEDOFF win
    ''' outright, and FORCED gives False. ON, OFF or empty may be replaced by a registry value of
    ''' the same name when iCheckRegistry is True. Without a connection, iDefault is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function ResolveParameter(ByVal iParameter As String, ByVal iCheckRegistry As Boolean, Optional ByVal iDefault As Boolean = False) As Boolean
        Dim flag As String
        Dim newflag As String = Nothing

        If CommunicationFactory.SAPConnection Is Nothing Then
            Return iDefault
        End If

        flag = CommunicationFactory.SAPConnection.CustomPropertyGet(iParameter)
        ' VB string comparison treats Nothing as equal to "". A missing server property therefore
        ' falls into the ON, OFF or empty branch and, without a usable override, ends as False.
        Select Case flag
            Case cFORCED
                ' The test compares cDefault with itself, which holds, so FORCED returns False.
                If cDefault.Equals(cDefault) Then
                    Return False
                Else
                    Return True
                End If
            Case cFORCEDON
                Return True
            Case cFORCEDOFF
                Return False
            Case cON, cOFF, cEmpty
                ' The registry is consulted only on request; otherwise newflag stays Nothing and
                ' the server value is used below.
                If iCheckRegistry Then
                    newflag = GetRegistryValue(iParameter)
                End If
                ' An override is accepted only when it is exactly "ON", "OFF" or "". Example:
                ' server "ON" with registry "OFF" gives False. Server "ON" with registry "off" or
                ' "YES" falls back to "ON" and gives True.
                If newflag Is Nothing _
                Or (newflag <> cON AndAlso newflag <> cOFF AndAlso newflag <> cEmpty) Then
                    newflag = flag
                End If
                Select Case newflag
                    Case cEmpty
                        ' An empty result, whether from the server or from an empty registry
                        ' override, returns False, the same as FORCED.
                        If cDefault.Equals(cDefault) Then
                            Return False
                        Else
                            Return True
                        End If
                    Case cON
                        Return True
                    Case cOFF
                        Return False
                    Case Else

                End Select
            ' Any other server value, such as "X", skips all branches and reaches the final Return
            ' False.
            Case Else
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Optional tracing of nested code sections. Timing and memory figures go both to a CSV file in
    ''' the trace folder and to System.Diagnostics.Trace. All state is Shared, so every caller in
    ''' the process shares one stack and one file.
    ''' </summary>
    Public Class BExTrace

        'Bad part of the code but old and only works with versions with this files structure
        Private Const cFolderBW As String = "BW"
        Private Const cFolderAnalyzer As String = "Analyzer"
        Private Const cFolderTraces As String = "Traces"
        Private Const cFolderImages As String = "Images"
        Private Const cFolderWorkbooks As String = "Workbooks"
        Private Const cExtension As String = ".csv"
        Private Const cSeparator As String = ";"

        ''' <summary>
        ''' pFileName is the path without an extension, probed against both .csv and .xls.
        ''' pFullFileName is the .csv path that LogHeader and Log append to. Both are set only on
        ''' the first run of Init.
        ''' </summary>
        Private Shared pFileName As String
        Private Shared pFullFileName As String
        ''' <summary>
        ''' Filled from server flags by ReadTraceOptions. When pTraceActivationManual is True, Init
        ''' re-reads all three on every query, so tracing can be switched on or off while the
        ''' program runs.
        ''' </summary>
        Private Shared pTraceActivationManual As Boolean
        Private Shared pTracePerformance As Boolean
        Private Shared pTraceMemory As Boolean

        ''' <summary>
        ''' Stack of open TraceInformation entries with the innermost last. StartTrace creates it on
        ''' first use.
        ''' </summary>
        Private Shared pRunningTraces As ArrayList
        Private Shared pInitialized As Boolean = False
        ''' <summary>
        ''' Re-entry guard. LogHeader, called from inside Init, reads TraceActive, which calls
        ''' TracePerformance and Init again; that inner call must return at once.
        ''' </summary>
        Private Shared pInitializing As Boolean = False


        Public Shared ReadOnly Property TempDirectory() As String
            Get
                Return BExUtil.Temp
            End Get
        End Property

        Public Shared ReadOnly Property TraceDirectory() As String
            Get
                ' Rebuilt from Temp on every read. The folder is not created here, so if it is
                ' missing, FileOpen raises an IOException, and the handlers in LogHeader and Log
                ' drop the output.
                Return TempDirectory & "\" & cFolderBW & "\" & cFolderAnalyzer & "\" & cFolderTraces
            End Get
        End Property

        Public Shared ReadOnly Property TraceFileName() As String
            Get
                Return pFileName
            End Get
        End Property

        Public Shared ReadOnly Property TraceFullFileName() As String
            Get
                Return pFullFileName
            End Get
        End Property

        Public Shared ReadOnly Property TraceActive() As Boolean
            Get
                ' Reading either property runs Init. The first query of TraceActive therefore
                ' reads the options and picks the file name.
                If TracePerformance Or TraceMemory Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        '' Trace performance is enabled if server flag is on and TraceActive = true
        Public Shared ReadOnly Property TracePerformance() As Boolean
            Get
                Init()
                Return pTracePerformance
            End Get
        End Property

        '' Trace memory is enabled if server flag is on and TraceActive = true
        Public Shared ReadOnly Property TraceMemory() As Boolean
            Get
                Init()
                Return pTraceMemory
            End Get
        End Property

        ''' <summary>
        ''' Runs in full once, and afterwards again only while manual activation is on. Every run
        ''' re-reads the options, but only the first run chooses the file name.
        ''' </summary>
        Private Shared Sub Init()
            If pInitializing Then
                Return
            End If

            If pInitialized And Not pTraceActivationManual Then
                Return
            End If

            pInitializing = True

            ' Options must be read before the TraceActive test below. Otherwise the first run
            ' would see both trace options still False and never write the header.
            ReadTraceOptions()

            If Not pInitialized Then
                Dim lDT As System.DateTime = System.DateTime.Now
                ' The date and time parts are not zero-padded. A time of 9 hours, 5 minutes and 3
                ' seconds ends the name in "_9_5_3".
                Dim lNow As String = lDT.Year.ToString & "_" & lDT.Month.ToString & _
                                        "_" & lDT.Day.ToString & "_" & lDT.Hour.ToString & _
                                        "_" & lDT.Minute & "_" & lDT.Second
                Dim lTraceFileName As String = "BExUtilTrace_" & lNow
                ' i starts at 0, and the loop raises it until neither the .xls nor the .csv file
                ' exists. Two sessions started in the same second therefore get the suffixes _0
                ' and _1.
                Dim i As Integer
                pFileName = TraceDirectory & "\" & lTraceFileName & "_" & i.ToString
                While System.IO.File.Exists(pFileName & ".xls") OrElse System.IO.File.Exists(pFileName & cExtension) 'Excel renames to xls
                    i += 1
                    pFileName = TraceDirectory & "\" & lTraceFileName & "_" & i.ToString
                End While
                pFullFileName = pFileName & cExtension
            End If

            Try
                ' The header is written only when tracing is on and the file is new. Under manual
                ' activation, it appears the first time tracing is switched on. Finally marks
                ' initialization done even if LogHeader throws.
                If TraceActive AndAlso Not System.IO.File.Exists(pFullFileName) Then
                    LogHeader()
                End If
            Finally
                pInitialized = True
                pInitializing = False
            End Try
        End Sub

        Private Shared Sub ReadTraceOptions()
            ' The default is False, so tracing stays off without a connection. The registry debug
            ' override in CheckServerFlag applies to these names as well.
            pTraceActivationManual = BExUtil.CheckServerFlag("TraceActivationManual", "X", False)
            pTracePerformance = BExUtil.CheckServerFlag("TracePerformance", "X", False)
            pTraceMemory = BExUtil.CheckServerFlag("TraceMemory", "X", False)
        End Sub

        Private Shared Sub LogHeader()
            If Not TraceActive Then
                Return
            End If

            ' Only IOException is swallowed, so any other exception raised while writing
            ' propagates to the caller.
            Try
                Dim i As Short
                ' FreeFile returns the next unused VB file number. The file is opened, written and
                ' closed for each record, so no handle stays open between records.
                i = CShort(FreeFile())
                ' Init calls this only for a file that does not exist yet, so the header is its
                ' first line.
                FileOpen(i, pFullFileName, OpenMode.Append)
                PrintLine(i, "TraceLevel" & cSeparator & "Class" & cSeparator & "Method" & cSeparator & _
                              "StartTime" & cSeparator & "EndTime" & cSeparator & "Duration (sec.)" & cSeparator & _
                              "Start PhysicalMemory" & cSeparator & "End PhysicalMemory" & cSeparator & "PhysicalMemory Consumed" & _
                              cSeparator & "Start VirtualMemory" & cSeparator & "End VirtualMemory" & cSeparator & "VirtualMemory Consumed")
                FileClose(i)
            Catch sysIOEx As System.IO.IOException
                '' no traces if not allowed.
            End Try
        End Sub

        ''' <summary>
        ''' Writes one CSV row per entry. Entries popped without a match in EndTrace keep the
        ''' structure's default end time, duration and end memory values.
        ''' </summary>
        Private Shared Sub Log(ByVal isTraceInformation As TraceInformation)
            If Not TraceActive Then
                Return
            End If

            Try
                Dim i As Short
                i = CShort(FreeFile())
                FileOpen(i, pFullFileName, OpenMode.Append)

                ' The column order must match the header in LogHeader; change both together.
                PrintLine(i, (isTraceInformation.TraceLevel).ToString & cSeparator & _
                             isTraceInformation.ClassName & cSeparator & _
                             isTraceInformation.MethodName & cSeparator & _
                             isTraceInformation.StartTime.ToString & cSeparator & isTraceInformation.EndTime.ToString & cSeparator & isTraceInformation.ElapsedSpan.TotalSeconds.ToString & cSeparator & _
                             isTraceInformation.StartPhysicalMemory.ToString & cSeparator & isTraceInformation.EndPhysicalMemory.ToString & cSeparator & isTraceInformation.PhysicalMemoryUsage.ToString & cSeparator & _
                             isTraceInformation.StartVirtualMemory.ToString & cSeparator & isTraceInformation.EndVirtualMemory.ToString & cSeparator & isTraceInformation.VirtualMemoryUsage.ToString & cSeparator)
                FileClose(i)

            Catch sysIOEx As System.IO.IOException
                '' no traces if not allowed.
            End Try
        End Sub


        ''' <summary>
        ''' On start, writes a blank line and "&gt;&gt;&gt; ID" at the entry's indent. On
        ''' completion, it writes the duration and memory lines the options allow, then
        ''' "&lt;&lt;&lt; ID", and lowers the indent by one.
        ''' </summary>
        Private Shared Sub Trace(ByVal isTraceInformation As TraceInformation)
            If Not TraceActive Then
                Return
            End If

            System.Diagnostics.Trace.IndentLevel = isTraceInformation.TraceIndentLevel

            If Not isTraceInformation.TraceCompleted Then
                System.Diagnostics.Trace.WriteLine("")
                System.Diagnostics.Trace.WriteLine(">>> " & isTraceInformation.ID)
            Else
                If TracePerformance Then
                    System.Diagnostics.Trace.WriteLine("   Duration:        " & isTraceInformation.ElapsedSpan.TotalSeconds & " sec.")
                End If

                If TraceMemory Then
                    System.Diagnostics.Trace.WriteLine("   Virtual Usage:   " & isTraceInformation.VirtualMemoryUsage.ToString & " Bytes")
                    System.Diagnostics.Trace.WriteLine("   Physical Usage:  " & isTraceInformation.PhysicalMemoryUsage.ToString & " Bytes")
                    System.Diagnostics.Trace.WriteLine("   Virtual Memory:  " & isTraceInformation.EndVirtualMemory.ToString & " Bytes")
                    System.Diagnostics.Trace.WriteLine("   Physical Memory: " & isTraceInformation.EndPhysicalMemory.ToString & " Bytes")
                End If

                System.Diagnostics.Trace.WriteLine("<<< " & isTraceInformation.ID)
                ' Returns the indent to the level that was current before the matching StartTrace,
                ' as long as nothing else changed it in between.
                System.Diagnostics.Trace.IndentLevel = isTraceInformation.TraceIndentLevel - 1
            End If
        End Sub

        ''' <summary>
        ''' A value type. The ArrayList holds boxed copies, so the changes EndTrace makes after
        ''' CType affect only its local copy, which is the one logged.
        ''' </summary>
        Private Structure TraceInformation
            Public ID As String
            Public TraceCompleted As Boolean
            Public TraceIndentLevel As Integer
            Public TraceLevel As Integer

            Public ClassName As String
            Public MethodName As String

            '' Performance
            Public StartTime, EndTime As DateTime
            Public ElapsedSpan As TimeSpan

            '' Memory
            Public StartVirtualMemory As Long
            Public EndVirtualMemory As Long
            ''' <summary>
            ''' Each usage value is end minus start, and it is negative when memory shrank during
            ''' the section.
            ''' </summary>
            Public VirtualMemoryUsage As Long

            Public StartPhysicalMemory As Long
            Public EndPhysicalMemory As Long
            Public PhysicalMemoryUsage As Long
        End Structure

        ''' <summary>
        ''' Ignored when tracing is off or the ID is empty. ClassName and MethodName are both filled
        ''' with the ID.
        ''' </summary>
        Public Shared Sub StartTrace(ByVal iID As String, Optional ByVal iNewLine As Boolean = False)
            If Not TraceActive Then
                Return
            End If

            If iID Is Nothing OrElse iID = "" Then
                Return
            End If

            If pRunningTraces Is Nothing Then
                pRunningTraces = New ArrayList()
            End If

            Dim lTraceInformation As TraceInformation = Nothing
            lTraceInformation.ID = iID
            lTraceInformation.TraceIndentLevel = System.Diagnostics.Trace.IndentLevel + 1
            lTraceInformation.ClassName = iID
            lTraceInformation.MethodName = iID
            ' Nesting depth of the new entry: 1 for the outermost, 2 for one started inside it,
            ' and so on.
            lTraceInformation.TraceLevel = pRunningTraces.Count + 1


            If TraceMemory Then
                ' Collecting, waiting for finalizers and collecting again frees pending garbage
                ' before the baseline is taken. The end reading in EndTrace is taken without a
                ' collection.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()

                lTraceInformation.StartVirtualMemory = System.Diagnostics.Process.GetCurrentProcess().VirtualMemorySize64
                lTraceInformation.StartPhysicalMemory = System.Diagnostics.Process.GetCurrentProcess().WorkingSet64
            End If

            If TracePerformance Then
                lTraceInformation.StartTime = System.DateTime.Now
            End If

            pRunningTraces.Add(lTraceInformation)

            Trace(lTraceInformation)
        End Sub

        ''' <summary>
        ''' Closes the innermost open entry whose ID matches. Entries above it are abandoned, and
        ''' each is logged unfinished.
        ''' </summary>
        Public Shared Sub EndTrace(ByVal iID As String)
            If Not TraceActive Then
                Return
            End If

            If iID Is Nothing OrElse iID = "" Then
                Return
            End If

            If pRunningTraces Is Nothing Then
                Return
            End If

            Dim lTraceInformation As TraceInformation = Nothing
            Dim i As Integer

            ' Pops from the innermost entry outwards. Example: with A, B and C open, EndTrace("B")
            ' removes and logs C unfinished, then removes B and completes it, leaving A open.
            For i = pRunningTraces.Count - 1 To 0 Step -1
                lTraceInformation = CType(pRunningTraces.Item(i), TraceInformation)
                pRunningTraces.RemoveAt(i)
                If lTraceInformation.ID = iID Then
                    lTraceInformation.TraceCompleted = True
                    Exit For
                Else
                    Log(lTraceInformation)
                End If
            Next

            ' If no entry matched, the loop has emptied the whole stack, and nothing more is
            ' logged for this ID.
            If Not lTraceInformation.TraceCompleted Then
                Return
            End If

            If TracePerformance Then
                lTraceInformation.EndTime = System.DateTime.Now
                ' The duration is the tick difference between the two stamps. StartTime is set
                ' only if performance tracing was on when the entry started.
                lTraceInformation.ElapsedSpan = New TimeSpan(lTraceInformation.EndTime.Ticks - lTraceInformation.StartTime.Ticks)
            End If

            If TraceMemory Then
                lTraceInformation.EndVirtualMemory = System.Diagnostics.Process.GetCurrentProcess().VirtualMemorySize64
                lTraceInformation.EndPhysicalMemory = System.Diagnostics.Process.GetCurrentProcess().WorkingSet64
                lTraceInformation.VirtualMemoryUsage = lTraceInformation.EndVirtualMemory - lTraceInformation.StartVirtualMemory
                lTraceInformation.PhysicalMemoryUsage = lTraceInformation.EndPhysicalMemory - lTraceInformation.StartPhysicalMemory
            End If

            Log(lTraceInformation)

            Trace(lTraceInformation)
        End Sub

        ''' <summary>
        ''' Writes even when tracing is off. Flush pushes the message to the listeners at once.
        ''' </summary>
        Public Shared Sub WriteToTrace(ByVal iMessage As String)
            System.Diagnostics.Trace.WriteLine(iMessage)
            System.Diagnostics.Trace.Flush()
        End Sub

        ''' <summary>
        ''' Walks the InnerException chain. For each exception it writes a time-stamped header,
        ''' ToString, Message and StackTrace, then flushes.
        ''' </summary>
        Public Shared Sub WriteExceptionToTrace(ByVal iException As Exception)
            Dim lException As Exception = iException
            Dim lInnerException As Integer
            While lException IsNot Nothing
                System.Diagnostics.Trace.WriteLine("-------------------" & Date.Now.ToString & "-------------------")
                System.Diagnostics.Trace.WriteLine(lException.ToString)
                System.Diagnostics.Trace.WriteLine(lException.Message)
                System.Diagnostics.Trace.WriteLine(lException.StackTrace)
                System.Diagnostics.Trace.Flush()
                lException = lException.InnerException
                ' The outermost exception is unnumbered, and its first inner exception is labelled
                ' "Inner Exception: 1".
                lInnerException += 1
                If lException IsNot Nothing Then
                    System.Diagnostics.Trace.WriteLine("--------------------------------------------------------------------------")
                    System.Diagnostics.Trace.WriteLine("Inner Exception: " & lInnerException.ToString)
                Else
                    System.Diagnostics.Trace.WriteLine("--------------------------------------------------------------------------")
                End If
                System.Diagnostics.Trace.Flush()
            End While
        End Sub
    End Class

End Class
