' Wraps one filter row from a BExDeSer_Fac object and exposes its fields, operator and sign
' through typed properties, plus a display string. CreateFromDeSer must run first, because every
' property and GetFilterText reads through pFac. The Operator and Sign properties turn the stored
' codes into enum values; OperatorString and SignString turn those values back into codes.
' GetFilterText builds the readable form of the filter from the same fields.
Imports com.sap.ip.bi.bex.deser
Imports com.sap.ip.bi.bex.om
Public Class BExFilter
    ''' <summary>
    ''' Set only by CreateFromDeSer; until then it is Nothing and every member that reads it fails.
    ''' </summary>
    Private pFac As BExDeSer_Fac
    ''' <summary>
    ''' Text returned by GetFilterText for any operator code it cannot render, which includes "NE"
    ''' and "NB".
    ''' </summary>
    Const cContinue = "..."
    Const cOptEQ = "EQ"
    Const cOptLT = "LT"
    Const cOptLE = "LE"
    Const cOptGT = "GT"
    Const cOptGE = "GE"
    Const cOptBT = "BT"
    Const cSignE = "E"
    ReadOnly Property High As String
        Get
            Return pFac.HIGH
        End Get
    End Property
    ReadOnly Property HighExt As String
        Get
            Return pFac.HIGHEXT
        End Get
    End Property
    ReadOnly Property HighText As String
        Get
            Return pFac.HIGHTXTLG
        End Get
    End Property
    ReadOnly Property Low As String
        Get
            Return pFac.LOW
        End Get
    End Property
    ReadOnly Property LowExt As String
        Get
            Return pFac.LOWEXT
        End Get
    End Property
    ReadOnly Property LowText As String
        Get
            Return pFac.LOWTXTLG
        End Get
    End Property
    ''' <summary>
    ''' Turns the stored OPT code into the enum: the six codes kept as constants, plus "NE" and "NB"
    ''' written inline. Any other code matches no case.
    ''' </summary>
    ReadOnly Property [Operator] As BExFilters.BExOperator
        Get
            Dim myOpt As String
            myOpt = pFac.OPT
            Select Case myOpt
                Case cOptEQ
                    Return BExFilters.BExOperator.Equal
                Case "NE"
                    Return BExFilters.BExOperator.NotEqual
                Case cOptBT
                    Return BExFilters.BExOperator.Between
                Case "NB"
                    Return BExFilters.BExOperator.NotBetween
                Case cOptGE
                    Return BExFilters.BExOperator.GreaterOrEqual
                Case cOptGT
                    Return BExFilters.BExOperator.GreaterThan
                Case cOptLT
                    Return BExFilters.BExOperator.LessThan
                Case cOptLE
                    Return BExFilters.BExOperator.LessOrEqual
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Round-trips through Operator rather than returning pFac.OPT directly. So the result is
    ''' always one of the eight known codes, and an enum value outside those eight throws.
    ''' </summary>
    ReadOnly Property OperatorString As String
        Get
            Select Case [Operator]
                Case BExFilters.BExOperator.Between
                    Return cOptBT
                Case BExFilters.BExOperator.Equal
                    Return cOptEQ
                Case BExFilters.BExOperator.GreaterOrEqual
                    Return cOptGE
                Case BExFilters.BExOperator.GreaterThan
                    Return cOptGT
                Case BExFilters.BExOperator.LessOrEqual
                    Return cOptLE
                Case BExFilters.BExOperator.LessThan
                    Return cOptLT
                Case BExFilters.BExOperator.NotBetween
                    Return "NB"
                Case BExFilters.BExOperator.NotEqual
                    Return "NE"
                Case Else
                    Throw New System.Exception("Invalid Operator: " & [Operator].ToString)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Copies the Low, High, LowExt and HighExt values with Sign and Operator into a select-option
    ''' line. The long texts (LowText and HighText) are not copied.
    ''' </summary>
    ReadOnly Property SelectOptionLine As BExFilters.BExSelectOptionLine
        Get
            Dim mySelectOptionLine As BExFilters.BExSelectOptionLine
            With mySelectOptionLine
                .HighExt = Me.HighExt
                .LowExt = Me.LowExt
                .Low = Me.Low
                .High = Me.High
                .Sign = Me.Sign
                .Operator = Me.Operator
            End With
            Return mySelectOptionLine
        End Get
    End Property
    ''' <summary>
    ''' Only "I" and "E" are mapped; any other SIGN code matches no case.
    ''' </summary>
    ReadOnly Property Sign As BExFilters.BExSign
        Get
            Dim mySign As String
            mySign = pFac.SIGN
            Select Case mySign
                Case "I"
                    Return BExFilters.BExSign.Including
                Case "E"
                    Return BExFilters.BExSign.Excluding
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Like OperatorString, this goes through the enum, so only Including and Excluding yield a
    ''' code and any other value throws.
    ''' </summary>
    ReadOnly Property SignString As String
        Get
            Select Case Sign
                Case BExFilters.BExSign.Excluding
                    Return "E"
                Case BExFilters.BExSign.Including
                    Return "I"
                Case Else
                    Throw New System.Exception("Invalid Sign: " & Sign.ToString)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Stores the reference it is given, so later changes to iFac show through this object's
    ''' properties.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iFac As BExDeSer_Fac)
        pFac = iFac
    End Sub

    Friend ReadOnly Property Factor As BExDeSer_Fac
        Get
            Return pFac
        End Get
    End Property
    ''' <summary>
    ''' iIobjprsnt picks the presentation. "2" or a blank gives the external key only, "0" gives the
    ''' key then the text, "3" gives the text then the key, and any other value gives the text, or
    ''' the key when the text is empty.
    ''' </summary>
    Friend Function GetFilterText(ByVal iIobjprsnt As String) As String
        Dim myText As String
        Dim myOut As String

        Select Case iIobjprsnt
            Case "2", " "
                myText = pFac.LOWEXT
            Case "0"
                myText = pFac.LOWEXT & " " & pFac.LOWTXTLG
            Case "3"
                myText = pFac.LOWTXTLG & " " & pFac.LOWEXT
            Case Else
                If pFac.LOWTXTLG.Length > 0 Then
                    myText = pFac.LOWTXTLG
                Else
                    myText = pFac.LOWEXT
                End If
        End Select
        ' Comparison operators prefix the value, and "BT" builds "low..high". For example, OPT
        ' "GE", presentation "0", LOWEXT "10" and LOWTXTLG "Ten" give ">= 10 Ten".
        Select Case pFac.OPT
            Case cOptEQ
                myOut = myText
            Case cOptLT
                myOut = "< " & myText
            Case cOptLE
                myOut = "<= " & myText
            Case cOptGT
                myOut = "> " & myText
            Case cOptGE
                myOut = ">= " & myText
            Case cOptBT
                myOut = myText
                ' The high bound uses the same presentation rules as the low bound, so both ends
                ' of the range read alike.
                Select Case iIobjprsnt
                    Case "2", " "
                        myText = pFac.HIGHEXT
                    Case "0"
                        myText = pFac.HIGHEXT & " " & pFac.HIGHTXTLG
                    Case "3"
                        myText = pFac.HIGHTXTLG & " " & pFac.HIGHEXT
                    Case Else
                        If pFac.HIGHTXTLG.Length > 0 Then
                            myText = pFac.HIGHTXTLG
                        Else
                            myText = pFac.HIGHEXT
                        End If
                End Select
                myOut = myOut & ".." & myText
            Case Else
                myOut = cContinue
        End Select
        ' An excluding row is wrapped in reversed brackets. For example, SIGN "E", OPT "BT",
        ' presentation "2", LOWEXT "100" and HIGHEXT "200" give "]100..200[".
        If pFac.SIGN = cSignE Then
            myOut = "]" & myOut & "["
        End If
        Return myOut
    End Function

End Class
