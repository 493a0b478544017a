' Models the factors of a condition or exception: each BExFactor holds an operator, sign, low/high
' values with their external and long-text forms, an alert level and up to two structure members,
' and BExFactors keeps them in a Hashtable keyed by their four-digit Term. Loading runs from
' BExFactors.CreateFromDeSer to BExFactor.CreateFromDeSer: for one element id each "1VALUE" row
' becomes a factor, which then scans the same row array for "1STRUC" rows of its term to resolve
' Member1 and Member2 through the request on the shared IBExExceptionDeSer. Setters, NewFactor and
' DeleteFactor report edits through SetChanged on that shared object, while loading assigns fields
' directly.
Imports System.Collections

Public Class BExFactor
	Private pLow, pLowExt, pLowTxtLg As String
	Private pHigh, pHighTxtLg, pHighExt As String
	Private pMember1, pMember2 As BExMember
	Private pOperator As BExFactorOperator
	Private pSign As BExFactorSign
	''' <summary>
	''' Shared with the owning BExFactors; it supplies the request used to resolve members and
	''' receives SetChanged from every setter.
	''' </summary>
	Private pCondition As IBExExceptionDeSer
	Private pTerm As String
	Private pAlertLevel As String

	Public Enum BExFactorOperator
		[Equal]
		NotEqual
		Lesser
		Greater
		LesserOrEqual
		GreaterOrEqual
		Between
		NotBetween
		TopN
		BottomN
		TopPercent
		BottomPercent
		TopSum
		BottomTotal
	End Enum

	Public Enum BExFactorSign
		Include
		Exclude
	End Enum

	Public Property AlertLevel() As String
		Get
			Return pAlertLevel
		End Get
		Set(ByVal Value As String)
			pAlertLevel = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public ReadOnly Property AlertLevelText() As String
		Get
			Return ConvertBExFactorAlertLevel(pAlertLevel)
		End Get
	End Property

	Public Property Low() As String
		Get
			Return pLow
		End Get
		Set(ByVal Value As String)
			pLow = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property LowExt() As String
		Get
			Return pLowExt
		End Get
		Set(ByVal Value As String)
			pLowExt = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property LowTxtLg() As String
		Get
			Return pLowTxtLg
		End Get
		Set(ByVal Value As String)
			pLowTxtLg = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property High() As String
		Get
			Return pHigh
		End Get
		Set(ByVal Value As String)
			pHigh = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property HighTxtLg() As String
		Get
			Return pHighTxtLg
		End Get
		Set(ByVal Value As String)
			pHighTxtLg = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property HighExt() As String
		Get
			Return pHighExt
		End Get
		Set(ByVal Value As String)
			pHighExt = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property Member1() As BExMember
		Get
			Return pMember1
		End Get
		Set(ByVal Value As BExMember)
			pMember1 = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property Member2() As BExMember
		Get
			Return pMember2
		End Get
		Set(ByVal Value As BExMember)
			pMember2 = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property [Operator]() As BExFactorOperator
		Get
			Return pOperator
		End Get
		Set(ByVal Value As BExFactorOperator)
			pOperator = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Property Sign() As BExFactorSign
		Get
			Return pSign
		End Get
		Set(ByVal Value As BExFactorSign)
			pSign = Value
			pCondition.SetChanged()
		End Set
	End Property

	''' <summary>
	''' Friend, so settable only within this assembly; the Term is also the factor's key in
	''' BExFactors, and changing it after insertion does not change that key.
	''' </summary>
	Friend Property Term() As String
		Get
			Return pTerm
		End Get
		Set(ByVal Value As String)
			pTerm = Value
			pCondition.SetChanged()
		End Set
	End Property

	Public Sub CreateFromDeSer(ByVal iFacRow As BExDeSer_Fac, ByRef iFac() As BExDeSer_Fac)
		' Cleared first so a member stays Nothing when no matching "1STRUC" row names its
		' structure.
		pMember1 = Nothing : pMember2 = Nothing
		pTerm = iFacRow.TERM
		pLow = iFacRow.LOW
		pHigh = iFacRow.HIGH
		pLowExt = iFacRow.LOWEXT
		pLowTxtLg = iFacRow.LOWTXTLG
		pHighExt = iFacRow.HIGHEXT
		pHighTxtLg = iFacRow.HIGHTXTLG
		pOperator = SetBExFactorOperator(iFacRow.OPT)
		pSign = SetBExFactorSign(iFacRow.SIGN)
		pAlertLevel = iFacRow.ALERTLEVEL

		For Each lFacRow As BExDeSer_Fac In iFac
			' Rows link to this factor by element id plus Term; ATTRINM names the structure and
			' LOW holds the member key, e.g. a row whose ATTRINM equals Structure2ObjName fills
			' Member2.
			If lFacRow.ELTUID = iFacRow.ELTUID And lFacRow.IOBJNM = "1STRUC" And lFacRow.TERM = iFacRow.TERM Then
				If pCondition.Request.State.Structure1ObjName = lFacRow.ATTRINM Then
					pMember1 = pCondition.Request.Dimensions.Item(lFacRow.ATTRINM).Members(lFacRow.LOW)
				ElseIf pCondition.Request.State.Structure2ObjName = lFacRow.ATTRINM Then
					pMember2 = pCondition.Request.Dimensions.Item(lFacRow.ATTRINM).Members(lFacRow.LOW)
				Else ' exceptional case
					Trace.WriteLine("Exception case - BExFactor.CreateFromDeser:01 " & lFacRow.ATTRINM)
				End If
				' A later match for the same structure overwrites an earlier one.
			End If
		Next
	End Sub

	Friend Sub New(ByVal iRequest As IBExExceptionDeSer)
		pCondition = iRequest
	End Sub

	''' <summary>
	''' Unmatched codes leave the Select with no Return, yielding 0, i.e. Equal; SetBExFactorSign
	''' likewise yields Include for anything but "I" or "E".
	''' </summary>
	Private Function SetBExFactorOperator(ByVal iOperator As String) As BExFactorOperator
		Select Case iOperator
			Case "EQ" : Return BExFactorOperator.Equal
			Case "NE" : Return BExFactorOperator.NotEqual
			Case "LT" : Return BExFactorOperator.Lesser
			Case "GT" : Return BExFactorOperator.Greater
			Case "LE" : Return BExFactorOperator.LesserOrEqual
			Case "GE" : Return BExFactorOperator.GreaterOrEqual
			Case "BT" : Return BExFactorOperator.Between
			Case "NB" : Return BExFactorOperator.NotBetween
			Case "TC" : Return BExFactorOperator.TopN
			Case "BC" : Return BExFactorOperator.BottomN
			Case "TP" : Return BExFactorOperator.TopPercent
			Case "BP" : Return BExFactorOperator.BottomPercent
			Case "TS" : Return BExFactorOperator.TopSum
			Case "BS" : Return BExFactorOperator.BottomTotal
		End Select
	End Function

	Private Function SetBExFactorSign(ByVal iSign As String) As BExFactorSign
		Select Case iSign
			Case "I" : Return BExFactorSign.Include
			Case "E" : Return BExFactorSign.Exclude
		End Select
	End Function

	'--------------------------------------------------------------
	'Note: The same exists in order to convert XML_CV to alert text
	Private Function ConvertBExFactorAlertLevel(ByVal iAlertLevel As String) As String
		' These labels are fixed English strings numbered 1–3 within each band, so "05" gives
		' "Critical 2"; codes outside 01–09 give Nothing.
		Select Case iAlertLevel
			Case "01" : Return "Good 1"
			Case "02" : Return "Good 2"
			Case "03" : Return "Good 3"
			Case "04" : Return "Critical 1"
			Case "05" : Return "Critical 2"
			Case "06" : Return "Critical 3"
			Case "07" : Return "Bad 1"
			Case "08" : Return "Bad 2"
			Case "09" : Return "Bad 3"
		End Select
	End Function


