Option Explicit On

Imports com.sap.bi.et.common
Imports System.Collections
Imports System.Runtime.InteropServices

'**
''H<description>
''Class to handle a exception.
''</description>
''</H>
'**
Public Class BExException
    Implements IBExExceptionDeSer

#Region " Enumerations "

    '**
    ''H<description>
    ''Enumeration which indicates the state of the exception-definition (CODE_RESTR_STATE).
    ''</description>
    ''</H>
    '**
    Public Enum BExExceptionState
        Inactive '** "0" the exception is inactive (invalid)
        Active '** "1" the exception is active (valid)
    End Enum

    '**
    ''H<description>
    ''Enumeration which indicates the activity of the exception management.
    ''</description>
    ''</H>
    '**
    Public Enum BExExceptionActivity
        SetException '** An exception has been added, deleted or the value has changed
        DeleteException '** An exception has been deleted
    End Enum

#End Region

#Region " Private Members "

    Private pChaRests As BExCharacteristicRestrictions
    Private pException As BExDeSer_Con
    Private pExcTerms As BExExceptionTerms
    Private pFac() As BExDeSer_Fac
    Private pRequest As BExRequest
    Private pFactors As BExFactors
    Private pActivity As BExExceptionActivity
    Private pDefinitionStructure1 As String = Nothing
    Private pDefinitionStructure2 As String = Nothing
    Private pDisplayStructure1 As String
    Private pDisplayStructure2 As String
    Private pChanged As Boolean

#End Region

