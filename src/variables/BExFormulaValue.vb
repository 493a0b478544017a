' Wraps a formula variable value as one string taken from the external low field and writes it
' back into the low internal, external and text fields of a VariableValue. GetAsText returns it
' unchanged in every presentation mode.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression

Namespace variables


    Public Class BExFormulaValue : Inherits BExValue
        Private pValue As String


        Friend Sub New()
        End Sub

        Friend Sub New(ByVal iValue As BExDeSer_Value)
            MyBase.New(iValue)

            pValue = iValue.LOW_EXT
        End Sub

        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)
            pValue = iValue.VarLowExt
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return pValue
            End Get
        End Property
        ''' <summary>
        ''' The same string fills all three low fields, so passing this record to the VariableValue
        ''' constructor yields the same value again through VarLowExt.
        ''' </summary>
        Public Overrides Function GetValue() As BExValues.VariableValue
            Return New BExValues.VariableValue With {
                .LowInt = pValue,
                .VarLowExt = pValue,
                .VarLowText = pValue,
                .Operator = OperatorValue,
                .Sign = SignValue
                }

        End Function

        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)

        End Sub

        Public Overrides Function GetAsText(ByRef iPresentationMode As Com.Sap.Bi.Et.Selector.Api.SELTPresentation) As String
            Return pValue
        End Function
    End Class

    Public Class BExFormulaVariable : Inherits variables.BExVariable

    End Class

End Namespace
