' Base for the variable value classes: it stores the sign and operator of a selection row and
' declares the conversions that subclasses must supply. Both constructors parse the one- and
' two-letter codes of a deserialized value or a VariableValue into enums. SignValue and
' OperatorValue turn the enums back into the same codes when subclasses build a VariableValue in
' GetValue. The parameterless constructor leaves sign and operator at their enum defaults,
' including and Equal.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression

Namespace variables

    Public MustInherit Class BExValue
        ''' <summary>
        ''' Sign and operator are assigned only in the base constructors, so SetValue in a subclass
        ''' never changes them.
        ''' </summary>
        Private pSign As BExSign
        Private pOperator As BExOperator
        Public MustOverride Sub SetValue(ByVal iValue As BExValues.VariableValue)
        Public MustOverride Function GetValue() As BExValues.VariableValue

        Friend Sub New()
        End Sub
        Friend Sub New(ByVal iValue As BExDeSer_Value)
            SetSign(iValue.SIGN)
            SetOperator(iValue.OPT)
        End Sub

        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            SetSign(iValue.Sign)
            SetOperator(iValue.Operator)
        End Sub

        Public MustOverride Function GetAsText(ByRef iPresentationMode As Com.Sap.Bi.Et.Selector.Api.SELTPresentation) As String

        Public Enum BExSign
            including
            exlcuding
        End Enum

        Public Enum BExOperator
            Equal
            NotEqual
            Between
            NotBetween
            ContainsPattern
            Lower
            LowerOrEqual
            Greater
            GreaterOrEqual
        End Enum


        Public ReadOnly Property Sign As BExSign
            Get
                Return pSign
            End Get
        End Property

        Public ReadOnly Property [Operator] As BExOperator
            Get
                Return pOperator
            End Get
        End Property

        ''' <summary>
        ''' Converts the sign back to its code, "I" for including and "E" for excluding, matching
        ''' what SetSign accepts.
        ''' </summary>
        Public ReadOnly Property SignValue() As String
            Get
                Select Case Sign
                    Case BExSign.including
                        Return "I"
                    Case BExSign.exlcuding
                        Return "E"
                    Case Else
                        Throw New Exception("Invalid Sign Text")
                End Select

            End Get
        End Property

        ''' <summary>
        ''' Inverse of SetOperator: each enum member maps to the two-letter code that SetOperator
        ''' parses, e.g. Between to "BT". A value outside the enum is written to the trace output
        ''' before the exception is thrown.
        ''' </summary>
        Public ReadOnly Property OperatorValue() As String
            Get
                Select Case [Operator]
                    Case BExOperator.Between
                        Return "BT"
                    Case BExOperator.Equal
                        Return "EQ"
                    Case BExOperator.NotEqual
                        Return "NE"
                    Case BExOperator.Greater
                        Return "GT"
                    Case BExOperator.GreaterOrEqual
                        Return "GE"
                    Case BExOperator.Lower
                        Return "LT"
                    Case BExOperator.LowerOrEqual
                        Return "LE"
                    Case BExOperator.NotBetween
                        Return "NB"
                    Case BExOperator.ContainsPattern
                        Return "CP"
                    Case Else
                        Diagnostics.Trace.WriteLine("Invalid operator  1- " & [Operator])
                        Throw New Exception("InvalidOperatorText")

                End Select
            End Get
        End Property

        ''' <summary>
        ''' A code other than "I" or "E", Nothing included, matches no case and leaves pSign as it
        ''' was, which for a new object is including.
        ''' </summary>
        Private Sub SetSign(ByVal iSign As String)
            Select Case iSign
                Case "I"
                    pSign = BExSign.including
                Case "E"
                    pSign = BExSign.exlcuding
            End Select
        End Sub

        ''' <summary>
        ''' An unknown code matches no case and leaves pOperator as it was, so a new object keeps
        ''' Equal.
        ''' </summary>
        Private Sub SetOperator(ByVal iOperator As String)
            Select Case iOperator
                Case "EQ"
                    pOperator = BExOperator.Equal
                Case "NE"
                    pOperator = BExOperator.NotEqual
                Case "LE"
                    pOperator = BExOperator.LowerOrEqual
                Case "LT"
                    pOperator = BExOperator.Lower
                Case "GE"
                    pOperator = BExOperator.GreaterOrEqual
                Case "GT"
                    pOperator = BExOperator.Greater
                Case "BT"
                    pOperator = BExOperator.Between
                Case "NB"
                    pOperator = BExOperator.NotBetween
                Case "CP"
                    pOperator = BExOperator.ContainsPattern

            End Select
        End Sub

    End Class

End Namespace
