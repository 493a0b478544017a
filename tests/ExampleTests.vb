''' <summary>
''' The example host program, run in process with its standard input and output redirected.
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub ExampleAsksForTheVariableAndRendersTheRestrictedGrid()
        ' Saved so the Finally restores them and later tests do not read from or write into these
        ' redirected streams.
        Dim lIn As TextReader = Console.In
        Dim lOut As TextWriter = Console.Out
        Dim lOutput As New StringWriter
        Dim lExitCode As Integer
        ' Cleared so the program does not pick up this variable from the test environment.
        Environment.SetEnvironmentVariable("BackendDataFile", Nothing)
        ' One line answers the mandatory variable prompt.
        Console.SetIn(New StringReader("2024" & vbLf))
        Console.SetOut(lOutput)
        Try
            lExitCode = Example.Program.Main(New String() {"SALES_BY_YEAR"})
        Finally
            Console.SetIn(lIn)
            Console.SetOut(lOut)
        End Try

        Assert.Equal(0, lExitCode)
        ' Each row shows a product's text and its 2024 revenue and quantity. The overall row is
        ' filtered by year alone.
        Dim lLine As Func(Of String, String, String) = Function(iText, iProduct) String.Format("{0} | {1} | {2}", iText, _
            FactSum("0REVENUE", "0CALYEAR=2024", iProduct), FactSum("0QUANTITY", "0CALYEAR=2024", iProduct))
        Assert.Equal(New String() {"Calendar Year (mandatory): ", "Product | Revenue | Quantity", lLine("Bicycle", "0PRODUCT=BIKE"), _
                                   lLine("Gloves", "0PRODUCT=GLOVES"), lLine("Helmet", "0PRODUCT=HELMET"), lLine("Overall Result", "0CALYEAR=2024")}, _
                     lOutput.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

End Class