#Region " Properties "

    '****
    ''H<description>
    ''Get/Set the definition (key for the structure member) of the first exception definition structure.
    ''</description>
    ''</H>
    '****
    Public Property DefinitionStructure1() As String
        Get
            Return pDefinitionStructure1
        End Get
        Set(ByVal Value As String)
            ' Setting a definition structure does not mark the exception changed;
            ' UpdateToServer sends it only if another setter or Delete did.
            pDefinitionStructure1 = Value
        End Set
    End Property

    '****
    ''H<description>
    ''Get/Set the definition (key for the structure member) of the second exception definition structure.
    ''</description>
    ''</H>
    '****
    Public Property DefinitionStructure2() As String
        Get
            Return pDefinitionStructure2
        End Get
        Set(ByVal Value As String)
            pDefinitionStructure2 = Value
        End Set
    End Property


    '****
    ''H<description>
    ''Get/Set the display value of the first exception definition structure.
    ''</description>
    ''</H>
    '****
    <ComVisible(False), Obsolete("This properties are obsolete. This functionality is now available in the selectors.")> _
    Public Property DisplayStructure1() As String
        Get
            Return pDisplayStructure1
        End Get
        Set(ByVal Value As String)
            pDisplayStructure1 = Value
        End Set
    End Property

    '****
    ''H<description>
    ''Get/Set the display value of the second exception definition structure.
    ''</description>
    ''</H>
    '****
    <ComVisible(False), Obsolete("This properties are obsolete. This functionality is now available in the selectors.")> _
    Public Property DisplayStructure2() As String
        Get
            Return pDisplayStructure2
        End Get
        Set(ByVal Value As String)
            pDisplayStructure2 = Value
        End Set
    End Property

    '****
    ''H<description>
    ''Is the absolute range of the exception set?.
    ''</description>
    ''</H>
    '****
    Public Property ApplyToResultsOnly() As Boolean
        Get
            ' Any value other than "1" or "2" falls through and returns False, the Boolean
            ' default.
            Select Case pException.EXCABSREL
                Case "1" ' The exception is relative or totals only.
                    Return True
                Case "2" ' The exception is absolute
                    Return False
            End Select
        End Get
        Set(ByVal Value As Boolean)
            ' This setter does not mark the exception changed either. "1" stands for results
            ' only, "2" for absolute.
            Select Case Value
                Case True
                    pException.EXCABSREL = "1"
                Case False
                    pException.EXCABSREL = "2"
            End Select
        End Set
    End Property

    '****
    ''H<description>
    ''Returns the exception key.
    ''</description>
    ''</H>
    '****
    Public Property ElementUId() As String
        Get
            Return pException.ELTUID
        End Get
        Set(ByVal Value As String)
            pException.ELTUID = Value
        End Set
    End Property

    '****
    ''H<description>
    ''Is the exception active?
    ''</description>
    ''</H>
    '****
    Public Property Active() As Boolean
        Get
            ' Any value other than "" or "X" falls through and returns False.
            Select Case pException.ACTIVE
                Case ""
                    Return False
                Case "X"
                    Return True
            End Select
        End Get
        Set(ByVal Value As Boolean)
            pException.ACTIVE = If(Value, "X", "")
            SetChanged()
        End Set
    End Property

    '****
    ''H<description>
    ''Is the exception static?
    ''</description>
    ''</H>
    '****
    <ComVisible(False)> _
    Public ReadOnly Property [Static]() As Boolean
        Get
            Select Case pException.[STATIC]
                Case ""
                    Return False
                Case "X"
                    Return True
            End Select
        End Get
    End Property

    '****
    ''H<description>
    ''Is the exception set to not applies to the data cells?
    ''</description>
    ''</H>
    '****
    <ComVisible(False)> _
    Public ReadOnly Property NotAppliesToDataCells() As Boolean
        Get
            Select Case pException.EXC_NO_DISP_CELL
                Case ""
                    Return False
                Case "X"
                    Return True
            End Select
        End Get
    End Property

    '****
    ''H<description>
    ''Is the exception set to apply after the list calculation?
    ''</description>
    ''</H>
    '****
    Public Property ExceptionAfterListCalc() As Boolean
        Get
            Select Case pException.EXC_AFT_LISTCALC
                Case ""
                    Return False
                Case "X"
                    Return True
            End Select
        End Get
        Set(ByVal Value As Boolean)
            pException.EXC_AFT_LISTCALC = If(Value, "X", "")
            SetChanged()
        End Set
    End Property

    '****
    ''H<description>
    ''returns the factors
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property Factors() As BExFactors Implements IBExExceptionDeSer.Factors
        Get
            Return pFactors
        End Get
    End Property

    '****
    ''H<description>
    ''Returns the request which owns the exception.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property Request() As BExRequest Implements IBExExceptionDeSer.Request
        Get
            Return pRequest
        End Get
    End Property

    '****
    ''H<description>
    ''Returns the restrictions of the exceptions.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property Restrictions() As BExCharacteristicRestrictions
        Get
            Return pChaRests
        End Get
    End Property

    '****
    ''H<description>
    ''Returns the definitions of the exceptions.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property Terms() As BExExceptionTerms
        Get
            Return pExcTerms
        End Get
    End Property

    '****
    ''H<description>
    ''Get/Set the text of the exception.
    ''</description>
    ''</H>
    '****
    Public Property Text() As String
        Get
            Return pException.DESCRIPTION
        End Get
        Set(ByVal Value As String)
            pException.DESCRIPTION = Value
            SetChanged()
        End Set
    End Property

#End Region

#Region " Constructors "

    '****
    ''H<description>
    ''Creates a new exception.
    ''</description>
    ''<param name="iRequest">The request which owns the exception.</param>
    ''</H>
    '****
    Friend Sub New(ByVal iRequest As BExRequest)
        ' Terms, restrictions and factors stay Nothing until CreateFromDeSer builds them.
        pRequest = iRequest
    End Sub

    Friend Sub New(ByVal iRequest As BExRequest, ByVal iEltuid As String)
        pRequest = iRequest
        ElementUId = iEltuid
        ' Factors and the stored factor rows are not created by this constructor.
        pChaRests = New BExCharacteristicRestrictions(Me)
        pExcTerms = New BExExceptionTerms(Me)
    End Sub

#End Region

