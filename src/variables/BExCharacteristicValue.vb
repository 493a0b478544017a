' Holds one side, low or high, of a characteristic selection value as an external key, an internal
' key and a text, and converts it to and from the VariableValue record and to display strings.
' Constructors fill the three strings either from a deserialized value, picking its LOW or HIGH
' fields, or from a VariableValue, which supplies only the low fields. Sign and operator are set
' by the BExValue base constructor. The interval and select-option classes build one instance per
' side and combine their output.
Option Strict On
Imports BExOpenSaveServices.BExTelegram
Imports com.sap.bi.compression
Imports com.sap.bi.et.selector.api

Namespace variables

    Public Class BExCharacteristicValue : Inherits BExValue
        Private pExternal As String
        Private pInternal As String
        Private pText As String
        Private pParent As BExVariable

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' When iLowHigh is neither Low nor High, no case matches and all three strings stay
        ''' Nothing.
        ''' </summary>
        Friend Sub New(ByVal iValue As BExDeSer_Value, Optional ByVal iLowHigh As BExValues.BExOptions = BExValues.BExOptions.Low)
            MyBase.New(iValue)
            Select Case iLowHigh
                Case BExValues.BExOptions.Low
                    pExternal = iValue.LOW_EXT
                    pInternal = iValue.LOW
                    pText = iValue.LOWTXT
                Case BExValues.BExOptions.High
                    pExternal = iValue.HIGH_EXT
                    pInternal = iValue.HIGH
                    pText = iValue.HIGHTXT
            End Select
        End Sub


        ''' <summary>
        ''' Reads only the low fields of the record, so a high-side value has to be built through
        ''' the deserialized-value constructor.
        ''' </summary>
        Friend Sub New(ByVal iValue As BExValues.VariableValue)
            MyBase.New(iValue)

            pInternal = iValue.LowInt
            pExternal = iValue.VarLowExt
            pText = iValue.VarLowText
        End Sub

        Public ReadOnly Property External As String
            Get
                Return pExternal
            End Get
        End Property
        Public ReadOnly Property Internal As String
            Get
                Return pInternal
            End Get
        End Property

        Public ReadOnly Property ShortText As String
            Get
                Return pText
            End Get
        End Property

        Public ReadOnly Property LongText As String
            Get
                Return pText
            End Get
        End Property

        Public ReadOnly Property MediumText As String
            Get
                Return pText
            End Get
        End Property

        ''' <summary>
        ''' Always writes into the low fields, even for an instance built from the high side; the
        ''' interval and select-option classes read External, Internal and ShortText instead.
        ''' </summary>
        Public Overrides Function GetValue() As BExValues.VariableValue
            Dim lValue As New BExValues.VariableValue With {
                .LowInt = pInternal,
                .VarLowExt = pExternal,
                .VarLowText = pText,
                .Operator = OperatorValue,
                .Sign = SignValue
                }

            Return lValue
        End Function

        Public Overrides Sub SetValue(ByVal iValue As BExValues.VariableValue)
            pInternal = iValue.LowInt
            pExternal = iValue.VarLowExt
            pText = iValue.VarLowText
        End Sub




        ''' <summary>
        ''' Text falls back to the external key when no text is stored. For example, key "1000" with
        ''' text "Plant A" gives "[1000] Plant A" for KeyAndText and "Plant A [1000]" for
        ''' TextAndKey. A key of a single space drops the brackets and returns only the text form.
        ''' </summary>
        Public Overrides Function GetAsText(ByRef iPresentationMode As SELTPresentation) As String
            Select Case iPresentationMode
                Case SELTPresentation.Key
                    Return pExternal
                Case SELTPresentation.Text
                    If pText = "" Then
                        Return pExternal
                    Else
                        Return pText
                    End If
                Case SELTPresentation.KeyAndText
                    GetAsText = "[" & pExternal & "] " & GetAsText(SELTPresentation.Text)
                    If String.Equals(pExternal, " ") Then GetAsText = GetAsText(SELTPresentation.Text)
                Case SELTPresentation.TextAndKey
                    GetAsText = GetAsText(SELTPresentation.Text) & " [" & pExternal & "]"
                    If String.Equals(pExternal, " ") Then GetAsText = GetAsText(SELTPresentation.Text)
                Case Else
                    Return GetAsText(SELTPresentation.Text)
            End Select
        End Function
    End Class


    Public Class BExCharacteristicValueVariable : Inherits variables.BExVariable

    End Class

End Namespace
