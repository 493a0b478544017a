' Stand-in for the outside Communication assembly (the RFC connection to the back-end server),
' which cannot be had here. It keeps one logon to the stand-in back-end server of this folder
' (BackendStandIn.BackendServer) and hands every call on to it. Only the members the library
' calls exist, plus LogOn, which the host calls.

Namespace com.sap.bi.et.Communication

    Public Class BExCommunicationEventArgs
        Inherits EventArgs

        Private pConnected As Boolean

        Public Sub New(ByVal iConnected As Boolean)
            pConnected = iConnected
        End Sub

        Public ReadOnly Property Connected() As Boolean
            Get
                Return pConnected
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An RFC call failed, or was made while not logged on.
    ''' </summary>
    Public Class BExRfcException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub

        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub
    End Class

    ''' <summary>
    ''' The server aborted a call while running it.
    ''' </summary>
    Public Class BExRfcRuntimeException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    ''' <summary>
    ''' The open connection: the server's version, its custom properties and the bytes sent.
    ''' </summary>
    Public Class BExConnection

        Private pServer As BackendStandIn.BackendServer
        Private pBytes As Integer

        Friend Sub New(ByVal iServer As BackendStandIn.BackendServer)
            pServer = iServer
        End Sub

        ''' <summary>
        ''' The stand-in server at the other end, for a look at what it received.
        ''' </summary>
        Public ReadOnly Property Server() As BackendStandIn.BackendServer
            Get
                Return pServer
            End Get
        End Property

        Public ReadOnly Property ServerVersion() As String
            Get
                Return pServer.ServerVersion
            End Get
        End Property

        ''' <summary>
        ''' Characters sent and received over this connection so far.
        ''' </summary>
        Public ReadOnly Property BytesTransferred() As Integer
            Get
                Return pBytes
            End Get
        End Property

        Public ReadOnly Property B4HanaMode() As Integer
            Get
                Dim lMode As Integer
                Int32.TryParse(pServer.CustomProperty("B4HANA_MODE"), lMode)
                Return lMode
            End Get
        End Property

        ''' <summary>
        ''' True when the server's version is at least iLeastVersion ("70011/0006": release,
        ''' then support package).
        ''' </summary>
        Public Function CheckServerVersion(ByVal iLeastVersion As String) As Boolean
            Return String.CompareOrdinal(ServerVersion, iLeastVersion) >= 0
        End Function

        Public Function CustomPropertyGet(ByVal iName As String) As String
            Return pServer.CustomProperty(iName)
        End Function

        Friend Sub AddBytes(ByVal iCount As Integer)
            pBytes += iCount
        End Sub
    End Class

    Public Class CommunicationFactory

        Private Shared psConnection As BExConnection
        Private Shared psRsrXlsRfc As RsrXlsRfcProxy
        Private Shared psRzx0 As Rzx0Proxy

        Public Shared Event MainConnectionChanged(ByVal iArgs As BExCommunicationEventArgs)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Logs on to the back-end server. The stand-in server reads its data from the file
        ''' named by the setting BackendDataFile (application settings, else the environment
        ''' variable of that name), or from the data file that ships with it.
        ''' </summary>
        Public Shared Sub LogOn(ByVal iUser As String, ByVal iPassword As String)
            If Connected Then
                LogOff()
            End If
            Dim lFile As String = System.Configuration.ConfigurationManager.AppSettings("BackendDataFile")
            If String.IsNullOrEmpty(lFile) Then
                lFile = Environment.GetEnvironmentVariable("BackendDataFile")
            End If
            Dim lServer As BackendStandIn.BackendServer
            Try
                lServer = BackendStandIn.BackendServer.Open(lFile, iUser, iPassword)
            Catch ex As BackendStandIn.BackendException
                Throw New BExRfcException(ex.Message, ex)
            End Try
            psConnection = New BExConnection(lServer)
            psRsrXlsRfc = New RsrXlsRfcProxy()
            psRzx0 = New Rzx0Proxy()
            RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs(True))
        End Sub

        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Return psConnection IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Ends the session on the server; the server forgets its state.
        ''' </summary>
        Public Shared Sub LogOff()
            If psConnection Is Nothing Then
                Return
            End If
            psConnection.Server.Close()
            psConnection = Nothing
            RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs(False))
        End Sub

        ''' <summary>
        ''' Nothing while not logged on.
        ''' </summary>
        Public Shared ReadOnly Property SAPConnection() As BExConnection
            Get
                Return psConnection
            End Get
        End Property

        Public Shared ReadOnly Property RSR_XLS_RFC() As RsrXlsRfcProxy
            Get
                If psRsrXlsRfc Is Nothing Then
                    psRsrXlsRfc = New RsrXlsRfcProxy()
                End If
                Return psRsrXlsRfc
            End Get
        End Property

        Public Shared ReadOnly Property RZX0() As Rzx0Proxy
            Get
                If psRzx0 Is Nothing Then
                    psRzx0 = New Rzx0Proxy()
                End If
                Return psRzx0
            End Get
        End Property

        ''' <summary>
        ''' The server of the open connection; a call while not logged on fails as a real
        ''' connector's does.
        ''' </summary>
        Friend Shared Function Server() As BackendStandIn.BackendServer
            If psConnection Is Nothing Then
                Throw New BExRfcException("Not logged on to the back-end server")
            End If
            Return psConnection.Server
        End Function

        Friend Shared Sub CountBytes(ByVal iCount As Integer)
            If psConnection IsNot Nothing Then
                psConnection.AddBytes(iCount)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Texts of the server's text pool.
    ''' </summary>
    Public Class BExTextPool

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The server's text for the group and key when it has one, else iDefaultText; the
        ''' arguments replace the placeholders &amp;1 to &amp;4, or in a text without them each plain
        ''' &amp; in order.
        ''' </summary>
        Public Shared Function BWTextReport(ByVal iTextGroup As String, ByVal iKey As String, ByVal iDefaultText As String, ByVal ParamArray iArgs As String()) As String
            Dim lText As String = Nothing
            If CommunicationFactory.Connected Then
                lText = CommunicationFactory.SAPConnection.Server.TextPoolEntry(iTextGroup, iKey)
            End If
            If lText Is Nothing Then
                lText = iDefaultText
            End If
            Return FillIn(lText, iArgs)
        End Function

        ''' <summary>
        ''' The long text the server holds for the message, with its variables filled in, else
        ''' the short text.
        ''' </summary>
        Public Shared Function BWMessageLongText(ByVal iMsgId As String, ByVal iMsgNo As String, ByVal iText As String, ByVal iMsgV As String()) As String
            Dim lText As String = Nothing
            If CommunicationFactory.Connected Then
                lText = CommunicationFactory.SAPConnection.Server.MessageLongText(iMsgId, iMsgNo)
            End If
            If lText Is Nothing Then
                Return iText
            End If
            Return FillIn(lText, iMsgV)
        End Function

        Private Shared Function FillIn(ByVal iText As String, ByVal iArgs As String()) As String
            If iText Is Nothing OrElse iArgs Is Nothing Then
                Return iText
            End If
            Dim lText As String = iText
            If RegularExpressions.Regex.IsMatch(lText, "&[1-4]") Then
                For i As Integer = 0 To Math.Min(iArgs.Length, 4) - 1
                    lText = lText.Replace("&" & (i + 1).ToString(), If(iArgs(i), ""))
                Next
                Return lText
            End If
            For Each lArg As String In iArgs
                Dim lPos As Integer = lText.IndexOf("&"c)
                If lPos < 0 Then
                    Exit For
                End If
                lText = lText.Substring(0, lPos) & If(lArg, "") & lText.Substring(lPos + 1)
            Next
            Return lText
        End Function
    End Class

End Namespace
