' Wraps a text variable value as one string taken from the low internal field and writes it into
' all three low fields of a VariableValue. SetValue and the VariableValue constructor both read
' LowInt, so GetValue followed by SetValue keeps the value. GetAsText ignores the presentation
' mode and returns the string as it is.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression

Namespace variables


    Public Class BExTextValue : Inherits BExValue
        Private pValue As String

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal iValue As BExDeSer_Value)
            MyBase.New(iValue)

            pValue = iValue.LOW
        End Sub

        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)

            pValue = iValue.LowInt
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return pValue
            End Get
        End Property

        Public Overrides Function GetValue() As BExValues.VariableValue
            Return New BExValues.VariableValue With {
                .LowInt = pValue,
                .VarLowExt = pValue,
                .VarLowText = pValue,
                .Operator = OperatorValue,
                .Sign = SignValue}

        End Function

        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
            pValue = iValue.LowInt
        End Sub

        Public Overrides Function GetAsText(ByRef iPresentationMode As Com.Sap.Bi.Et.Selector.Api.SELTPresentation) As String
            Return pValue
        End Function


    End Class

    Public Class BExTextVariable : Inherits variables.BExVariable

    End Class

End Namespace
