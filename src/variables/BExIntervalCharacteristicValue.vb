' Represents an interval selection as a pair of characteristic values, one built from the low
' fields and one from the high fields of the same source. Both constructors and SetValue route
' data through a BExDeSer_Value, so each side is created by the characteristic-value constructor
' that picks either the LOW or the HIGH fields. GetValue merges the two sides back into one
' VariableValue, adding this object's sign and operator.
Option Strict On
Imports BExOpenSaveServices.BExTelegram

Namespace variables

    Public Class BExIntervalCharacteristicValue : Inherits BExValue

        Private pLowValue As BExCharacteristicValue
        Private pHighValue As BExCharacteristicValue

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal iValue As BExDeSer_Value)
            MyBase.New(iValue)
            pLowValue = New BExCharacteristicValue(iValue, BExValues.BExOptions.Low)
            pHighValue = New BExCharacteristicValue(iValue, BExValues.BExOptions.High)
        End Sub
        ''' <summary>
        ''' One BExDeSer_Value is filled first with the high fields and then with the low fields.
        ''' Reusing it works because each side's constructor reads only its own side's fields.
        ''' </summary>
        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)

            Dim lValue As New BExDeSer_Value

            lValue.HIGH = iValue.HighInt
            lValue.HIGH_EXT = iValue.VarHighExt
            lValue.HIGHTXT = iValue.VarHighText
            lValue.OPT = iValue.Operator
            lValue.SIGN = iValue.Sign

            pHighValue = New BExCharacteristicValue(lValue, BExValues.BExOptions.High)

            lValue.LOW = iValue.LowInt
            lValue.LOW_EXT = iValue.VarLowExt
            lValue.LOWTXT = iValue.VarLowText
            lValue.OPT = iValue.Operator
            lValue.SIGN = iValue.Sign

            pLowValue = New BExCharacteristicValue(lValue, BExValues.BExOptions.Low)
        End Sub

        Public ReadOnly Property LowValue As BExCharacteristicValue
            Get
                Return pLowValue
            End Get
        End Property

        Public ReadOnly Property HighValue As BExCharacteristicValue
            Get
                Return pHighValue
            End Get
        End Property

        Public Overrides Function GetValue() As BExValues.VariableValue
            Dim lValue As New BExValues.VariableValue With {
                .LowInt = pLowValue.Internal,
                .HighInt = pHighValue.Internal,
                .VarLowText = pLowValue.ShortText,
                .VarHighText = pHighValue.ShortText,
                .VarHighExt = pHighValue.External,
                .VarLowExt = pLowValue.External,
                .Operator = OperatorValue,
                .Sign = SignValue
            }

            Return lValue
        End Function

        ''' <summary>
        ''' Only the two sides are replaced; sign and operator keep their constructor values, since
        ''' only the base constructors assign them.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
            Dim lValue As New BExDeSer_Value

            lValue.HIGH = iValue.HighInt
            lValue.HIGH_EXT = iValue.VarHighExt
            lValue.HIGHTXT = iValue.VarHighText

            pHighValue = New BExCharacteristicValue(lValue, BExValues.BExOptions.High)

            lValue.LOW = iValue.LowInt
            lValue.LOW_EXT = iValue.VarLowExt
            lValue.LOWTXT = iValue.VarLowText

            pLowValue = New BExCharacteristicValue(lValue, BExValues.BExOptions.Low)
        End Sub

        ''' <summary>
        ''' Returns "low - high" when either side's text is non-empty, e.g. "1000 - 1999", or "1000
        ''' - " when only the low side has text. Returns an empty string when both sides are empty.
        ''' </summary>
        Public Overrides Function GetAsText(ByRef iPresentationMode As Com.Sap.Bi.Et.Selector.Api.SELTPresentation) As String
            If Not pLowValue.GetAsText(iPresentationMode) = "" OrElse Not pHighValue.GetAsText(iPresentationMode) = "" Then
                Return pLowValue.GetAsText(iPresentationMode) & " - " & pHighValue.GetAsText(iPresentationMode)
            Else
                Return ""
            End If
        End Function
    End Class

End Namespace