#Region " Friend Methods "

    '****
    ''H<description>
    ''Creates the exception from deserialisation structures.
    ''</description>
    ''</H>
    '****
    Friend Sub CreateFromDeSer( _
        ByVal iDeSerCon As BExDeSer_Con, _
        ByRef iCon() As BExDeSer_Con, _
        ByRef iFac() As BExDeSer_Fac, _
        ByVal iEltuid As String)

        Dim tmpFac As BExDeSer_Fac
        Dim tmpFacs As New ArrayList
        Dim facs() As BExDeSer_Fac

        pException = iDeSerCon
        ' All factor rows of this exception are kept in pFac, so Serialize can write them back
        ' as loaded.
        For Each tmpFac In iFac
            If tmpFac.ELTUID = iEltuid Then
                tmpFacs.Add(tmpFac)
            End If
        Next
        ' Only rows of this exception with IOBJNM "1STRUC" name the definition structures. One
        ' row sets Structure1, two rows set both in array order; none or more than two leave
        ' both unset.
        facs = Array.FindAll(iFac, Function(f As BExDeSer_Fac) f.ELTUID = iEltuid And f.IOBJNM = "1STRUC")
        Select Case facs.Length
            Case 1
                DefinitionStructure1 = facs(0).LOW
            Case 2
                DefinitionStructure1 = facs(0).LOW
                pDefinitionStructure2 = facs(1).LOW
        End Select
        ' Terms, restrictions and factors each pick their own rows for iEltuid out of the full
        ' iFac array.
        pExcTerms = New BExExceptionTerms(Me)
        pExcTerms.CreateFromDeSer(iFac, iEltuid)
        pChaRests = New BExCharacteristicRestrictions(Me)
        pChaRests.CreateFromDeSer(iFac, iEltuid)
        pFactors = New BExFactors(Me)
        pFactors.CreateFromDeSer(iFac, iEltuid)
        pFac = CType(tmpFacs.ToArray(GetType(BExDeSer_Fac)), BExDeSer_Fac())
        ' The loaded state counts as unchanged, so UpdateToServer sends nothing until a setter
        ' runs.
        pChanged = False
    End Sub

    '****
    ''H<description>
    ''Creates deserialisation structures from the exception.
    ''</description>
    ''</H>
    '****
    Friend Sub Serialize(ByVal iCon As ArrayList, ByVal iFac As ArrayList)
        iCon.Add(pException)
        iFac.AddRange(pFac) 'Just copy already existing restrictions.
    End Sub

#End Region

#Region " Public Methods "

    '****
    ''H<description>
    ''Activate/Deactivate this exception.
    ''</description>
    ''<param name="iValue">Is the Exception active/inactive.</param>
    ''<example> 
    '' ' The result in this sample is, that the Sales revenues are structure of the MAKE, and the exception is deactivated.
    '' Dim request as BExRequest = application!QueryDefinition.Requests("REQUEST_1")
    '' Dim exception1 = request.Exceptions["Exception_1"]
    '' exception1.SetActive(False)
    ''</example>
    ''</H>
    '****
    <ComVisible(False)> _
    Public Sub SetActive(ByVal iValue As Boolean)
        ' Sends the new state at once and leaves the stored ACTIVE value and the changed flag
        ' untouched.
        Dim iParam As New BExParameter
        Dim pActive As String
        If iValue = True Then
            pActive = "X"
        Else
            pActive = ""
        End If

        iParam.Add(BExConstants.PN_CMD, BExConstants.PV_SET_EXCEPTION_STATE)
        iParam.Add(BExConstants.PN_EXCEPTION_ID, Me.ElementUId)
        iParam.Add(BExConstants.PN_DATA_PROVIDER, Me.Request.DataProvider.Name)
        iParam.Add(BExConstants.PN_ACTIVE, pActive)
        iParam.Add(BExConstants.PN_WORKBOOK_NAME, Me.Request.DataProvider.Application.Name)
        Me.Request.DataProvider.Application.Process(iParam)
    End Sub

#End Region

#Region "Internal Methods"

    Friend Sub SetChanged()
        pChanged = True
        ' Every change selects the set command; only Delete switches to the remove command,
        ' and it does so afterwards.
        pActivity = BExExceptionActivity.SetException
    End Sub

    Private Sub IBExExceptionDeSer_SetChanged() Implements IBExExceptionDeSer.SetChanged
        SetChanged()
    End Sub

#End Region


