' Represents one row of a select-option: a sign, an operator, and a low and a high characteristic
' value. Input from a deserialized value or a VariableValue is split into two characteristic
' values through a BExDeSer_Value. GetValue merges them back into one record with the sign and
' operator codes from the base class. OperatorText and SignText give short symbols and words for
' the enums, and GetAsText builds a compact filter expression whose shape depends on the operator.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression

Namespace variables


    Public Class BExSelectOptionCharacteristicValue : Inherits BExValue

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
        ''' Sign and operator are copied into the helper record for both sides, so each
        ''' characteristic value carries the same sign and operator as this row. The high fields are
        ''' filled first; the low side reads only low fields, so the high data left in the record
        ''' does not reach it.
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


        ''' <summary>
        ''' Maps each operator to a symbol, e.g. Between to "[]" and NotBetween to "![]"; throws for
        ''' any value outside the nine enum members.
        ''' </summary>
        Public ReadOnly Property OperatorText() As String
            Get
                Select Case [Operator]
                    Case BExValue.BExOperator.Between
                        Return "[]"
                    Case BExValue.BExOperator.Equal
                        Return "="
                    Case BExValue.BExOperator.NotEqual
                        Return "<>"
                    Case BExValue.BExOperator.Greater
                        Return ">"
                    Case BExValue.BExOperator.GreaterOrEqual
                        Return ">="
                    Case BExValue.BExOperator.Lower
                        Return "<"
                    Case BExValue.BExOperator.LowerOrEqual
                        Return "<="
                    Case BExValue.BExOperator.NotBetween
                        Return "![]"
                    Case BExValue.BExOperator.ContainsPattern
                        Return "*"
                    Case Else
                        Throw New Exception("Invalid Operator Text")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Gives "Include" or "Exclude" for the two sign values; any other value throws.
        ''' </summary>
        Public ReadOnly Property SignText() As String
            Get
                Select Case Sign
                    Case BExValue.BExSign.including
                        Return "Include"
                    Case BExValue.BExSign.exlcuding
                        Return "Exclude"
                    Case Else
                        Throw New Exception("InvalidSignText")
                End Select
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
                .Sign = SignValue,
                .Operator = OperatorValue
                }

            Return lValue
        End Function

        ''' <summary>
        ''' Replaces both sides from the record but leaves this row's sign and operator untouched;
        ''' no sign or operator fields are put into the helper record here.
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
        ''' Relative operators put their symbol before the low value, and Between joins low and high
        ''' with " - ". For example, Between with low "A" and high "C" gives "A - C", or "!A - C"
        ''' for an excluding row, while NotBetween with the excluding sign gives "!!A - C". An
        ''' operator that matches no case leaves the result as Nothing.
        ''' </summary>
        Public Overrides Function GetAsText(ByRef iPresentationMode As Com.Sap.Bi.Et.Selector.Api.SELTPresentation) As String
            Dim lOperand As String = Nothing
            ' NotEqual shows as "<>" before the low value, NotBetween as "!low - high", and
            ' ContainsPattern as the low value, which carries its own wildcards.
            Select Case [Operator]
                Case BExValue.BExOperator.Between
                    lOperand = LowValue.GetAsText(iPresentationMode) & " - " & HighValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.Equal
                    lOperand = LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.Greater
                    lOperand = ">" & LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.GreaterOrEqual
                    lOperand = ">=" & LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.Lower
                    lOperand = "<" & LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.LowerOrEqual
                    lOperand = "<=" & LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.NotEqual
                    lOperand = "<>" & LowValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.NotBetween
                    lOperand = "!" & LowValue.GetAsText(iPresentationMode) & " - " & HighValue.GetAsText(iPresentationMode)
                Case BExValue.BExOperator.ContainsPattern
                    lOperand = LowValue.GetAsText(iPresentationMode)

            End Select

            ' Only a non-Nothing operand gets the "!" prefix, so an unmatched operator returns
            ' Nothing whatever the sign.
            If Sign = BExValue.BExSign.exlcuding And Not lOperand Is Nothing Then
                lOperand = "!" & lOperand
            End If

            Return lOperand
        End Function
    End Class

End Namespace
