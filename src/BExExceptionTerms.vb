''' <summary>
''' Keeps an exception's terms in a Hashtable keyed by each term's Term string and enumerates the
''' term objects. Terms enter either through CreateFromDeSer, which copies every row of the given
''' element whose alert level isn't "00", or through NewExceptionTerm, which numbers the new term
''' one above the highest numeric Term among the owner's Terms. Every key must be unique and parse
''' as an integer, since Add rejects duplicates and GetNewTerm parses each one.
''' </summary>
Public Class BExExceptionTerms
	Implements IEnumerable
	Private pDic As IDictionary
	Private pException As BExException

	Public ReadOnly Property ExcTermList() As ICollection ' This is Hashtable.Keys
		Get
			Return pDic.Keys
		End Get
	End Property

	Default Public ReadOnly Property [Item](ByVal iKey As Object) As BExExceptionTerm
		Get
			' A missing key gives Nothing rather than an error.
			Return DirectCast(pDic.Item(iKey), BExExceptionTerm)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return pDic.Count
		End Get
	End Property

	''' <summary>
	''' Enumerates in Hashtable order, not insertion order.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return pDic.Values.GetEnumerator
	End Function

	Friend Sub New(ByVal iException As BExException)
		pDic = New Hashtable
		pException = iException
	End Sub

	''' <summary>
	''' Example: existing "0002" and "0007" give "0008"; with no terms the result is "0001".
	''' </summary>
	Private Function GetNewTerm() As String
		Dim MaxTerm As Integer = 0
		Dim ExistingTerm As Integer

		For Each lTerms As BExExceptionTerm In pException.Terms
			ExistingTerm = Integer.Parse(lTerms.Term)
			If MaxTerm < ExistingTerm Then MaxTerm = ExistingTerm
		Next
		MaxTerm = MaxTerm + 1

		Return MaxTerm.ToString("0000")
	End Function

	Public Function NewExceptionTerm(ByVal iAlertLevel As String, _
									 ByVal iOperator As BExExceptionTerm.BExExcTermOperator, _
									 ByVal iLow As String, _
									 ByVal iHigh As String) As BExExceptionTerm
		Dim lExcTerm As BExExceptionTerm

		lExcTerm = New BExExceptionTerm(pException)
		lExcTerm.AlertLevel = iAlertLevel
		lExcTerm.Operator = iOperator
		lExcTerm.Low = iLow
		lExcTerm.High = iHigh
		lExcTerm.Term = GetNewTerm()

		pDic.Add(lExcTerm.Term, lExcTerm)

		Return lExcTerm
	End Function

	''' <summary>
	''' Removes by the term's current Term, which must still equal the key it was added under; a
	''' missing key is ignored, but SetChanged still runs.
	''' </summary>
	Public Sub DeleteExceptionTerm(ByVal iExceptionTerm As BExExceptionTerm)
		pDic.Remove(iExceptionTerm.Term)
		pException.SetChanged()
	End Sub

	Public Sub CreateFromDeSer(ByRef iFac() As BExDeSer_Fac, ByVal iEltuid As String)
		Dim lFacRow As BExDeSer_Fac
		Dim lExcTerm As BExExceptionTerm

		For Each lFacRow In iFac
			If lFacRow.ELTUID = iEltuid And lFacRow.ALERTLEVEL <> "00" Then ' 00 = Default
				lExcTerm = New BExExceptionTerm(pException) : lExcTerm.CreateFromDeSer(lFacRow)
				pDic.Add(lExcTerm.Term, lExcTerm)
			End If
		Next
	End Sub

End Class
