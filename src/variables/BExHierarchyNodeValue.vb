' Represents a hierarchy node selection that keeps the high internal and external fields beside
' the low internal, external and text fields, read from either a deserialized value or a
' VariableValue. GetValue writes all five back, so a record passed through the VariableValue
' constructor and then GetValue keeps its low and high contents, its sign and its operator.
' Display strings are built only from the low external key and the low text.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression
Imports com.sap.bi.et.selector.api

Namespace variables

    Public Class BExHierarchyNodeValue : Inherits BExValue
        Private pHigh As String
        Private pHighExt As String
        Private pLow As String
        Private pLowExt As String
        Private pLowText As String
        Friend Sub New()
        End Sub


        Friend Sub New(ByVal iValue As BExDeSer_Value)
            MyBase.New(iValue)

            pHigh = iValue.HIGH
            pHighExt = iValue.HIGH_EXT
            pLow = iValue.LOW
            pLowExt = iValue.LOW_EXT
            pLowText = iValue.LOWTXT
        End Sub

        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)
            pHigh = iValue.HighInt
            pHighExt = iValue.VarHighExt
            pLow = iValue.LowInt
            pLowExt = iValue.VarLowExt
            pLowText = iValue.VarLowText
        End Sub
        ''' <summary>
        ''' Returns the high internal field, not the low node key.
        ''' </summary>
        Public ReadOnly Property HierarchyKey As String
            Get
                Return pHigh
            End Get
        End Property

        ''' <summary>
        ''' Follows the same rules as the characteristic value: Text falls back to the low external
        ''' key when the low text is empty. For example, key "ND01" with text "North" gives "[ND01]
        ''' North" for KeyAndText. A key of a single space yields only the text.
        ''' </summary>
        Public Overrides Function GetAsText(ByRef iPresentationMode As SELTPresentation) As String
            Select Case iPresentationMode
                Case SELTPresentation.Key
                    Return pLowExt
                Case SELTPresentation.Text
                    If pLowText = "" Then
                        Return pLowExt
                    Else
                        Return pLowText
                    End If
                Case SELTPresentation.KeyAndText
                    GetAsText = "[" & pLowExt & "] " & GetAsText(SELTPresentation.Text)
                    If pLowExt = " " Then GetAsText = GetAsText(SELTPresentation.Text)
                Case SELTPresentation.TextAndKey
                    GetAsText = GetAsText(SELTPresentation.Text) & " [" & pLowExt & "]"
                    If pLowExt = " " Then GetAsText = GetAsText(SELTPresentation.Text)
                Case Else
                    Return GetAsText(SELTPresentation.Text)
            End Select
        End Function

        Public Overrides Function GetValue() As BExValues.VariableValue
            Return New BExValues.VariableValue With {
                .LowInt = pLow,
                .HighInt = pHigh,
                .VarHighExt = pHighExt,
                .VarLowExt = pLowExt,
                .VarLowText = pLowText,
                .Operator = OperatorValue,
                .Sign = SignValue
                }
        End Function

        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
        End Sub
    End Class

    Public Class BExHierarchyNodeVariable : Inherits variables.BExVariable

    End Class

End Namespace
