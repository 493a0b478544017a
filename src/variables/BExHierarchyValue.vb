' Represents a hierarchy selection whose key is the low internal field and whose text is the low
' text. GetValue writes that key into both the low internal and the low external field, and the
' VariableValue constructor reads it back from the low internal field, so a round trip keeps both
' key and text. GetAsText formats key and text the same way the characteristic value does.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression
Imports com.sap.bi.et.selector.api

Namespace variables


    Public Class BExHierarchyValue : Inherits BExValue
        Private pValue As BExCharacteristicValue
        Private pHierKey As String
        Private phiertext As String
        Private phierext As String

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal iValue As BExDeSer_Value)
            MyBase.New(iValue)

            pValue = New BExCharacteristicValue(iValue, BExValues.BExOptions.Low)
            pHierKey = iValue.LOW
            phiertext = iValue.LOWTXT
        End Sub


        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)
            pHierKey = iValue.LowInt
            phiertext = iValue.VarLowText
        End Sub


        Public Overrides Function GetValue() As BExValues.VariableValue
            Return New BExValues.VariableValue With {
                .VarLowExt = pHierKey,
                .LowInt = pHierKey,
                .VarLowText = phiertext,
                .Operator = OperatorValue,
                .Sign = SignValue
                }
        End Function

        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
        End Sub

        ''' <summary>
        ''' The key stands in for the text when the text is empty, so key "H1" without text gives
        ''' "[H1] H1" for KeyAndText. A key of a single space returns only the text form.
        ''' </summary>
        Public Overrides Function GetAsText(ByRef iPresentationMode As SELTPresentation) As String
            Select Case iPresentationMode
                Case SELTPresentation.Key
                    Return pHierKey
                Case SELTPresentation.Text
                    If phiertext = "" Then
                        Return pHierKey
                    Else
                        Return phiertext
                    End If
                Case SELTPresentation.KeyAndText
                    GetAsText = "[" & pHierKey & "] " & GetAsText(SELTPresentation.Text)
                    If pHierKey = " " Then GetAsText = GetAsText(SELTPresentation.Text)
                Case SELTPresentation.TextAndKey
                    GetAsText = GetAsText(SELTPresentation.Text) & " [" & pHierKey & "]"
                    If pHierKey = " " Then GetAsText = GetAsText(SELTPresentation.Text)
                Case Else
                    Return GetAsText(SELTPresentation.Text)
            End Select
        End Function
    End Class


    Public Class BExHierarchyVariable : Inherits variables.BExVariable

    End Class

End Namespace
