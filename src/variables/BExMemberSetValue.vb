' Holds one member of a member-set variable as a key and a text, and renders it as the key, the
' text, or a bracketed combination of both. The chosen rendering is kept in Presentation, which
' BExMemberSetVariable uses as the key of its sorted list.
Namespace variables
Public Class BExMemberSetValue
	Inherits BExValue

	Private pKey As String
	Private pText As String
	Private pPresentation As String

#Region "Accessor Methods"
	Public ReadOnly Property Presentation() As String
		Get
			Return pPresentation
		End Get
	End Property

	Public ReadOnly Property Key() As String
		Get
			Return pKey
		End Get
	End Property

#End Region

#Region "Construction / Destruction"
	Friend Sub New()
	End Sub

	''' <summary>
	''' Key comes from LOW_EXT and text from LOWTXT; Presentation starts as the plain text.
	''' </summary>
	Friend Sub New(ByVal iValue As BExDeSer_Value)
		MyBase.New(iValue)
		pKey = iValue.LOW_EXT
		pText = iValue.LOWTXT
		pPresentation = pText
	End Sub

	Friend Sub New(ByVal iValue As BExValues.VariableValue)
		MyBase.New(iValue)
		pKey = iValue.VarLowExt
		pText = iValue.VarLowText
		pPresentation = pText
	End Sub
#End Region

#Region "Public Methods"
	''' <summary>
	''' Builds a new value with the key in both VarLowExt and LowInt; operator and sign come from
	''' the base class.
	''' </summary>
	Public Overrides Function GetValue() As BExValues.VariableValue
		Dim lValue As New BExValues.VariableValue
		lValue.VarLowExt = pKey
		lValue.LowInt = pKey
		lValue.VarLowText = pText
		lValue.Operator = OperatorValue
		lValue.Sign = SignValue
		Return lValue
	End Function

	Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
		'Not implemented
	End Sub

	''' <summary>
	''' Text mode falls back to the key when the text is empty, so key A1 with no text renders as
	''' "[A1] A1" in KeyText mode; for the variable's empty-key constant, both combined modes return
	''' the text alone.
	''' </summary>
	Public Overrides Function GetAsText(ByRef iPresentationMode As com.sap.bi.et.selector.api.SELTPresentation) As String
		Dim lText As String
		Select Case iPresentationMode
			Case com.sap.bi.et.selector.api.SELTPresentation.Key
				Return pKey
			Case com.sap.bi.et.selector.api.SELTPresentation.Text
				If pText = "" Then
					Return pKey
				Else
					Return pText
				End If
			Case com.sap.bi.et.selector.api.SELTPresentation.KeyText
				lText = "[" & pKey & "] " & GetAsText(com.sap.bi.et.selector.api.SELTPresentation.Text)
				If pKey = BExMemberSetVariable.cEmptyKey Then lText = GetAsText(com.sap.bi.et.selector.api.SELTPresentation.Text)
			Case com.sap.bi.et.selector.api.SELTPresentation.TextKey
				lText = GetAsText(com.sap.bi.et.selector.api.SELTPresentation.Text) & " [" & pKey & "]"
				If pKey = BExMemberSetVariable.cEmptyKey Then lText = GetAsText(com.sap.bi.et.selector.api.SELTPresentation.Text)
			Case Else
				lText = GetAsText(com.sap.bi.et.selector.api.SELTPresentation.Text)
		End Select
		Return lText
	End Function

	''' <summary>
	''' The stored text becomes the sort key when BExMemberSetVariable rebuilds its list.
	''' </summary>
	Public Sub SetPresentation(ByVal iPresentationMode As com.sap.bi.et.selector.api.SELTPresentation)
		pPresentation = GetAsText(iPresentationMode)
	End Sub

#End Region
End Class
End Namespace
