' The stand-in back-end server's variable commands: PROCESS_VARIABLES and APPLICATION=VARIANTS.
Imports System.Collections.Generic

Namespace BackendStandIn

    Partial Public Class BackendServer

        Private Sub HandleVariables(ByVal iCall As ServerCall)
            If iCall.Request("APPLICATION") = "VARIANTS" AndAlso iCall.Command = "GET_DEFAULT_VARIANT" Then
                ' No default variant is kept yet.
                iCall.Output = ""
                iCall.Handled = True
            End If
        End Sub

    End Class

End Namespace
