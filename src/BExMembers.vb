' Keeps the members of one dimension in two hash tables, hands them out in position order, and
' turns member selections and formula trees into command parameters that the owning application's
' Process call executes. CreateFromDeSer fills the tables; the other member operations read them
' through GetEnumerator, which rebuilds a position-sorted snapshot on each call. The nested
' BExTerm class builds formula trees whose nodes carry step numbers. AddFacPart walks such a tree
' into numbered FORMULA_* rows for AddLocalFormula and CheckLocalFormula. BExTerm.ToString renders
' the same tree as readable text, choosing parentheses by parent operator and the
' ANA_FORMULA_BODMAS setting.
Option Explicit On
Option Strict Off

''' <summary>
''' For Each over an instance yields BExMember objects in ascending Position order, not in hash
''' order, because enumeration is served by GetEnumerator below.
''' </summary>
Public Class BExMembers
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Members keyed by their Member name; a member whose name is already taken is stored under its
    ''' ElementUID instead, so each loaded member appears here once, and Count, MemberList and
    ''' enumeration all read this table.
    ''' </summary>
    Private pDic As IDictionary = New Hashtable
    ''' <summary>
    ''' Owning dimension; it supplies InfoObject for formulas and the Request, DataProvider and
    ''' Application chain through which every command is sent.
    ''' </summary>
    Private pDimension As BExDimension
    ''' <summary>
    ''' The same members keyed only by ElementUID; Item consults this table before pDic.
    ''' </summary>
    Private pEltDic As IDictionary = New Hashtable
    ''' <summary>
    ''' Marker appended by GetFilterText when the joined text passes the length limit.
    ''' </summary>
    Private Const cContinue As String = "..."

    Public ReadOnly Property Count() As Integer
        Get
            ' One entry per loaded member, so hidden members are counted too.
            Count = pDic.Count
        End Get
    End Property

    Public ReadOnly Property Dimension() As BExDimension
        Get
            Dimension = pDimension
        End Get
    End Property

    ''' <summary>
    ''' Looks up by element UID first and by member name second, so a key that is one member's UID
    ''' and another member's name returns the UID match. A key found in neither table gives Nothing,
    ''' because a Hashtable returns Nothing for a missing key rather than throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iMember As String) As BExMember
        Get
            Item = CType(pEltDic.Item(iMember), BExMember)
            If Item Is Nothing Then Item = CType(pDic.Item(iMember), BExMember)
        End Get

    End Property

    ''' <summary>
    ''' Live key collection of pDic: mostly member names, but the ElementUID for any member whose
    ''' name collided during loading. Keys come in hash order, not position order.
    ''' </summary>
    Public ReadOnly Property MemberList() As System.Collections.ICollection
        Get
            MemberList = pDic.Keys
        End Get
    End Property

    ''' <summary>
    ''' Walks the members through GetEnumerator, so each read rebuilds the sorted snapshot. Only
    ''' Visible is counted; Hidden and VeryHidden members are left out, and an empty collection
    ''' gives 0 because the result variable starts at 0.
    ''' </summary>
    Public ReadOnly Property VisibleMemberCount() As Integer
        Get
            For Each tMember As BExMember In Me
                If tMember.Visiblity = BExMember.BExVisibility.Visible Then
                    VisibleMemberCount += 1
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Writes a FORMULA_STEP row plus its operand, type and operator rows for node iTerm, all keyed
    ''' by the node's Name, and recurses into child nodes that are themselves formulas. Because rows
    ''' are keyed by step number only, each node needs its own Name, which the BExTerm builders
    ''' assign. A parent's rows are added before its children's rows.
    ''' </summary>
    Private Sub AddFacPart(ByVal iTerm As BExTerm, ByVal iParameter As BExParameter)
        ' Every visited node starts with a row naming its own step; the step number is passed as
        ' the second argument of each Add.
        iParameter.Add("FORMULA_STEP", iTerm.Name, iTerm.Name.ToString)
        Select Case iTerm.Operator
            ' A bare member as the whole formula: the step assigns the element UID with operator
            ' '=' and no second operand.
            Case BExMembers.BExOperator.Member
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Member)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "ELEMENT")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "=")
            ' A bare constant as the whole formula, written the same way with type CONSTANT;
            ' Number already gives a dot decimal separator.
            Case BExMembers.BExOperator.Number
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Number.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "CONSTANT")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "=")
            ' Each one-argument function references its argument as another step by that step's
            ' Name, marks operand 2 as NULL, and then writes the argument's own step by recursion.
            ' The cases below differ only in the operator text, which equals the enum name.
            Case BExMembers.BExOperator.EXP
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "EXP")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.LOG
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "LOG")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.LOG10
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "LOG10")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.SQRT
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "SQRT")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.NODIM
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "NODIM")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.ABS
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "ABS")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.CEIL
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "CEIL")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.FLOOR
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "FLOOR")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.FRAC
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "FRAC")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.MIN0
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "MIN0")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.MAX0
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "MAX0")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.SIGN
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "SIGN")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.TRUNC
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "TRUNC")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.SIN
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "SIN")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.SINH
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "SINH")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.COS
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "COS")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.COSH
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "COSH")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.TAN
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "TAN")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.TANH
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "TANH")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.ASIN
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "ASIN")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.ACOS
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "ACOS")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.ATAN
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "ATAN")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.DATE
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "DATE")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.TIME
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "TIME")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.NDIV0
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "NDIV0")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            Case BExMembers.BExOperator.NOERR
                iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "NOERR")
                iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "NULL")
                AddFacPart(iTerm.Operand1, iParameter)
            ' The remaining operators are the binary ones: Plus, Minus, Times, By and POWER. Leaf
            ' operands are written inline as CONSTANT or ELEMENT and get no step of their own;
            ' only formula operands are referenced by step number and recursed into. Example: for
            ' 'A'+2 built with Add, the root is step 1, operand 1 is A's UID as ELEMENT, operand 2
            ' is '2' as CONSTANT, and steps 2 and 3 are never written.
            Case Else
                Select Case iTerm.Operand1.Operator
                    Case BExMembers.BExOperator.Number
                        iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Number.ToString)
                        iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "CONSTANT")
                    Case BExMembers.BExOperator.Member
                        iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Member)
                        iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "ELEMENT")
                    Case Else
                        iParameter.Add("FORMULA_OPERANT_1", iTerm.Name, iTerm.Operand1.Name.ToString)
                        iParameter.Add("FORMULA_OPERANT_TYPE_1", iTerm.Name, "FORMULA")
                        AddFacPart(iTerm.Operand1, iParameter)
                End Select
                ' The second operand is handled like the first, writing the keys ending in _2.
                Select Case iTerm.Operand2.Operator
                    Case BExMembers.BExOperator.Number
                        iParameter.Add("FORMULA_OPERANT_2", iTerm.Name, iTerm.Operand2.Number.ToString)
                        iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "CONSTANT")
                    Case BExMembers.BExOperator.Member
                        iParameter.Add("FORMULA_OPERANT_2", iTerm.Name, iTerm.Operand2.Member)
                        iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "ELEMENT")
                    Case Else
                        iParameter.Add("FORMULA_OPERANT_2", iTerm.Name, iTerm.Operand2.Name.ToString)
                        iParameter.Add("FORMULA_OPERANT_TYPE_2", iTerm.Name, "FORMULA")
                        AddFacPart(iTerm.Operand2, iParameter)
                End Select
                ' Operator text is written after both operands; POWER becomes '**' here although
                ' ToString shows '^'.
                Select Case iTerm.Operator
                    Case BExMembers.BExOperator.By
                        iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "/")
                    Case BExMembers.BExOperator.Minus
                        iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "-")
                    Case BExMembers.BExOperator.Plus
                        iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "+")
                    Case BExMembers.BExOperator.Times
                        iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "*")
                    Case BExMembers.BExOperator.POWER
                        iParameter.Add("FORMULA_OPERATOR", iTerm.Name, "**")
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Sends a SET_FORMULA command that defines the tree as a local formula named iName on this
    ''' dimension's InfoObject. The tree's rows come from AddFacPart, and the data provider and
    ''' workbook name tell the application where the command applies. Nothing is read back.
    ''' </summary>
    Public Sub AddLocalFormula(ByVal iName As String, ByVal iDescription As String, ByVal iTermTree As BExTerm)
        Dim tParam As New BExParameter
        tParam.Add("FORMULA_ID", iName)
        tParam.Add("FORMULA_DESCRIPTION", iDescription)
        tParam.Add("FORMULA_STRUCTURE", Dimension.InfoObject)
        tParam.Add("CMD", "SET_FORMULA")
        AddFacPart(iTermTree, tParam)
        tParam.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
        tParam.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
        Dimension.Request.DataProvider.Application.Process(tParam)
    End Sub

    ''' <summary>
    ''' Builds the same parameters as AddLocalFormula but with CHECK_FORMULA. It returns False if
    ''' processing leaves any message of type Error, and True otherwise, including when no messages
    ''' remain.
    ''' </summary>
    Public Function CheckLocalFormula(ByVal iName As String, ByVal iDescription As String, ByVal iTermTree As BExTerm) As Boolean
        Dim tParam As New BExParameter
        tParam.Add("FORMULA_ID", iName)
        tParam.Add("FORMULA_DESCRIPTION", iDescription)
        tParam.Add("FORMULA_STRUCTURE", Dimension.InfoObject)
        tParam.Add("CMD", "CHECK_FORMULA")
        AddFacPart(iTermTree, tParam)
        tParam.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
        tParam.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
        ' Cleared first so that messages left over from earlier calls cannot fail this check.
        Dimension.Request.DataProvider.Application.Messages.ClearMessages()
        Dimension.Request.DataProvider.Application.Process(tParam)
        ' Stops at the first Error; messages of any other type do not affect the result.
        For Each tMessage As BExMessage In Dimension.Request.DataProvider.Application.Messages
            If tMessage.MsgTy = BExMessage.MessageType.Error Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds the collection from deserialized arrays, taking only entries whose IOBJNM equals
    ''' iIobjnm. Each BExMember fills itself from its own entry plus the full iCon and iFac arrays.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iMem() As BExDeSer_Mem, ByVal iIobjnm As String _
    , ByVal iCon() As BExDeSer_Con, ByVal iFac() As BExDeSer_Fac)
        ' Both tables are emptied first, so this replaces earlier contents; if an exception is
        ' thrown mid-loop, the collection keeps only the members added before it.
        pEltDic.Clear()
        pDic.Clear()
        Dim tMember As BExMember
        For Each lMem As BExDeSer_Mem In iMem
            If lMem.IOBJNM = iIobjnm Then
                tMember = New BExMember(Me)
                tMember.CreateFromDeSer(lMem, iCon, iFac)
                ' Clash rule: the first member with a given name is stored under that name, and
                ' later ones under their ElementUID; if that UID is also already a key, loading
                ' fails. Example: two members named 'X' with UIDs U1 and U2 end up under 'X' and
                ' 'U2'.
                If tMember.Member Is Nothing Then
                    Throw New Exception("Invalid Member")
                ElseIf Not pDic.Contains(tMember.Member) Then
                    pDic.Add(tMember.Member, tMember)
                ElseIf Not pDic.Contains(tMember.ElementUID) Then
                    pDic.Add(tMember.ElementUID, tMember)
                Else
                    Throw New Exception("Invalid Member:" & tMember.ElementUID & "(" & tMember.Member & ")")
                End If
                ' Hashtable.Add throws ArgumentException if this UID is already present, so a
                ' duplicate UID fails here even after pDic accepted the member under its name.
                pEltDic.Add(tMember.ElementUID, tMember)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only code in this assembly can create a collection; it stays empty until CreateFromDeSer
    ''' runs.
    ''' </summary>
    Friend Sub New(ByVal iDimension As BExDimension)
        pDimension = iDimension
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of the texts of Visible members, in position order. It returns
    ''' an empty string when no member is Hidden; VeryHidden members alone do not trigger the list.
    ''' An iMaxLen of 0 or less means no limit.
    ''' </summary>
    Friend Function GetFilterText(ByVal iMaxLen As Integer) As String
        Dim tText As String = ""
        Dim tMember As BExMember
        Dim tHidden As Boolean = False
        GetFilterText = ""
        For Each tMember In Me
            ' Only Hidden triggers the list, and the first such member ends the scan.
            If tMember.Visiblity = BExMember.BExVisibility.Hidden Then
                tHidden = True
                Exit For
            End If
        Next
        If tHidden Then
            For Each tMember In Me
                If tMember.Visiblity = BExMember.BExVisibility.Visible Then
                    If tText.Length > 0 Then
                        tText = tText & "," & tMember.Text
                    Else
                        tText = tMember.Text
                    End If
                    ' Length is checked after appending, so the result can exceed iMaxLen by the
                    ' last text plus the marker. Example: with iMaxLen 5 and visible texts Jan,
                    ' Feb, Mar, 'Jan' (3) passes and 'Jan,Feb' (7) exceeds, so 'Jan,Feb...' is
                    ' returned and Mar is skipped.
                    If iMaxLen > 0 And tText.Length > iMaxLen Then
                        tText = tText & cContinue
                        Exit For
                    End If
                End If
            Next
            Return tText
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns an enumerator over a fresh snapshot sorted by Position. Changes to the tables after
    ''' the call do not affect a running loop, and each For Each pays for a rebuild.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Initial capacity is the member count; the keys are Position values, shifted up where
        ' needed to avoid ties.
        Dim tList As New SortedList(pDic.Count)

        Dim tMember As BExMember
        Dim tNo As Integer
        For Each tMember In pDic.Values
            tNo = 0
            ' Members sharing a Position are moved to the next free key. Example: positions 3, 3,
            ' 4 met in that order get keys 3, 4 and 5, so the member at 4 is pushed to 5. Which of
            ' two equal positions comes first depends on the hash table's order.
            Do Until Not tList.Contains(tMember.Position + tNo)
                tNo += 1
            Loop
            tList.Add(tMember.Position + tNo, tMember)
        Next
        ' The SortedList's values come out in ascending key order.
        GetEnumerator = tList.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Sends a SET_MEMBER command that reorders and hides this dimension's members. Members whose
    ''' ElementUID appears in iMembers become visible in the order given; all others are hidden and
    ''' placed after them.
    ''' </summary>
    Public Sub SetMembers(ByVal iMembers As System.Collections.IEnumerable)
        Dim tMember As BExMember
        Dim tMemberText As String
        Dim tMemberList As New ArrayList
        Dim tpos As Object
        ' Row index for the parameter rows; like tNo below, it starts at 0 through default
        ' initialization.
        Dim pos As Integer


        Dim tParam As New BExParameter
        ' Runs before any parameter is built, so nothing is sent when this call throws.
        Dimension.Request.DataProvider.Application.ThrowServerStateNeeded()
        tParam.Add("CMD", "SET_MEMBER")
        tParam.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
        tParam.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
        Dim tNo As Integer

        For Each tpos In iMembers
            ' BexFilterDescription items contribute their Value; strings and other objects
            ' contribute their ToString, so plain UID strings also work as input.
            If TypeOf tpos Is BExFilters.BexFilterDescription Then
                tMemberText = CType(tpos, BExFilters.BexFilterDescription).Value
            Else
                tMemberText = tpos.ToString
            End If
            ' Duplicates are dropped and the first occurrence is kept, so an item's index in this
            ' list gives its visible order.
            If Not tMemberList.Contains(tMemberText) Then tMemberList.Add(tMemberText)
        Next
        ' Members are visited in position order. Example: with iMembers B, A and members A, B, C,
        ' A gets position 2, B gets position 1, and C is hidden with position 2+1=3. Input values
        ' that match no member still raise tMemberList.Count, so hidden members start after them.
        For Each tMember In Me
            tParam.Add("MEMBER", pos, tMember.ElementUID)
            ' Matching is by ElementUID, not by member name or text.
            If tMemberList.Contains(tMember.ElementUID) Then
                tParam.Add("HIDDEN", pos, "")
                ' POSITION is 1-based: the first listed UID gets '1'.
                tParam.Add("POSITION", pos, (tMemberList.IndexOf(tMember.ElementUID) + 1).ToString)
            Else
                tNo = tNo + 1
                ' A VeryHidden member outside the list is sent as 'X'; Hidden and Visible members
                ' outside the list become 'Y'.
                If tMember.Visiblity <> BExMember.BExVisibility.VeryHidden Then
                    tParam.Add("HIDDEN", pos, "Y")
                Else
                    tParam.Add("HIDDEN", pos, "X")
                End If
                ' Unlisted members take the positions after all listed entries, counted up in
                ' position order.
                tParam.Add("POSITION", pos, (tMemberList.Count + tNo).ToString)
            End If
            pos = pos + 1
        Next
        ' All rows go out in one Process call after every member has been visited.
        Dimension.Request.DataProvider.Application.Process(tParam)
    End Sub

    ''' <summary>
    ''' Plus, Times, Minus, By and POWER take two operands. Member and Number are leaves that hold a
    ''' member or a constant, and every other value is a one-argument function. AddFacPart and
    ''' ToString both switch on these values: a new value missing from their cases is treated as
    ''' binary by AddFacPart and rejected by the public ToString.
    ''' </summary>
    Public Enum BExOperator
        Plus = 0
        Times = 1
        Minus = 2
        By = 3
        Member = 4
        Number = 5
        LOG = 6
        LOG10 = 7
        EXP = 8
        POWER = 9
        SQRT = 10
        NODIM = 11
        ABS = 12
        CEIL = 13
        FLOOR = 14
        FRAC = 15
        MAX0 = 16
        MIN0 = 17
        SIGN = 18
        TRUNC = 19
        SIN = 20
        SINH = 21
        COS = 22
        COSH = 23
        TAN = 24
        TANH = 25
        ASIN = 26
        ACOS = 27
        ATAN = 28
        ''' <summary>
        ''' DATE is bracketed because Date is a VB keyword.
        ''' </summary>
        [DATE] = 29
        TIME = 30
        NDIV0 = 31
        NOERR = 32
    End Enum

    ''' <summary>
    ''' One node of a formula tree: a leaf (Member or Number), a function with Operand1 only, or a
    ''' binary operator with both operands. Builder methods return a new parent node and renumber
    ''' the existing nodes in place, so the root is 1 and node numbers stay distinct across the
    ''' tree. A term object placed into a tree is therefore changed, and reusing it in a second tree
    ''' renumbers it again.
    ''' </summary>
    Public Class BExTerm
        ''' <summary>
        ''' Left operand or function argument; Nothing for leaves.
        ''' </summary>
        Private pOperand1 As BExTerm
        ''' <summary>
        ''' Right operand; Nothing for leaves and functions.
        ''' </summary>
        Private pOperand2 As BExTerm
        ''' <summary>
        ''' Set only for Member leaves.
        ''' </summary>
        Private pMember As BExMember
        ''' <summary>
        ''' Set only for Number leaves.
        ''' </summary>
        Private pNumber As Double
        Private pOperator As BExOperator

        ''' <summary>
        ''' Largest node number in this subtree; the binary builders add it to the right operand so
        ''' its numbers start above every number on the left.
        ''' </summary>
        Public ReadOnly Property MaximumName() As Integer
            Get
                Dim tName As Integer = Me.Name
                ' Both children are checked because functions have Operand2 Nothing and leaves
                ' have neither operand.
                If Not Operand1 Is Nothing Then tName = Math.Max(tName, Operand1.MaximumName)
                If Not Operand2 Is Nothing Then tName = Math.Max(tName, Operand2.MaximumName)
                Return tName
            End Get
        End Property

        ''' <summary>
        ''' Element UID of a member leaf; on any other node pMember is Nothing, and reading this
        ''' raises NullReferenceException.
        ''' </summary>
        Public ReadOnly Property Member() As String
            Get
                Member = pMember.ElementUID
            End Get
        End Property
        ''' <summary>
        ''' Node number used as the step key in AddFacPart. Every new node starts at 1, and
        ''' AdjustName shifts whole subtrees upward.
        ''' </summary>
        Private pGUID As Integer
        Public ReadOnly Property Name() As Integer
            Get
                Name = pGUID
            End Get
        End Property

        ''' <summary>
        ''' Default double formatting with any comma turned into a dot, so the value reaches formula
        ''' parameters with a dot decimal separator under any culture; for example, 2.5 formatted as
        ''' '2,5' becomes '2.5'.
        ''' </summary>
        Public ReadOnly Property Number() As String
            Get
                Number = pNumber.ToString.Replace(",", ".")
            End Get
        End Property

        Public ReadOnly Property Operand1() As BExTerm
            Get
                Operand1 = pOperand1
            End Get
        End Property

        Public ReadOnly Property Operand2() As BExTerm
            Get
                Operand2 = pOperand2
            End Get
        End Property

        Public ReadOnly Property [Operator]() As BExOperator
            Get
                [Operator] = pOperator
            End Get
        End Property

        ''' <summary>
        ''' Builds Me + iTerm. Example: member leaf A (1) plus number leaf 2 (1): the number is
        ''' shifted by A's maximum of 1 to 2, then the constructor shifts both operands by 1, giving
        ''' root 1, A 2 and the number 3.
        ''' </summary>
        Public Function Add(ByVal iTerm As BExTerm) As BExTerm
            iTerm.AdjustName(Me.MaximumName)
            Return New BExTerm(BExOperator.Plus, Me, iTerm)
        End Function

        ''' <summary>
        ''' Adds iNumber to every node in the subtree, in place.
        ''' </summary>
        Private Sub AdjustName(ByVal iNumber As Integer)
            pGUID += iNumber
            If Not Operand1 Is Nothing Then Operand1.AdjustName(iNumber)
            If Not Operand2 Is Nothing Then Operand2.AdjustName(iNumber)
        End Sub

        ''' <summary>
        ''' Number leaf, numbered 1 until it is placed in a tree.
        ''' </summary>
        Public Sub New(ByVal iNumber As Double)
            pNumber = iNumber
            pOperator = BExOperator.Number
            pGUID = 1
        End Sub

        ''' <summary>
        ''' Member leaf, numbered 1 until it is placed in a tree.
        ''' </summary>
        Public Sub New(ByVal iMember As BExMember)
            pOperator = BExOperator.Member
            pMember = iMember
            pGUID = 1
        End Sub

        ''' <summary>
        ''' Shifts each operand's subtree by 1 so that number 1 is free for this node. For binary
        ''' builders, the caller has already moved the right operand above the left, which keeps all
        ''' numbers distinct.
        ''' </summary>
        Private Sub New(ByVal iOperator As BExOperator, ByVal iOperand1 As BExTerm, ByVal iOperand2 As BExTerm)
            pOperator = iOperator
            pOperand1 = iOperand1
            pOperand2 = iOperand2
            If Not iOperand1 Is Nothing Then iOperand1.AdjustName(1)
            If Not iOperand2 Is Nothing Then iOperand2.AdjustName(1)
            pGUID = 1
        End Sub

        ''' <summary>
        ''' Me / iTerm, numbered as in Add.
        ''' </summary>
        Public Function Divide(ByVal iTerm As BExTerm) As BExTerm
            iTerm.AdjustName(Me.MaximumName)
            Return New BExTerm(BExOperator.By, Me, iTerm)
        End Function

        ''' <summary>
        ''' Wraps Me in a one-argument node. The constructor already shifts Me by 1 and the call
        ''' below shifts it again, so the argument's numbers start at 3: for member leaf A, EXP
        ''' gives root 1 and A 3, leaving 2 unused. Every one-argument builder below follows this
        ''' pattern.
        ''' </summary>
        Public Function Exp() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.EXP, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function LOG() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.LOG, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function LOG10() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.LOG10, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        ''' <summary>
        ''' Me * iTerm, numbered as in Add.
        ''' </summary>
        Public Function Mulitply(ByVal iTerm As BExTerm) As BExTerm
            iTerm.AdjustName(Me.MaximumName)
            Return New BExTerm(BExOperator.Times, Me, iTerm)
        End Function

        Public Function NODIM() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.NODIM, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        ''' <summary>
        ''' Me raised to iTerm; written as '**' by AddFacPart and '^' by ToString.
        ''' </summary>
        Public Function Power(ByVal iTerm As BExTerm) As BExTerm
            iTerm.AdjustName(Me.MaximumName)
            Return New BExTerm(BExOperator.POWER, Me, iTerm)
        End Function
        Public Function SQRT() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.SQRT, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        Public Function ABS() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.ABS, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function CEIL() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.CEIL, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function FLOOR() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.FLOOR, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function FRAC() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.FRAC, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function MAX0() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.MAX0, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        Public Function MIN0() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.MIN0, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function SIGN() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.SIGN, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function TRUNC() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.TRUNC, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        Public Function SIN() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.SIN, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function COS() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.COS, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function TAN() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.TAN, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function SINH() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.SINH, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function COSH() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.COSH, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function TANH() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.TANH, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function ASIN() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.ASIN, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function ACOS() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.ACOS, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function ATAN() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.ATAN, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        ''' <summary>
        ''' Bracketed because Date is a VB keyword; it builds a DATE function node like the other
        ''' one-argument builders.
        ''' </summary>
        Public Function [DATE]() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.DATE, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function TIME() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.TIME, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function
        Public Function NDIV0() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.NDIV0, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        Public Function NOERR() As BExTerm
            Dim tTerm As New BExTerm(BExOperator.NOERR, Me, Nothing)
            Me.AdjustName(1)
            Return tTerm
        End Function

        ''' <summary>
        ''' Me - iTerm, numbered as in Add; iTerm is the subtracted operand.
        ''' </summary>
        Public Function Substract(ByVal iTerm As BExTerm) As BExTerm
            iTerm.AdjustName(Me.MaximumName)
            Return New BExTerm(BExOperator.Minus, Me, iTerm)
        End Function

        ''' <summary>
        ''' Renders the whole tree as formula text. Binary nodes pass their own operator to each
        ''' child through the private overload, which decides the child's parentheses, and iLeft
        ''' marks the left operand. The method is declared Overloads rather than Overrides, so a
        ''' call through an Object reference reaches Object.ToString instead.
        ''' </summary>
        Public Overloads Function ToString() As String
            Select Case [Operator]
                Case BExOperator.Number
                    ' Values whose default text uses exponent notation are written in fixed point
                    ' with 15 decimals instead; for example, 1E+20 becomes
                    ' 100000000000000000000.000000000000000, with the current culture's decimal
                    ' separator. Unlike Number, this text does not swap commas.
                    If pNumber.ToString.Contains("E") Or pNumber.ToString.Contains("e") Then
                        Return pNumber.ToString("F15")
                    Else
                        Return pNumber.ToString()
                    End If
                Case BExOperator.Member
                    Return "'" & pMember.Text & "'"
                Case BExOperator.Plus
                    Return Me.Operand1.ToString(Me.Operator, True) + "+" + Me.Operand2.ToString(Me.Operator, False)
                Case BExOperator.Minus
                    ' With ANA_FORMULA_BODMAS on, the left operand is flagged as left, so a left
                    ' child of equal precedence loses its parentheses; with it off, both children
                    ' are treated as right operands and such a child keeps them. Example: (a-b)-c
                    ' renders as a-b-c when on and as (a-b)-c when off, while a-(b-c) keeps its
                    ' parentheses either way.
                    If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                        Return Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator, False)
                    Else
                        Return Me.Operand1.ToString(Me.Operator, False) + "-" + Me.Operand2.ToString(Me.Operator, False)
                    End If
                Case BExOperator.Times
                    Return Me.Operand1.ToString(Me.Operator, True) + "*" + Me.Operand2.ToString(Me.Operator, False)
                Case BExOperator.By
                    If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                        Return Me.Operand1.ToString(Me.Operator, True) + "/" + Me.Operand2.ToString(Me.Operator, False)
                    Else
                        Return Me.Operand1.ToString(Me.Operator, False) + "/" + Me.Operand2.ToString(Me.Operator, False)
                    End If
                Case BExOperator.POWER
                    If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                        Return Me.Operand1.ToString(Me.Operator, True) + "^" + Me.Operand2.ToString(Me.Operator, False)
                    Else
                        Return Me.Operand1.ToString(Me.Operator, False) + "^" + Me.Operand2.ToString(Me.Operator, False)
                    End If
                ' A function prints its name around the argument; the argument is rendered with
                ' the function as parent, which leads back to the public overload without outer
                ' parentheses.
                Case BExOperator.EXP
                    Return "EXP" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.LOG
                    Return "LOG" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.LOG10
                    Return "LOG10" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.NODIM
                    Return "NODIM" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.SQRT
                    Return "SQRT" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.ABS
                    Return "ABS" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.CEIL
                    Return "CEIL" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.FLOOR
                    Return "FLOOR" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.FRAC
                    Return "FRAC" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.MIN0
                    Return "MIN0" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.MAX0
                    Return "MAX0" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.SIGN
                    Return "SIGN" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.TRUNC
                    Return "TRUNC" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.SIN
                    Return "SIN" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.SINH
                    Return "SINH" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.COS
                    Return "COS" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.COSH
                    Return "COSH" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.TAN
                    Return "TAN" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.TANH
                    Return "TANH" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.ASIN
                    Return "ASIN" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.ACOS
                    Return "ACOS" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.ATAN
                    Return "ATAN" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.DATE
                    Return "DATE" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.TIME
                    Return "TIME" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.NDIV0
                    Return "NDIV0" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                Case BExOperator.NOERR
                    Return "NOERR" & "(" + Me.Operand1.ToString(Me.Operator, False) + ")"
                ' Reached only for values outside the enum's cases, such as an integer cast to
                ' BExOperator.
                Case Else
                    Throw New Exception("Invalid Operator: " + Me.Operator.ToString)
            End Select
        End Function

        ''' <summary>
        ''' Renders this node as a child of iParentOperator, choosing parentheses by the parent's
        ''' operator and, for children of equal precedence, by ANA_FORMULA_BODMAS and iLeft. Inner
        ''' operands are mostly rendered with iLeft left at its default of False.
        ''' </summary>
        Private Overloads Function ToString(ByVal iParentOperator As BExOperator, Optional ByVal iLeft As Boolean = False) As String
            Select Case iParentOperator
                ' Under a power, every +, -, * and / child is bracketed. With BODMAS on, a power
                ' child is bare only as the left operand, so (a^b)^c prints as a^b^c and a^(b^c)
                ' prints as a^(b^c); with BODMAS off, it is always bracketed.
                Case BExOperator.POWER
                    Select Case [Operator]
                        Case BExOperator.Number
                            ' Child numbers use plain default formatting here, without the
                            ' fixed-point handling of the public overload.
                            Return pNumber.ToString
                        Case BExOperator.Member
                            Return "'" & pMember.Text & "'"
                        Case BExOperator.Plus
                            Return "(" & Me.Operand1.ToString(Me.Operator) & "+" & Me.Operand2.ToString(Me.Operator) & ")"
                        Case BExOperator.Minus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                Return "(" & Me.Operand1.ToString(Me.Operator) & "-" & Me.Operand2.ToString(Me.Operator) & ")"
                            Else
                                Return "(" & Me.Operand1.ToString(Me.Operator, True) & "-" & Me.Operand2.ToString(Me.Operator) & ")"
                            End If
                        Case BExOperator.Times
                            Return "(" + Me.Operand1.ToString(Me.Operator) + "*" + Me.Operand2.ToString(Me.Operator) + ")"
                        Case BExOperator.By
                            Return "(" + Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator) + ")"
                        Case BExOperator.POWER
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                If iLeft Then
                                    Return Me.Operand1.ToString(Me.Operator, True) + "^" + Me.Operand2.ToString(Me.Operator)
                                Else
                                    Return "(" & Me.Operand1.ToString(Me.Operator, True) & "^" & Me.Operand2.ToString(Me.Operator) & ")"
                                End If
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator) + "^" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case Else
                            Return ToString_Function([Operator])
                    End Select
                ' Under a plus, no child is bracketed; with BODMAS off, only a Minus child passes
                ' True for its own left operand.
                Case BExOperator.Plus
                    Select Case [Operator]
                        Case BExOperator.Number
                            Return pNumber.ToString
                        Case BExOperator.Member
                            Return "'" & pMember.Text & "'"
                        Case BExOperator.Plus
                            Return Me.Operand1.ToString(Me.Operator) + "+" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.Minus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                Return Me.Operand1.ToString(Me.Operator) + "-" + Me.Operand2.ToString(Me.Operator)
                            Else
                                Return Me.Operand1.ToString(Me.Operator, True) & "-" & Me.Operand2.ToString(Me.Operator)
                            End If
                        Case BExOperator.Times
                            Return Me.Operand1.ToString(Me.Operator) + "*" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.By
                            Return Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.POWER
                            Return Me.Operand1.ToString(Me.Operator) + "^" + Me.Operand2.ToString(Me.Operator)
                        Case Else
                            Return ToString_Function([Operator])
                    End Select
                ' Under a minus, a sum or difference child stays bare on the left and is bracketed
                ' on the right, since a-(b+c) differs from a-b+c. With BODMAS off, a difference
                ' child is bracketed on both sides. Product, quotient and power children are never
                ' bracketed here.
                Case BExOperator.Minus
                    Select Case [Operator]
                        Case BExOperator.Number
                            Return pNumber.ToString
                        Case BExOperator.Member
                            Return "'" & pMember.Text & "'"
                        Case BExOperator.Plus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                If iLeft Then
                                    Return Me.Operand1.ToString(Me.Operator, True) + "+" + Me.Operand2.ToString(Me.Operator)
                                Else
                                    Return "(" + Me.Operand1.ToString(Me.Operator, True) + "+" + Me.Operand2.ToString(Me.Operator) + ")"
                                End If
                            Else
                                If iLeft Then
                                    Return Me.Operand1.ToString(Me.Operator) + "+" + Me.Operand2.ToString(Me.Operator)
                                Else
                                    Return "(" + Me.Operand1.ToString(Me.Operator) + "+" + Me.Operand2.ToString(Me.Operator) + ")"
                                End If
                            End If
                        Case BExOperator.Minus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                If iLeft Then
                                    Return Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator)
                                Else
                                    Return "(" + Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                                End If
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case BExOperator.Times
                            Return Me.Operand1.ToString(Me.Operator) + "*" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.By
                            Return Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.POWER
                            Return Me.Operand1.ToString(Me.Operator) + "^" + Me.Operand2.ToString(Me.Operator)
                        Case Else
                            Return ToString_Function([Operator])
                    End Select
                ' Under a product, sums and differences are bracketed while products and powers
                ' are not; a quotient child is bare with BODMAS on and bracketed with it off.
                Case BExOperator.Times
                    Select Case [Operator]
                        Case BExOperator.Number
                            Return pNumber.ToString
                        Case BExOperator.Member
                            Return "'" & pMember.Text & "'"
                        Case BExOperator.Plus
                            Return "(" + Me.Operand1.ToString(Me.Operator) + "+" + Me.Operand2.ToString(Me.Operator) + ")"
                        Case BExOperator.Minus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                Return "(" + Me.Operand1.ToString(Me.Operator) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case BExOperator.Times
                            Return Me.Operand1.ToString(Me.Operator) + "*" + Me.Operand2.ToString(Me.Operator)
                        Case BExOperator.By
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                Return Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator)
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case BExOperator.POWER
                            Return Me.Operand1.ToString(Me.Operator) + "^" + Me.Operand2.ToString(Me.Operator)
                        Case Else
                            Return ToString_Function([Operator])
                    End Select
                ' Under a quotient, sums, differences and products are bracketed, since a/(b*c)
                ' differs from a/b*c. A quotient child follows the same rule as nested powers,
                ' bare only on the left with BODMAS on, and power children stay bare.
                Case BExOperator.By
                    Select Case [Operator]
                        Case BExOperator.Number
                            Return pNumber.ToString
                        Case BExOperator.Member
                            Return "'" & pMember.Text & "'"
                        Case BExOperator.Plus
                            Return "(" + Me.Operand1.ToString(Me.Operator) + "+" + Me.Operand2.ToString(Me.Operator) + ")"
                        Case BExOperator.Minus
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                Return "(" + Me.Operand1.ToString(Me.Operator) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator, True) + "-" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case BExOperator.Times
                            Return "(" + Me.Operand1.ToString(Me.Operator) + "*" + Me.Operand2.ToString(Me.Operator) + ")"
                        Case BExOperator.By
                            If BExUtil.ResolveParameter("ANA_FORMULA_BODMAS", False, False) Then
                                If iLeft Then
                                    Return Me.Operand1.ToString(Me.Operator, True) + "/" + Me.Operand2.ToString(Me.Operator)
                                Else
                                    Return "(" + Me.Operand1.ToString(Me.Operator, True) + "/" + Me.Operand2.ToString(Me.Operator) + ")"
                                End If
                            Else
                                Return "(" + Me.Operand1.ToString(Me.Operator) + "/" + Me.Operand2.ToString(Me.Operator) + ")"
                            End If
                        Case BExOperator.POWER
                            Return Me.Operand1.ToString(Me.Operator) + "^" + Me.Operand2.ToString(Me.Operator)
                        Case Else
                            Return ToString_Function([Operator])
                    End Select
                ' A child of a function is printed through the public overload, because the
                ' function's own parentheses already enclose it.
                Case BexOperator.LOG, BexOperator.LOG10, BexOperator.EXP, BexOperator.SQRT, BexOperator.NODIM, _
BexOperator.ABS, BexOperator.CEIL, BexOperator.FLOOR, BexOperator.FRAC, BexOperator.MIN0, BexOperator.MAX0, BexOperator.SIGN, BexOperator.TRUNC, _
BexOperator.SIN, BexOperator.SINH, BexOperator.COS, BexOperator.COSH, BexOperator.TAN, BexOperator.TANH, BexOperator.ASIN, BexOperator.ACOS, BexOperator.ATAN, _
BexOperator.DATE, BexOperator.TIME, BexOperator.NDIV0, BexOperator.NOERR
                    Return ToString()
                ' Reached when the parent is a leaf operator or an undefined value; the message
                ' names this node's operator, not the parent's.
                Case Else
                    Throw New Exception("Invalid Operator: " + [Operator].ToString)
            End Select
        End Function

        ''' <summary>
        ''' Prints a function node that appears as the child of a binary operator; its argument is
        ''' rendered with the function as parent, which again leads to the public overload. Any
        ''' operator not listed gives Nothing, but callers only arrive here with function operators.
        ''' </summary>
        Private Function ToString_Function(ByVal iOperator As BExOperator) As String
            Select Case iOperator
                Case BexOperator.EXP
                    Return "EXP" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.LOG
                    Return "LOG" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.LOG10
                    Return "LOG10" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.NODIM
                    Return "NODIM" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.SQRT
                    Return "SQRT" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.ABS
                    Return "ABS" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.CEIL
                    Return "CEIL" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.FLOOR
                    Return "FLOOR" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.FRAC
                    Return "FRAC" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.MIN0
                    Return "MIN0" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.MAX0
                    Return "MAX0" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.SIGN
                    Return "SIGN" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.TRUNC
                    Return "TRUNC" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.SIN
                    Return "SIN" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.COS
                    Return "COS" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.TAN
                    Return "TAN" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.SINH
                    Return "SINH" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.COSH
                    Return "COSH" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.TANH
                    Return "TANH" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.ASIN
                    Return "ASIN" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.ACOS
                    Return "ACOS" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.ATAN
                    Return "ATAN" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.DATE
                    Return "DATE" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.TIME
                    Return "TIME" & "(" + Me.Operand1.ToString(Me.Operator) + ")"
                Case BexOperator.NDIV0
                    Return "NDIV0" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

                Case BexOperator.NOERR
                    Return "NOERR" & "(" + Me.Operand1.ToString(Me.Operator) + ")"

            End Select
            Return Nothing
        End Function
    End Class
End Class
