' The host's part, on the console: logs on to the stand-in server, creates the application with
' its variable screen and a text item, sets a data provider on the query named on the command
' line, synchronizes, renders and prints the application's messages.
Public Module Program

    ''' <summary>
    ''' Returns 1 when the connection to the server was lost, else 0.
    ''' </summary>
    Public Function Main(ByVal iArgs As String()) As Integer
        BExApiSession.OriginalCultureInfo = CultureInfo.CurrentCulture
        BExApiSession.SpecialCultureInfo = CultureInfo.InvariantCulture
        Try
            CommunicationFactory.LogOn("ANALYST", "secret")
            Dim lApp As New ConsoleApplication
            lApp.DisplayObject = New ConsoleDisplay
            Dim lParameter As New BExParameter
            lParameter.Add("CMD", "SET_DATA_PROVIDER")
            lParameter.Add("DATA_PROVIDER", "DP_1")
            lParameter.Add("QUERY", iArgs(0))
            lApp.Process(lParameter)
            lParameter = New BExParameter
            lParameter.Add("CMD", "SET_ITEM")
            lParameter.Add("ITEM_NAME", "GRID_1")
            lParameter.Add("RENDER_CLASS", GetType(TextGridItem).FullName)
            lParameter.Add("DATA_PROVIDER", "DP_1")
            lApp.Process(lParameter)
            lApp.Synchronize = True
            lApp.Render()
            For Each lMessage As BExMessage In lApp.Messages
                Console.WriteLine(lMessage.MsgTy.ToString() & ": " & lMessage.Text)
            Next
            Return 0
        Catch ex As BExApplication.BExConnectionLostException
            Console.Error.WriteLine("Connection lost: " & ex.Message)
            Return 1
        End Try
    End Function

End Module

''' <summary>
''' The application as this host needs it: items are looked up in this assembly, and a jump only
''' says where it would go.
''' </summary>
Public Class ConsoleApplication
    Inherits BExApplication

    Public Overrides ReadOnly Property ExecutingAssembly() As Assembly
        Get
            Return GetType(ConsoleApplication).Assembly
        End Get
    End Property

    Public Overrides Sub Jump(ByVal iRecieverType As BExReciever.BExType, ByVal iReciverContext As BExDeSer_RriContext)
        Console.WriteLine("Jump to " & iRecieverType.ToString() & " " & iReciverContext.COMPID & iReciverContext.URL)
    End Sub

End Class

''' <summary>
''' The variable screen: shows each variable with its value and reads a new value per line (an
''' empty line keeps the value); the values are then checked and submitted. End of input, or a
''' check that fails, cancels the screen.
''' </summary>
Public Class ConsoleDisplay
    Implements IBExDisplay

    Public Function ShowVariableScreen(ByVal iVariables As BExVariables) As Boolean Implements IBExDisplay.ShowVariableScreen
        For Each lVariable As BExVariable In iVariables.Cast(Of BExVariable)().OrderBy(Function(v) v.Rank)
            If lVariable.Personalized <> BExVariable.VariablePersonalization.NotPersonalized AndAlso _
               Not iVariables.Application.Properties.ShowPersVariables Then Continue For
            Console.WriteLine(lVariable.Text & If(lVariable.EntryType = BExVariable.VariableEntryType.OptionalEntry, "", " (mandatory)") & _
                              ": " & lVariable.GetValueAsText(iVariables.PresentationMode))
            Dim lLine As String = Console.ReadLine()
            If lLine Is Nothing Then
                iVariables.VarScreenCancelledInRoundTrip = True
                Return False
            End If
            If lLine.Trim() <> "" Then
                lVariable.VariableValues.RemoveAll()
                lVariable.VariableValues.AddValue(New BExValues.VariableValue With {.VarID = lVariable.Name, .VarHandle = lVariable.Handle, _
                    .LowInt = lLine.Trim(), .VarLowExt = lLine.Trim(), .VarLowText = lLine.Trim(), .Sign = "I", .Operator = "EQ"})
            End If
        Next
        If Not iVariables.CheckVariables() Then
            iVariables.VarScreenCancelledInRoundTrip = True
            Return False
        End If
        iVariables.SubmitVariables()
        Return True
    End Function

End Class

''' <summary>
''' An item that renders its data provider's result grid as text lines, cells joined by " | ".
''' </summary>
Public Class TextGridItem
    Inherits BExItem

    Protected Overrides Sub OnRender(Optional ByVal iForceRendering As Boolean = False)
        If DataProvider Is Nothing OrElse DataProvider.Result Is Nothing Then Return
        Dim lGrid As BExGrid = DataProvider.Result.Grid
        For y As Integer = 0 To lGrid.Rows - 1
            Dim lCells As New List(Of String)
            For x As Integer = 0 To lGrid.Columns - 1
                lCells.Add(Convert.ToString(lGrid.Data(x, y), CultureInfo.InvariantCulture))
            Next
            Console.WriteLine(String.Join(" | ", lCells))
        Next
    End Sub

    Protected Overrides Sub OnRenderClearOldRange()
    End Sub

    Protected Overrides Sub OnDelete()
    End Sub

    Protected Overrides Sub OnDispose()
    End Sub

End Class