#Region "Update to server"
    Public Sub UpdateToServer()
        Dim iParam As New BExParameter
        Dim iTmpStr As String = ""
        Dim iTmpResConnectionType As Integer 'Cursor for Restriction, Connection and Factors

        ' Returns without any server call unless a setter or Delete has marked the exception
        ' changed.
        If Not pChanged Then Exit Sub
        Select Case pActivity
            Case BExExceptionActivity.SetException
                iTmpResConnectionType = 0

                'Common definition of a exception.
                iParam.Add(BExConstants.PN_CMD, iTmpResConnectionType, BExConstants.PV_SET_EXCEPTION)
                ' Index 0 carries the header entries of the command; terms and restrictions
                ' use indices from 1.
                iParam.Add(BExConstants.PN_EXCEPTION_ID, iTmpResConnectionType, Me.ElementUId)
                iParam.Add(BExConstants.PN_DATA_PROVIDER, iTmpResConnectionType, Me.Request.DataProvider.Name)
                iParam.Add(BExConstants.PN_DESCRIPTION, iTmpResConnectionType, pException.DESCRIPTION)
                Select Case Me.Active
                    Case True
                        iTmpStr = "X"
                    Case False
                        iTmpStr = ""
                    Case Else
                        iTmpStr = ""
                End Select
                iParam.Add(BExConstants.PN_ACTIVE, iTmpResConnectionType, iTmpStr)

                Select Case Me.ExceptionAfterListCalc
                    Case True
                        iTmpStr = "X"
                    Case False
                        iTmpStr = ""
                    Case Else
                        iTmpStr = ""
                End Select
                iParam.Add(BExConstants.PN_EXC_AFT_LISTCALC, iTmpResConnectionType, iTmpStr)

                'Exceptions terms.
                iTmpResConnectionType = 1
                ' Each term gets its own index, counting up from 1. Example: three terms are
                ' sent with indices 1, 2 and 3.
                For Each myTerm As BExExceptionTerm In Me.Terms
                    ' The alert level entry is left out for a term without one.
                    If Not myTerm.AlertLevel Is Nothing Then
                        iParam.Add(BExConstants.PN_ALERT_LEVEL, iTmpResConnectionType, myTerm.AlertLevel)
                    End If
                    ' Reset so that an operator outside the listed cases is sent as an empty
                    ' string, not the previous term's value.
                    iTmpStr = ""
                    Select Case myTerm.Operator
                        Case BExExceptionTerm.BExExcTermOperator.Between
                            iTmpStr = BExExcOperatorEnum.BT
                        Case BExExceptionTerm.BExExcTermOperator.NotBetween
                            iTmpStr = BExExcOperatorEnum.NB
                        Case BExExceptionTerm.BExExcTermOperator.Equal
                            iTmpStr = BExExcOperatorEnum.EQ
                        Case BExExceptionTerm.BExExcTermOperator.NotEqual
                            iTmpStr = BExExcOperatorEnum.NE
                        Case BExExceptionTerm.BExExcTermOperator.Lesser
                            iTmpStr = BExExcOperatorEnum.LT
                        Case BExExceptionTerm.BExExcTermOperator.LesserOrEqual
                            iTmpStr = BExExcOperatorEnum.LE
                        Case BExExceptionTerm.BExExcTermOperator.Greater
                            iTmpStr = BExExcOperatorEnum.GT
                        Case BExExceptionTerm.BExExcTermOperator.GreaterOrEqual
                            iTmpStr = BExExcOperatorEnum.GE
                    End Select
                    iParam.Add(BExConstants.PN_OPERATOR, iTmpResConnectionType, iTmpStr)
                    ' An empty bound is sent as its length, the text "0", not as an empty
                    ' string.
                    If myTerm.High.Length > 0 Then
                        iParam.Add(BExConstants.PN_VALUE_HIGH, iTmpResConnectionType, myTerm.High)
                    Else
                        iParam.Add(BExConstants.PN_VALUE_HIGH, iTmpResConnectionType, myTerm.High.Length.ToString)
                    End If
                    If myTerm.Low.Length > 0 Then
                        iParam.Add(BExConstants.PN_VALUE_LOW, iTmpResConnectionType, myTerm.Low)
                    Else
                        iParam.Add(BExConstants.PN_VALUE_LOW, iTmpResConnectionType, myTerm.Low.Length.ToString)
                    End If
                    iTmpResConnectionType += 1
                Next

                'Exceptions factors.
                'Exceptions in the other structures doesn't affect
                iParam.Add(BExConstants.PN_STRUCTURE_MEMBER, 1, Me.DefinitionStructure1)
                iParam.Add(BExConstants.PN_STRUCTURE_NAME, 1, Me.Request.State.Structure1ObjName)
                ' The second structure member is sent only when the request state names a
                ' second structure.
                If Me.Request.State.Structure2ObjName <> "" Then
                    iParam.Add(BExConstants.PN_STRUCTURE_MEMBER, 2, Me.DefinitionStructure2)
                    iParam.Add(BExConstants.PN_STRUCTURE_NAME, 2, Me.Request.State.Structure2ObjName)
                End If


                'Exception relativ/absolt
                If Me.ApplyToResultsOnly Then
                    ' Sent without an index, unlike the other entries of this command.
                    iParam.Add(BExConstants.PN_EXCABSREL, "1")
                Else
                    iParam.Add(BExConstants.PN_EXCABSREL, "2")
                End If

                'Exceptions restrictions.
                iTmpResConnectionType = 1
                ' Restriction indices restart at 1; they share numbers with the terms but use
                ' different parameter names.
                For Each com As BExCharacteristicRestriction In Me.Restrictions
                    iParam.Add(BExConstants.PN_IOBJNM, iTmpResConnectionType, com.Iobjnm)
                    ' Declared inside the loop and reset each pass, so an unmatched operator
                    ' is sent as an empty string.
                    Dim iTmpOpt As String = ""
                    Select Case com.Operator
                        Case BExCharacteristicRestriction.BExChaRestrictionOperator.EveryThing
                            iTmpOpt = BExChaResOptionEnum.AL
                        Case BExCharacteristicRestriction.BExChaRestrictionOperator.TotalsOnly
                            iTmpOpt = BExChaResOptionEnum.AG
                        Case BExCharacteristicRestriction.BExChaRestrictionOperator.EverythingExceptTotals
                            iTmpOpt = BExChaResOptionEnum.NA
                        Case BExCharacteristicRestriction.BExChaRestrictionOperator.FixedValue
                            iTmpOpt = BExChaResOptionEnum.EQ
                        Case BExCharacteristicRestriction.BExChaRestrictionOperator.Level
                            iTmpOpt = BExChaResOptionEnum.HL
                    End Select
                    iParam.Add(BExConstants.PN_OPT, iTmpResConnectionType, iTmpOpt)
                    iParam.Add(BExConstants.PN_VALUE, iTmpResConnectionType, com.ValueExt)
                    iTmpResConnectionType += 1
                Next
            Case BExExceptionActivity.DeleteException
                iTmpResConnectionType = 0
                iParam.Add(BExConstants.PN_CMD, iTmpResConnectionType, BExConstants.PV_REMOVE_EXCEPTION)
                iParam.Add(BExConstants.PN_EXCEPTION_ID, iTmpResConnectionType, Me.ElementUId)
                iParam.Add(BExConstants.PN_DATA_PROVIDER, iTmpResConnectionType, Me.Request.DataProvider.Name)
        End Select

        'Common for restriction, factors and exceptions.
        iTmpResConnectionType = 0
        ' Index 0 again; the workbook name is shared by the set and the remove command.
        iParam.Add(BExConstants.PN_WORKBOOK_NAME, iTmpResConnectionType, Me.Request.DataProvider.Application.Name)
        Me.Request.DataProvider.Application.Process(iParam)
        ' Cleared only after Process returns; if Process throws, the exception stays marked
        ' and a later call sends it again.
        pChanged = False
    End Sub

#End Region

#Region "Delete"

    '****
    ''H<description>
    ''Deletes this exception.
    ''</description>
    ''</H>
    '****
    <ComVisible(False)> _
    Friend Sub Delete()
        SetChanged()
        ' Must follow SetChanged, which sets the activity to SetException; in the other order
        ' UpdateToServer would send the full set command instead of the remove command.
        pActivity = BExExceptionActivity.DeleteException
        Me.UpdateToServer()
    End Sub
#End Region

End Class
