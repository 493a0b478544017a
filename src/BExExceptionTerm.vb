' Holds one exception term: an alert level, a comparison operator and low/high bounds, keyed by a
' Term string and tied to the owning BExException given to the constructor. A term is either
' loaded from a deserialized row by CreateFromDeSer, which writes the fields directly and so never
' calls SetChanged, or edited through the public setters, each of which calls SetChanged on the
' owner.
Imports com.sap.bi.et.Communication

Public Class BExExceptionTerm
	Private pTerm As String
	Private pLow, pLowExt, pLowTxtlg As String
	Private pHigh, pHighExt, pHIGHTXTLG As String
	Private pOperator As BExExcTermOperator
	Private pAlertLevel As String
	''' <summary>
	''' Owner that every setter notifies; the constructor sets it, and if it were Nothing any
	''' property assignment would throw a NullReferenceException.
	''' </summary>
	Private pException As BExException

	Public Enum BExExcTermOperator
		[Equal]
		NotEqual
		Lesser
		Greater
		LesserOrEqual
		GreaterOrEqual
		Between
		NotBetween
	End Enum

	Public Property AlertLevel() As String
		Get
			Return pAlertLevel
		End Get
		Set(ByVal Value As String)
			pAlertLevel = Value
			pException.SetChanged()
		End Set
	End Property

	''' <summary>
	''' Resolved on each read rather than cached, so it always follows the current AlertLevel.
	''' </summary>
	Public ReadOnly Property AlertLevelText() As String
		Get
			Return ConvertBExFactorAlertLevel(pAlertLevel)
		End Get
	End Property

	Public Property [Operator]() As BExExcTermOperator
		Get
			Return pOperator
		End Get
		Set(ByVal Value As BExExcTermOperator)
			pOperator = Value
			pException.SetChanged()
		End Set
	End Property

	''' <summary>
	''' Low and High read and write pLowExt and pHighExt, the same fields CreateFromDeSer fills from
	''' the row's LOW and HIGH columns.
	''' </summary>
	Public Property Low() As String
		Get
			Return pLowExt
		End Get
		Set(ByVal Value As String)
			pLowExt = Value
			pException.SetChanged()
		End Set
	End Property

	Public Property High() As String
		Get
			Return pHighExt
		End Get
		Set(ByVal Value As String)
			pHighExt = Value
			pException.SetChanged()
		End Set
	End Property

	Public Property Term() As String
		Get
			Return pTerm
		End Get
		Set(ByVal Value As String)
			pTerm = Value
			pException.SetChanged()
		End Set
	End Property

	Friend Sub New(ByVal iException As BExException)
		pException = iException
	End Sub

	Public Sub CreateFromDeSer(ByRef iFacRow As BExDeSer_Fac)
		pAlertLevel = iFacRow.ALERTLEVEL
		' An OPT code outside the eight handled by SetExcOperator leaves the operator at the enum
		' default, Equal.
		pOperator = SetExcOperator(iFacRow.OPT)
		pLowExt = iFacRow.LOW
		pHighExt = iFacRow.HIGH
		pTerm = iFacRow.TERM
	End Sub

	''' <summary>
	''' A code that matches no Case leaves the function without a Return, so it yields 0, which is
	''' Equal.
	''' </summary>
	Private Function SetExcOperator(ByVal iOperator As String) As BExExcTermOperator
		Select Case iOperator
			Case "EQ" : Return BExExcTermOperator.Equal
			Case "NE" : Return BExExcTermOperator.NotEqual
			Case "LT" : Return BExExcTermOperator.Lesser
			Case "GT" : Return BExExcTermOperator.Greater
			Case "LE" : Return BExExcTermOperator.LesserOrEqual
			Case "GE" : Return BExExcTermOperator.GreaterOrEqual
			Case "BT" : Return BExExcTermOperator.Between
			Case "NB" : Return BExExcTermOperator.NotBetween
		End Select
	End Function

	''' <summary>
	''' Codes 01–09 form three bands of three (Good, Critical, Bad), each looked up in the text pool
	''' with a literal text as third argument, e.g. "05" asks for entry "912" with "Exception
	''' Critical 5"; any other code, "00" included, returns Nothing.
	''' </summary>
	Private Function ConvertBExFactorAlertLevel(ByVal iAlertLevel As String) As String
		Select Case iAlertLevel
			Case "01" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "914", "Exception Good 1")
			Case "02" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "915", "Exception Good 2")
			Case "03" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "916", "Exception Good 3")
			Case "04" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "911", "Exception Critical 4")
			Case "05" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "912", "Exception Critical 5")
			Case "06" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "913", "Exception Critical 6")
			Case "07" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "908", "Exception Bad 7")
			Case "08" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "909", "Exception Bad 8")
			Case "09" : Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "910", "Exception Bad 9")
		End Select
	End Function

End Class