End Class

Public Class BExFactors
	Implements IEnumerable
	Private pDic As IDictionary
	Private pCondition As IBExExceptionDeSer
	Private pFacList As ArrayList

	Public ReadOnly Property FacList() As ICollection
		Get
			Return pFacList
		End Get
	End Property


	Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BExFactor
		Get
			' The values are copied into a new ArrayList on every access, so indexing costs time
			' linear in Count and follows Hashtable order, which can differ from load order.
			Dim lValues As New ArrayList(pDic.Values)
			Return DirectCast(lValues(iIndex), BExFactor)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return pDic.Count
		End Get
	End Property

	Public Sub CreateFromDeSer(ByRef iFac() As BExDeSer_Fac, ByVal iEltuid As String)
		Dim lFac As BExFactor
		Dim lFacRow As BExDeSer_Fac

		' Only the row list is reset; pDic keeps factors from earlier loads, and the Contains
		' check below makes the first factor seen for a Term win.
		pFacList.Clear()
		For Each lFacRow In iFac
			If lFacRow.ELTUID = iEltuid And lFacRow.IOBJNM = "1VALUE" Then
				lFac = New BExFactor(pCondition) : lFac.CreateFromDeSer(lFacRow, iFac)
				' For a duplicate Term the BExFactor is still built and loaded, then discarded.
				If Not pDic.Contains(lFacRow.TERM) Then pDic.Add(lFacRow.TERM, lFac)
				' Both branches add the row, so FacList holds every row of this element in input
				' order, "1VALUE" or not.
				pFacList.Add(lFacRow)
			ElseIf lFacRow.ELTUID = iEltuid Then
				pFacList.Add(lFacRow)
			End If
		Next
	End Sub

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return pDic.Values.GetEnumerator
	End Function

	''' <summary>
	''' Highest integer Term among pCondition.Factors plus one, zero-padded to four digits, so
	''' "0003" and "0010" give "0011"; a non-numeric Term makes Integer.Parse throw.
	''' </summary>
	Private Function GetNewTerm() As String
		Dim lFac As BExFactor
		Dim lTerm As String
		Dim MaxTerm As Integer = 0
		Dim ExistingTerm As Integer

		For Each lFac In pCondition.Factors
			lTerm = lFac.Term
			ExistingTerm = Integer.Parse(lFac.Term)
			If MaxTerm < ExistingTerm Then MaxTerm = ExistingTerm
		Next
		MaxTerm = MaxTerm + 1

		Return MaxTerm.ToString("0000")
	End Function

	Friend Sub New(ByVal iCondition As IBExExceptionDeSer)
		pDic = New Hashtable
		pFacList = New ArrayList
		pCondition = iCondition
	End Sub

	''' <summary>
	''' Each setter call fires SetChanged; Term is assigned last, and Add throws ArgumentException
	''' if the generated Term is already a key here.
	''' </summary>
	Public Function NewFactor(ByVal iMember1 As BExMember, ByVal iMember2 As BExMember, ByVal iOperator As BExFactor.BExFactorOperator, ByVal iSign As BExFactor.BExFactorSign, ByVal iLow As String, ByVal iLowExt As String, ByVal iLowTxtLg As String, ByVal iHigh As String, ByVal iHighExt As String, ByVal iHighTxtLg As String) As BExFactor
		Dim lFac As BExFactor
		Dim lTerm As String

		lFac = New BExFactor(pCondition)
		lFac.Member1 = iMember1
		lFac.Member2 = iMember2
		lFac.Operator = iOperator
		lFac.Sign = iSign
		lFac.Low = iLow
		lFac.LowExt = iLowExt
		lFac.LowTxtLg = iLowTxtLg
		lFac.High = iHigh
		lFac.HighExt = iHighExt
		lFac.HighTxtLg = iHighTxtLg
		lTerm = GetNewTerm()
		lFac.Term = lTerm
		pDic.Add(lTerm, lFac)

		Return lFac
	End Function

	Public Sub DeleteFactor(ByRef iFactor As BExFactor)
		' Removing an absent key does nothing in a Hashtable, yet SetChanged is still called.
		pDic.Remove(iFactor.Term)
		pCondition.SetChanged()
	End Sub

End Class
