''' <summary>
''' This class provides access to the properties of a BEx
''' <see cref="com.sap.bi.et.analyzer.api.BExMembers">Member</see>.
''' </summary>
Public Class BExMember
	'---------------------------------------------------------------------------
	' Private Data
	'---------------------------------------------------------------------------
	Private pChaVl As String
	''' <summary>
	''' Description text taken from the record's CHAVLTXT; Text and toString both return it.
	''' </summary>
	Private pChaVlTxt As String
	''' <summary>
	''' Parsed from the record's POSIT string, so a non-numeric value fails construction with a
	''' FormatException rather than leaving a default.
	''' </summary>
	Private pPosit As Integer
	Private pMembers As BExMembers
	''' <summary>
	''' Filled from the HIDDEN flag; any value other than "X" or "Y", including an empty one, ends
	''' up as Visible.
	''' </summary>
	Private pHidden As BExVisibility
	''' <summary>
	''' The initializer only matters for a member whose CreateFromDeSer has not run, because that
	''' method either sets a known type or throws.
	''' </summary>
	Private pMemType As BExMemberType = BExMemberType.DimensionMember
	Private pParent As String
	''' <summary>
	''' Both drill states start as EndNode; CreateFromDeSer overwrites pDrillState for every
	''' accepted code but changes pStructDrillState only for the "C" code.
	''' </summary>
	Private pDrillState As BExDrillState = BExDrillState.EndNode
	Private pStructDrillState As BExStructDrillState = BExStructDrillState.EndNode
	Private pHasDefaultDocu As Boolean
	''' <summary>
	''' The raw record is kept whole, because Serialize hands it back unchanged and several
	''' properties read fields from it that are not copied out.
	''' </summary>
	Private pMem As BExDeSer_Mem
	''' <summary>
	''' Set only for Calculation members, to the first condition row whose ELTUID equals this
	''' member's CHAVL.
	''' </summary>
	Private pCon As BExDeSer_Con
	''' <summary>
	''' All factor rows sharing that ELTUID, in input order; GetFacEntry searches this array by
	''' factor number when a formula is built.
	''' </summary>
	Private pFac As BExDeSer_Fac ()

	''' <summary>
	''' Only links the member to its owning collection; every other field stays at its default until
	''' CreateFromDeSer runs, so properties that read pMem (ElementUID, Member, BasedOnTLOGO and
	''' others) need that call first.
	''' </summary>
	Friend Sub New (ByVal iMembers As BExMembers)
		pMembers = iMembers
	End Sub
	''' <summary>
	''' Decodes one serialized member record into the typed fields, translating single-character
	''' codes into enum values, and for Calculation members also picks out the condition and factor
	''' rows that describe its formula from the full tables passed in.
	''' </summary>
	Friend Sub CreateFromDeSer (ByVal iMem As BExDeSer_Mem, ByVal iCon () As BExDeSer_Con, ByVal iFac () As BExDeSer_Fac)
		pMem = iMem
		pChaVl = iMem.CHAVL
		pChaVlTxt = iMem.CHAVLTXT
		pPosit = Integer.Parse (iMem.POSIT)
		' "X" maps to VeryHidden and "Y" to Hidden, so the two hidden levels are told apart only
		' by these exact uppercase letters.
		Select Case iMem.HIDDEN
			Case "X"
				pHidden = BExVisibility.VeryHidden
			Case "Y"
				pHidden = BExVisibility.Hidden
			Case Else
				pHidden = BExVisibility.Visible
		End Select
		Select Case iMem.MEM_TYPE
			Case "S"
				pMemType = BExMemberType.Selection
			Case "F"
				pMemType = BExMemberType.Formula
			Case "D"
				pMemType = BExMemberType.DimensionMember
			Case "C"
				pMemType = BExMemberType.Calculation
			Case Else
				' Any code outside S, F, D and C aborts construction; fields assigned before this
				' point keep their values.
				Throw New System.exception ("BExMember.CreateFromDeSer: Invalid Member Type "+iMem.MEM_TYPE)
		End Select
		pParent = iMem.PARENT
		' Several codes collapse to EndNode; only "+" and "-" produce the other two drill states.
		Select Case iMem.DRILLSTATE
			Case " "
				pDrillState = BExDrillState.EndNode
			Case "+"
				pDrillState = BExDrillState.Expandable
			Case "-"
				pDrillState = BExDrillState.Compressable
			' VB string comparison treats Nothing as equal to "", so a missing DRILLSTATE also
			' lands here, which means the Else branch below always has at least one character to
			' read.
			Case ""
				pDrillState = BExDrillState.EndNode
			Case "L"
				pDrillState = BExDrillState.EndNode
			' The only code that changes the structure drill state; the ordinary drill state is
			' still EndNode.
			Case "C"
				pDrillState = BExDrillState.EndNode
				pStructDrillState = BExStructDrillState.Compressable
			Case "E"
				pDrillState = BExDrillState.EndNode
			Case Else
				' Codes whose first character is a control character, such as a tab, are accepted
				' as EndNode; any other unknown code throws.
				If Char.IsControl (iMem.DRILLSTATE.Chars (0)) Then
					pDrillState = BExDrillState.EndNode
				Else
					Throw New System.Exception ("Invalid DrillState")
				End If
		End Select
		' Only an exact "X" sets the flag; blank or any other text leaves it False.
		If iMem.HASDEFAULTDOCU = "X" Then
			pHasDefaultDocu = True
		Else
			pHasDefaultDocu = False
		End If
		' Type reads pMemType, so this check depends on the member-type Select Case above having
		' already run.
		If Type = BExMemberType.Calculation Then
			Dim lCon As BExDeSer_Con
			For Each lCon In iCon
				' The condition row is linked to the member by its CHAVL value; Exit For below
				' stops at the first match, so later duplicates are ignored.
				If lCon.ELTUID = pMem.CHAVL Then
					pCon = lCon
					Dim lList As New ArrayList
					Dim lFac As BExDeSer_Fac
					' Scans the whole factor table for every row with the same ELTUID; if none
					' match, pFac becomes a zero-length array instead of staying Nothing.
					For Each lFac In iFac
						If lFac.ELTUID = lCon.ELTUID Then
							lList.Add (lFac)
						End If
					Next
					' ArrayList.ToArray with an element type returns a plain Array, which has to
					' be cast to the typed array before it can be stored.
					pFac = CType (lList.ToArray (GetType(BExDeSer_Fac)), BExDeSer_Fac ())
					Exit For
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' Builds a term tree by recursive descent over the factor rows. The operator code in ATTRINM
	''' picks the operation. Each operand is described by an EXT/value pair: FORMULA means the value
	''' is the number of another factor row, which is fetched with GetFacEntry and built
	''' recursively; ELEMENT means the value is a key looked up in the owning members collection;
	''' CONSTANT means the value is parsed as a Double. Factor references are followed without
	''' tracking visited rows, so they must not form a loop.
	''' </summary>
	Private Function CreateTermFromFacEntry (ByVal iFac As BExDeSer_Fac) As BExMembers.BExTerm
		Dim lTermUp As BExMembers.BExTerm=Nothing
		Dim lTermDown As BExMembers.BExTerm=Nothing
		' Binary operators (+, -, **, *, /) read both LOW and HIGH; "=" and the named functions
		' read only LOW and ignore HIGH.
		Select Case iFac.ATTRINM
			Case "+"
				If iFac.LOWEXT = "FORMULA" Then
					' Example: a row with FACTOR 1, "+" , LOWEXT ELEMENT, LOW A, HIGHEXT FORMULA,
					' HIGH 2, plus row 2 with "*" over CONSTANT 2 and ELEMENT B, becomes
					' A.Add(2-term.Mulitply(B-term)).
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					' Double.Parse without a culture argument uses the current culture's decimal
					' separator, so the same constant text can parse differently on different
					' machines.
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				If iFac.HIGHEXT = "FORMULA" Then
					lTermDown = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.HIGH)))
				ElseIf iFac.HIGHEXT = "ELEMENT" Then
					lTermDown = New BExMembers.BExTerm (pMembers.Item (iFac.HIGH))
				ElseIf iFac.HIGHEXT = "CONSTANT" Then
					lTermDown = New BExMembers.BExTerm (Double.Parse (iFac.HIGH))
				End If
				' LOW supplies the left operand (lTermUp) and HIGH the right (lTermDown); the
				' order matters for the non-commutative cases below.
				Return lTermUp.Add (lTermDown)
			Case "-"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				If iFac.HIGHEXT = "FORMULA" Then
					lTermDown = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.HIGH)))
				ElseIf iFac.HIGHEXT = "ELEMENT" Then
					lTermDown = New BExMembers.BExTerm (pMembers.Item (iFac.HIGH))
				ElseIf iFac.HIGHEXT = "CONSTANT" Then
					lTermDown = New BExMembers.BExTerm (Double.Parse (iFac.HIGH))
				End If
				' The method name is spelled Substract on BExTerm; LOW minus HIGH.
				Return lTermUp.Substract (lTermDown)
			' "**" is matched as its own case and maps to Power, with LOW as the base and HIGH as
			' the exponent.
			Case "**"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				If iFac.HIGHEXT = "FORMULA" Then
					lTermDown = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.HIGH)))
				ElseIf iFac.HIGHEXT = "ELEMENT" Then
					lTermDown = New BExMembers.BExTerm (pMembers.Item (iFac.HIGH))
				ElseIf iFac.HIGHEXT = "CONSTANT" Then
					lTermDown = New BExMembers.BExTerm (Double.Parse (iFac.HIGH))
				End If
				Return lTermUp.Power (lTermDown)
			Case "*"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				If iFac.HIGHEXT = "FORMULA" Then
					lTermDown = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.HIGH)))
				ElseIf iFac.HIGHEXT = "ELEMENT" Then
					lTermDown = New BExMembers.BExTerm (pMembers.Item (iFac.HIGH))
				ElseIf iFac.HIGHEXT = "CONSTANT" Then
					lTermDown = New BExMembers.BExTerm (Double.Parse (iFac.HIGH))
				End If
				' The method name is spelled Mulitply on BExTerm.
				Return lTermUp.Mulitply (lTermDown)
			Case "/"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				If iFac.HIGHEXT = "FORMULA" Then
					lTermDown = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.HIGH)))
				ElseIf iFac.HIGHEXT = "ELEMENT" Then
					lTermDown = New BExMembers.BExTerm (pMembers.Item (iFac.HIGH))
				ElseIf iFac.HIGHEXT = "CONSTANT" Then
					lTermDown = New BExMembers.BExTerm (Double.Parse (iFac.HIGH))
				End If
				' LOW is the dividend and HIGH the divisor.
				Return lTermUp.Divide (lTermDown)
			Case "="
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				' "=" passes the single LOW operand through unchanged, giving a plain reference,
				' constant or nested formula.
				Return lTermUp
			Case "EXP"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				' From here on each case is a one-argument function: build the LOW operand the
				' same way, then call the BExTerm method of the same name on it.
				Return lTermUp.Exp
			Case "LOG"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.Log
			Case "LOG10"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.Log10
			Case "NODIM"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.NoDim
			Case "SQRT"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.SQRT
			Case "ABS"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.ABS
			Case "CEIL"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.CEIL
			Case "FLOOR"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.FLOOR
			Case "FRAC"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.FRAC
			Case "MAX0"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.MAX0
			Case "MIN0"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.MIN0
			Case "SIGN"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.SIGN
			Case "TRUNC"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.TRUNC
			Case "SIN"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.SIN
			Case "COS"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.COS
			Case "TAN"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.TAN
			Case "SINH"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.SINH
			Case "COSH"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.COSH
			Case "TANH"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.TANH
			Case "ASIN"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.ASIN
			Case "ACOS"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.ACOS
			Case "ATAN"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.ATAN
			Case "DATE"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.DATE
			Case "TIME"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.TIME
			Case "NDIV0"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				' NDIV0 and NOERR are handled like the other one-argument functions; what they
				' compute is up to BExTerm.
				Return lTermUp.NDIV0
			Case "NOERR"
				If iFac.LOWEXT = "FORMULA" Then
					lTermUp = CreateTermFromFacEntry (GetFacEntry (Integer.Parse (iFac.LOW)))
				ElseIf iFac.LOWEXT = "ELEMENT" Then
					lTermUp = New BExMembers.BExTerm (pMembers.Item (iFac.LOW))
				ElseIf iFac.LOWEXT = "CONSTANT" Then
					lTermUp = New BExMembers.BExTerm (Double.Parse (iFac.LOW))
				End If
				Return lTermUp.NOERR
			Case Else
				' Any operator code not listed above stops formula building with an exception,
				' which propagates out of FormulaString.
				Throw New System.Exception ("Invalid Term")
		End Select
	End Function
	'---------------------------------------------------------------------------
	' Internal Methods
	'---------------------------------------------------------------------------
	Friend Function Serialize (ByVal iCon As ArrayList, ByVal iFac As ArrayList, ByVal iOnlyResult As Boolean) As BExDeSer_Mem
		If Type = BExMemberType.Calculation Then
			iCon.Add (pCon)
			' AddRange takes the whole factor array, so each factor row of this member appears
			' once per Serialize call.
			iFac.AddRange (pFac)
		End If
		' Both branches return the same stored record object.
		If iOnlyResult Then
			'Result Based on Selector
			Dim lMem As BExDeSer_Mem
			lMem = pMem
			Return lMem
		Else
			Return pMem
		End If
	End Function
	'---------------------------------------------------------------------------
	' Private Methods 
	'---------------------------------------------------------------------------
	Private Function GetFacEntry (ByVal iFactor As Integer) As BExDeSer_Fac
		Dim lFac As BExDeSer_Fac
		For Each lFac In pFac
			If Integer.Parse (lFac.FACTOR) = iFactor Then
				Return lFac
			End If
		Next
		' Reached when no row carries the requested number; the message names
		' CreateTermFromFacEntry, the main caller.
		Throw New System.Exception ("BExMember.CreateTermFromFacEntry: Invalid Factor: "+iFactor.ToString)
	End Function
	'---------------------------------------------------------------------------
	' Public Data
	'---------------------------------------------------------------------------
	''' <summary>
	''' BEx Member Drill State
	''' </summary>
	Public Enum BExDrillState
		''' <summary>No further drilldown</summary>
		EndNode=1
		''' <summary>Node may be expanded</summary>
		Expandable=2
		''' <summary>Node is expanded, may be compressed</summary>
		Compressable=3
	End Enum
	''' <summary>
	''' BEx Visibility of <i>BEx Member</i>
	''' </summary>
	Public Enum BExVisibility
		'Do not change the values of the enum elements!
		''' <summary>hidden</summary>
		Hidden=0
		''' <summary>very hidden</summary>
		VeryHidden=1
		''' <summary>visible</summary>
		Visible=2
	End Enum
	''' <summary>
	''' BEx Member Type
	''' </summary>
	Public Enum BExMemberType
		''' <summary>
		''' Selection: This kind of member is a selection. It will cover all leaves or all nodes. 
		''' </summary>
		Selection=1
		''' <summary>
		''' Formula: This member will represet a formlua. 
		''' </summary>
		Formula=2
		''' <summary>
		''' A single Member.
		''' </summary>
		DimensionMember=3
		''' <summary>
		''' This member is a new calculated member.
		''' </summary>
		Calculation=4
	End Enum
	''' <summary>
	''' BEx Struct Member Drill State
	''' </summary>
	Public Enum BExStructDrillState
		''' <summary>No further drilldown</summary>
		EndNode=1
		''' <summary>Node may be expanded</summary>
		Expandable=2
		''' <summary>Node is expanded, may be compressed</summary>
		Compressable=3
	End Enum
	'---------------------------------------------------------------------------
	' Public Methods
	'---------------------------------------------------------------------------
	''' <summary>
	''' Physically deletes this member (and the cell formula) if it has been
	''' created by a cell definition previously (and if it is still unchanged).
	''' </summary>
	Public Sub Delete ()
		' Only calculated members can be removed; any other type is rejected before anything is
		' sent.
		If Type <> BExMemberType.Calculation Then
			Throw New System.NotSupportedException ()
		End If
		Dim lPara As New BExParameter
		' The server-state check runs before any parameters are built or sent.
		Members.Dimension.Request.DataProvider.Application.ThrowServerStateNeeded ()
		lPara.Add ("CMD", "REMOVE_MEMBER")
		' The member is identified to the server by CHAVL, the same value ElementUID returns.
		lPara.Add ("MEMBER", pMem.CHAVL)
		lPara.Add ("DATA_PROVIDER", Members.Dimension.Request.DataProvider.Name)
		lPara.Add ("WORKBOOK_NAME", Members.Dimension.Request.DataProvider.Application.Name)
		' The request is sent through the application object reached by walking up from the owning
		' collection through dimension, request and data provider.
		Members.Dimension.Request.DataProvider.Application.Process (lPara)
	End Sub
	''' <summary>
	''' Transforms member information into string. 
	''' </summary>
	''' <returns>String that represents member information.</returns>
	Public Overrides Function toString () As String
		' Returns the description text, not the key; use Member or CharacteristicValueInternal for
		' the key.
		Return Text
	End Function

	''' <summary>
	''' Sets value properties. Cannot be used for text information. 
	''' </summary>
	''' <param name="iScalingFactor">
	''' Scaling factor. To remove a scaling factor, enter -255. 
	''' </param>
	''' <param name="iDecimalPlaces">
	''' Decimal places. To remove the decimal place formatting, enter -255. 
	''' </param>
	Public Sub SetValueProperties(ByVal [iEmphasis] As Boolean, ByVal [iScalingFactor] As Integer, ByVal [iDecimalPlaces] As Integer) 
		' Builds and sends one SET_VALUE_PROPERTIES request for this member, leaving out the
		' scaling and decimal keys when their arguments are negative.
		Dim lPara As New BExParameter
		Members.Dimension.Request.DataProvider.Application.ThrowServerStateNeeded ()

		Dim lEmphasis As String
		' Emphasis is sent as "X" when True and as an empty string when False, so every call sets
		' it explicitly.
		If iEmphasis Then
			lEmphasis = "X"
		Else
			lEmphasis = ""
		End if

		lPara.Add ("CMD","SET_VALUE_PROPERTIES")
		lPara.Add ("STRUCTURE_MEMBER", 1, Me.ElementUID)
		lPara.Add ("ORTHOGONAL_STRUCTURE", "X")
		' Any negative value, not only -255, leaves SCALING_FACTOR out of the request; for example
		' 3 sends "3", 0 sends "0", and -255 sends nothing.
		If (iScalingFactor >= 0) Then
			lPara.Add ("SCALING_FACTOR", iScalingFactor.ToString)
		End If
		' The same rule applies to decimal places: negative means the key is omitted, zero and
		' above are sent as text.
		If (iDecimalPlaces >= 0) Then
			lPara.Add ("DECIMAL_PLACES", iDecimalPlaces.ToString)
		End If
		lPara.Add ("EMPHASIS", lEmphasis)
		lPara.Add ("DATA_PROVIDER", Members.Dimension.Request.DataProvider.Name)
		lPara.Add ("WORKBOOK_NAME", Members.Dimension.Request.DataProvider.Application.Name)
		Members.Dimension.Request.DataProvider.Application.Process (lPara)
	End Sub
	'---------------------------------------------------------------------------
	' Public Properties
	'---------------------------------------------------------------------------
	Public ReadOnly Property BasedOnTLOGO As String
		Get
			' Read straight from the stored record rather than a copied field.
			Return pMem.BASED_ON_TLOGO
		end Get
	End Property
	Public ReadOnly Property BasedOnObjectName As String
		Get
			Return pMem.BASED_ON_OBJNM
		end Get
	End Property
	''' <summary>
	''' Characteristic Value (ID) of Member.
	''' </summary>
	Public ReadOnly Property CharacteristicValueInternal As String
		Get
			Return pChaVl
		End Get
	End Property
	''' <summary>
	''' Drill State of Member.
	''' </summary>
	Public ReadOnly Property DrillState As BExDrillState
		Get
			Return pDrillState
		End Get
	End Property
	''' <summary>
	''' Structure Drill State of Member used in MDX to choose between
	''' 'Children' (aka 'List') or 'Descendents' (aka 'Listtree')
	''' </summary>
	Public ReadOnly Property StructDrillState As BExStructDrillState
		Get
			Return pStructDrillState
		End Get
	End Property
	''' <summary>
	''' StrutParentKey of Member. Only set for structure members.
	''' </summary>
	Public ReadOnly Property StrutParentKey As String
		Get
			Return pParent
		End Get
	End Property
	''' <summary>
	''' Element UID of Member. Will always be set.
	''' </summary>
	Public ReadOnly Property ElementUID As String
		Get
			' ElementUID and CharacteristicValueInternal both come from CHAVL, one through the
			' stored record and one through the copy made at decode time.
			Return pMem.CHAVL
		End Get
	End Property
	''' <summary>
	''' Formula String of Member if member is a calculation member.  
	''' </summary>
	Public ReadOnly Property FormulaString As String
		Get
			' Non-calculation members return an empty string without touching pFac.
			If Type <> BExMemberType.Calculation Then
				' Assigning to the property name sets the Get's return value, so Exit Property
				' below returns "".
				Formulastring = ""
				Exit Property
			End if
			Dim lFac As BExDeSer_Fac
			' Factor number 1 is taken as the root of the formula; CreateTermFromFacEntry then
			' reaches every other factor through FORMULA references.
			lFac = GetFacEntry (1)
			Dim lTerm As BExMembers.BExTerm
			lTerm = CreateTermFromFacEntry (lFac)
			' The tree is rebuilt on every read, so the text reflects the current members
			' collection used for ELEMENT lookups.
			Formulastring = lTerm.toString
		End Get
	End Property
	''' <summary>
	''' Returns if this member has default documentation
	''' </summary>
	Public ReadOnly Property HasDefaultDocu As Boolean
		Get
			Return pHasDefaultDocu
		End Get
	End Property
	''' <summary>
	''' Member, i.e., key-part of characteristic value (ID) of member.
	''' </summary>
	Public ReadOnly Property Member As String
		Get
			' VB string comparison treats Nothing like "", so a missing MAPNAME also falls back to
			' the characteristic value.
			If pMem.MAPNAME = "" Then
				Return pChaVl
			Else
				Return pMem.MAPNAME
			End If
		End Get
	End Property
	''' <summary>
	''' Collection the member belongs to.
	''' </summary>
	Public ReadOnly Property Members As BExMembers
		Get
			Return pMembers
		End Get
	End Property
	''' <summary>
	''' Position of data record within the collection.
	''' </summary>
	Public ReadOnly Property Position As Integer
		Get
			Return pPosit
		End Get
	End Property
	''' <summary>
	''' Text, i.e., the description of member.
	''' </summary>
	Public ReadOnly Property Text As String
		Get
			Return pChaVlTxt
		End Get
	End Property
	''' <summary>
	''' Member type.
	''' </summary>
	Public ReadOnly Property Type As BExMemberType
		Get
			' Also read inside this class by CreateFromDeSer, Serialize, Delete and FormulaString
			' to decide whether the calculation-only paths apply.
			Return pMemType
		End Get
	End Property
	''' <summary>
	''' Visibility.
	''' </summary>
	Public ReadOnly Property Visiblity As BExVisibility
		Get
			' The property name is spelled Visiblity and returns the value decoded from the HIDDEN
			' flag.
			Return pHidden
		End Get
	End Property
End Class
