Imports com.sap.bi.et.Communication
Imports System.Runtime.InteropServices

''' <summary>
''' This class represents one message.
''' </summary>
''' <remarks></remarks>
Public Class BExMessage
    Private pMessage As BExDeSer_Message
    Private pLongText As String
    Private pMessages As BExMessages

    ''' <summary>
    ''' BExIDs to be used for messageinfo
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExId
        ''' <remarks></remarks>
        FE
    End Enum

    ''' <summary>
    ''' Types of messages
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MessageType
        ''' <summary>
        ''' The order of these values is the order of severity. WorstMessageType compares them as
        ''' numbers, so reordering them changes which message counts as worst.
        ''' </summary>
        Success
        Information
        Warning
        [Error]
        Abort
        XMessage
    End Enum

    ''' <summary>
    ''' Fills this message from server data. A message without a type is ignored and leaves this
    ''' object empty. An abort or X message also logs off the main connection if it is connected.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iMessage As BExDeSer_Message)
        If iMessage.MSGTY Is Nothing Then Exit Sub
        pMessage = iMessage
        ' MsgTy reads pMessage, so the assignment above must come first.
        If MsgTy = MessageType.Abort Or MsgTy = MessageType.XMessage Then
            If CommunicationFactory.Connected Then
                CommunicationFactory.LogOff()
            End If
        End If

    End Sub

    ''' <summary>
    ''' give cal for message
    ''' </summary>
    ''' <param name="iMsgType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function MessageTypeToString(ByVal iMsgType As BExMessage.MessageType) As String
        ' Any value not listed here is reported as "X".
        Select Case iMsgType
            Case MessageType.Abort
                Return "A"
            Case MessageType.Error
                Return "E"
            Case MessageType.Information
                Return "I"
            Case MessageType.Success
                Return "S"
            Case MessageType.Warning
                Return "W"
            Case MessageType.XMessage
                Return "X"
        End Select
        Return "X"
    End Function

    ''' <summary>
    ''' glives enum for messagetype
    ''' </summary>
    ''' <param name="iMsgType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function MessageTypeToEnum(ByVal iMsgType As String) As BExMessage.MessageType
        ' A letter not listed here, including Nothing, becomes Information.
        Select Case iMsgType
            Case "A"
                Return MessageType.Abort
            Case "E"
                Return MessageType.Error
            Case "I"
                Return MessageType.Information
            Case "S"
                Return MessageType.Success
            Case "W"
                Return MessageType.Warning
            Case "X"
                Return MessageType.XMessage
        End Select
        Return MessageType.Information
    End Function

    ''' <summary>
    ''' Gets the text of the messsage.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Text() As String
        Get
            Return pMessage.TEXT
        End Get
    End Property
    ''' <summary>
    ''' GEts the location of the message.Z
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>

    Public ReadOnly Property Zeile() As String
        Get
            Return pMessage.ZEILE
        End Get
    End Property

    ''' <summary>
    ''' Gets the type of the messag.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MsgTy() As MessageType
        Get
            Return MessageTypeToEnum(pMessage.MSGTY)
        End Get
    End Property

    ''' <summary>
    ''' Gets the Id for the messagae.
    ''' </summary>
    ''' <seealso cref="BExMessage.BExId"/>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Arbgb() As String
        Get
            Return pMessage.ARBGB
        End Get
    End Property

    ''' <summary>
    ''' Gets the textnr of the message.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property TextNR() As String
        Get
            Return pMessage.TXTNR
        End Get
    End Property

    ''' <summary>
    ''' Gets the message variable 1 of the message .
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MSGV1() As String
        Get
            Return pMessage.MSGV1
        End Get
    End Property
    ''' <summary>
    ''' Gets the message variable 2 of the message .
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MSGV2() As String
        Get
            Return pMessage.MSGV2
        End Get
    End Property
    ''' <summary>
    ''' Gets the message variable 3 of the message .
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MSGV3() As String
        Get
            Return pMessage.MSGV3
        End Get
    End Property

    ''' <summary>
    ''' Gets the message variable 4 of the message .
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MSGV4() As String
        Get
            Return pMessage.MSGV4
        End Get
    End Property

    ''' <summary>
    ''' Creates a message object.
    ''' </summary>
    ''' <param name="iMessages"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal iMessages As BExMessages)

        pMessages = iMessages

    End Sub

    ''' <summary>
    ''' Gets the long text of the message.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLongText() As String
        ' The long text is fetched from the server only while the cached text is empty. An empty
        ' server answer is therefore requested again on the next call. A collection without an
        ' application asks the server directly.
        Dim lResultXML As String = ""
        Dim lParams As BExParameter
        Dim lResult As Byte() = New Byte(1) {}
        Dim lDOM As New System.Xml.XmlDocument
        Dim lList As System.Xml.XmlNodeList
        Dim lList2 As System.Xml.XmlNodeList
        Dim lNode As System.Xml.XmlNode
        Dim lNode2 As System.Xml.XmlNode

        If pLongText = "" Then
            lParams = New BExParameter
            lParams.Add("APPLICATION", 0, "GET_MESSAGE_INFO")
            lParams.Add("MSGID", 0, Arbgb)
            lParams.Add("MSGNO", 0, TextNR)
            lParams.Add("MSGV1", 0, MSGV1)
            lParams.Add("MSGV2", 0, MSGV2)
            lParams.Add("MSGV3", 0, MSGV3)
            lParams.Add("MSGV4", 0, MSGV4)

            If pMessages.Application Is Nothing Then
                BExApplication.BExConnectionLostException.BackendCall(lParams.ToString, lResultXML, lResult)
            Else
                pMessages.Application.BackendCall(lParams.ToString, lResultXML, lResult, True)
            End If
            If lResultXML <> "" Then
                lDOM.LoadXml(lResultXML)
                ' Joins the inner text of every child of every "item" element in document order,
                ' without separators.
                lList = lDOM.GetElementsByTagName("item")
                For Each lNode In lList
                    lList2 = lNode.ChildNodes

                    For Each lNode2 In lList2
                        pLongText &= lNode2.InnerText
                    Next
                Next
            End If
        End If
        Return pLongText
    End Function

End Class

''' <summary>
''' This class represents a collection of @link(BExMessage) instances.
''' </summary>
''' <remarks></remarks>
<ProgId("bexAPI.bexMessages")> _
Public Class BExMessages
    Implements IEnumerable

    ''' <summary>
    ''' pMessages holds server and .NET messages and pRenderMessages holds messages added while
    ''' rendering. Count and enumeration include both lists.
    ''' </summary>
    Private pDataChanged As Boolean = False
    Private WithEvents pMessages As IList = New ArrayList
    Private pRenderMessages As IList = New ArrayList
    Private pApplication As BExApplication
    ''' <summary>
    ''' Once Displayed is True, the next server or .NET message clears pMessages before it is added,
    ''' so shown messages are replaced rather than stacked. Render messages are never cleared this
    ''' way.
    ''' </summary>
    Private pDisplayed As Boolean

    ''' <summary>
    ''' fired when data changed
    ''' </summary>
    ''' <remarks></remarks>
    Delegate Sub DataChangedEventHandler()
    Public Event DataChanged As DataChangedEventHandler

    ''' <summary>
    ''' fired when messages changed
    ''' </summary>
    ''' <remarks></remarks>
    Delegate Sub MessagesChangedEventHandler()
    Public Event MessagesChanged As MessagesChangedEventHandler

    ''' <summary>
    ''' Nothing or an empty table returns before anything happens, so the current messages and the
    ''' Displayed flag stay as they are.
    ''' </summary>
    Friend Sub AddBicsMessages(ByVal itMessage As Communication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE)
        Dim lMessage As BExMessage
        Dim lMessageDes As New BExDeSer_Message
        Dim lMsg_Ori As Communication.RSR_XLS_RFC.BICS_PROV_MESSAGE

        If (itMessage Is Nothing) OrElse (itMessage.Count = 0) Then Exit Sub
        If Me.Displayed Then
            pMessages.Clear()
        End If


        ' Passes each message's ID, number, text and variables to the text pool, but only while
        ' connected. This happens before the message objects are built.
        If CommunicationFactory.Connected Then
            For Each lMsg_Ori In itMessage
                Communication.BExTextPool.BWMessageLongText(lMsg_Ori.Msgid, lMsg_Ori.Msgno, lMsg_Ori.Text, New String() {lMsg_Ori.Msgv1, lMsg_Ori.Msgv2, lMsg_Ori.Msgv3, lMsg_Ori.Msgv4})
            Next
        End If

        ' lMessageDes is created once above and its fields are overwritten for every entry.
        ' Entries without a type are skipped.
        For Each lMsg_Ori In itMessage
            If lMsg_Ori.Msgty Is Nothing Then Continue For
            lMessage = New BExMessage(Me)
            lMessageDes.ARBGB = lMsg_Ori.Msgid
            lMessageDes.TXTNR = lMsg_Ori.Msgno
            lMessageDes.MSGTY = lMsg_Ori.Msgty
            lMessageDes.MSGV1 = lMsg_Ori.Msgv1
            lMessageDes.MSGV2 = lMsg_Ori.Msgv2
            lMessageDes.MSGV3 = lMsg_Ori.Msgv3
            lMessageDes.MSGV4 = lMsg_Ori.Msgv4
            lMessageDes.TEXT = lMsg_Ori.Text
            ' An abort or X message logs off here, so later entries in the same table are added
            ' after the connection is closed.
            lMessage.CreateFromDeSer(lMessageDes)
            pMessages.Add(lMessage)
            ' Stops in the debugger on abort messages, and only when a debugger is attached.
            If Debugger.IsAttached Then
                If lMsg_Ori.Msgty = "A" Then
                    Debugger.Break()
                End If
            End If

        Next
        Me.pDisplayed = False
    End Sub

    ''' <summary>
    ''' Adds a Messages for accessing the backend when last opperation has been faild. To be used in APPLContext.vb
    ''' </summary>
    ''' <param name="iText">Text of the Message</param>
    ''' <param name="iMsgTy">Type of the Message</param>
    ''' <param name="iLocation">Location, e.g. function causing the error.
    ''' </param>
    ''' <param name="iMessageNr">Number of (SAP-)Message</param>
    ''' <param name="iMessageClass">Class of (SAP-)Message (typically we choose "BEX_MSG")</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub AddNetMessage(ByVal iText As String, ByVal iMsgTy As BExMessage.MessageType, ByVal iLocation As String, Optional ByVal iMessageNr As String = "", Optional ByVal iMessageClass As String = "", Optional ByVal iHasLongText As Boolean = False, Optional ByVal iMsgv1 As String = "", Optional ByVal iMsgv2 As String = "", Optional ByVal iMsgv3 As String = "", Optional ByVal iMsgv4 As String = "")

        ' A .NET message. Its type is stored as its one-letter code and the location goes into
        ' Zeile.
        Dim lMessageDes As New BExDeSer_Message
        ' The clear runs before the duplicate check, so a message dropped as a duplicate still
        ' empties pMessages when Displayed is set.
        If Me.Displayed Then
            pMessages.Clear()
        End If
        Dim lMessage As New BExMessage(Me)
        If iHasLongText Then
            lMessageDes.HASLONGTEXT = "X"
        End If
        If iMessageClass <> "" Then
            lMessageDes.ARBGB = iMessageClass
        End If
        If iMessageNr <> "" Then
            lMessageDes.TXTNR = iMessageNr
        End If


        lMessageDes.TEXT = iText
        lMessageDes.MSGTY = BExMessage.MessageTypeToString(iMsgTy)
        lMessageDes.ZEILE = iLocation
        lMessageDes.MSGV1 = iMsgv1
        lMessageDes.MSGV2 = iMsgv2
        lMessageDes.MSGV3 = iMsgv3
        lMessageDes.MSGV4 = iMsgv4

        ' This runs before the duplicate check, so an abort or X message logs off even when it is
        ' then dropped.
        lMessage.CreateFromDeSer(lMessageDes)
        ' A message is dropped only if its text equals a render message's text. Repeated texts in
        ' pMessages are kept.
        For Each lMess As BExMessage In pRenderMessages
            If lMess.Text = iText Then
                Exit Sub
            End If
        Next
        pMessages.Add(lMessage)
        Me.Displayed = False
    End Sub

    ''' <summary>
    ''' MainConnectionChanged is reached through the class name, so the handler holds this instance
    ''' until onDispose removes it. The same holds for every constructor.
    ''' </summary>
    Friend Sub New(ByVal iApplication As BExApplication)

        pApplication = iApplication
        AddHandler CommunicationFactory.MainConnectionChanged, AddressOf ConnectionLost


    End Sub

    ''' <summary>
    ''' Creates a Messages Object.
    ''' </summary>
    ''' <remarks>
    ''' pApplication may be Nothing at call
    ''' </remarks>
    Friend Sub New()
        AddHandler CommunicationFactory.MainConnectionChanged, AddressOf ConnectionLost


    End Sub

    ''' <summary>
    ''' Creates a Messages object wit bics entries.
    ''' </summary>
    ''' <param name="itMessages"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal itMessages As Communication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE)
        ' Messages are added before the connection handler is attached. The application is Nothing
        ' for objects built here.
        AddBicsMessages(itMessages)
        AddHandler CommunicationFactory.MainConnectionChanged, AddressOf ConnectionLost


    End Sub

    ''' <summary>
    ''' Creates a Messages object.
    ''' </summary>
    ''' <param name="iMessages"></param>
    ''' <remarks></remarks>
    Public Sub CreateFromDeSer(ByVal iMessages() As BExDeSer_Message)
        ' Nothing is accepted and adds no messages, but it still clears shown messages and marks
        ' the data as changed. Entries without a type are skipped.
        Dim lDeSer As BExDeSer_Message
        Dim lMessage As BExMessage

        If Me.Displayed Then
            pMessages.Clear()
        End If

        If Not iMessages Is Nothing Then
            For Each lDeSer In iMessages
                If Not lDeSer.MSGTY Is Nothing Then
                    lMessage = New BExMessage(Me)
                    lMessage.CreateFromDeSer(lDeSer)
                    pMessages.Add(lMessage)
                End If
            Next

        End If
        pDataChanged = True
        Me.pDisplayed = False
    End Sub

    Friend Sub Destroy()



    End Sub
    ''' <summary>
    ''' No user should call this function.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Returns an enumerator over a copy: server messages first, then render messages. The
        ' lists can therefore change while the result is iterated.
        Dim lCol As New ArrayList
        Dim lMsg As BExMessage

        For Each lMsg In pMessages
            lCol.Add(lMsg)
        Next
        For Each lMsg In pRenderMessages
            lCol.Add(lMsg)
        Next
        Return lCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Adds a  Messages during rendering. To be used in APPLContext.vb
    ''' </summary>
    ''' <param name="iText">Text of the Message</param>
    ''' <param name="iMsgTy">Type of the Message</param>
    ''' <param name="iLocation">Location, e.g. function causing the error.
    ''' </param>
    ''' <param name="iMessageNr">Number of (SAP-)Message</param>
    ''' <param name="iMessageClass">Class of (SAP-)Message (typically we choose "BEX_MSG")</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub AddRenderMessage(ByVal iText As String, ByVal iMsgTy As BExMessage.MessageType, ByVal iLocation As String, Optional ByVal iMessageNr As String = "", Optional ByVal iMessageClass As String = "", Optional ByVal iHasLongText As Boolean = False, Optional ByVal iMsgv1 As String = "", Optional ByVal iMsgv2 As String = "", Optional ByVal iMsgv3 As String = "", Optional ByVal iMsgv4 As String = "")
        ' Unlike AddNetMessage, this never clears on Displayed and does not reset it.
        Dim lMessageDes As New BExDeSer_Message
        Dim lMessage As New BExMessage(Me)


        If iHasLongText Then
            lMessageDes.HASLONGTEXT = "X"
        End If
        If iMessageClass <> "" Then
            lMessageDes.ARBGB = iMessageClass
        End If
        If iMessageNr <> "" Then
            lMessageDes.TXTNR = iMessageNr
        End If


        lMessageDes.TEXT = iText
        lMessageDes.MSGTY = BExMessage.MessageTypeToString(iMsgTy)
        lMessageDes.ZEILE = iLocation
        lMessageDes.MSGV1 = iMsgv1
        lMessageDes.MSGV2 = iMsgv2
        lMessageDes.MSGV3 = iMsgv3
        lMessageDes.MSGV4 = iMsgv4

        lMessage.CreateFromDeSer(lMessageDes)
        ' Messages with a text already present among render messages are dropped.
        For Each lMess As BExMessage In pRenderMessages
            If lMess.Text = iText Then
                Exit Sub
            End If
        Next
        pRenderMessages.Add(lMessage)
    End Sub

    ''' <summary>
    ''' Clear all Messages
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearAll()
        pMessages.Clear()
        pRenderMessages.Clear()
    End Sub

    ''' <summary>
    ''' Clear Backend Messages
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearMessages()
        pMessages.Clear()
    End Sub

    ''' <summary>
    ''' Clear all .Net  Messages
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearRenderMessages()
        pRenderMessages.Clear()
    End Sub

    ''' <summary>
    ''' Marks the data as changed only when the connection is lost, not when it is established.
    ''' </summary>
    Private Sub ConnectionLost(ByVal iArgs As Communication.BExCommunicationEventArgs)
        If Not CommunicationFactory.Connected Then
            pDataChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the associate application object.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property Application() As BExApplication
        Get
            Return pApplication
        End Get
    End Property

    ''' <summary>
    ''' Gets and sets if the windows was opened for the first time
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Displayed() As Boolean
        Get
            Return pDisplayed
        End Get
        Set(ByVal Value As Boolean)
            pDisplayed = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the type of the most severe message in the collection. This is needed to decide whether it is safe to work oofline.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property WorstMessageType() As BExMessage.MessageType
        Get
            Dim lMsg As BExMessage
            Dim lMsgTy As BExMessage.MessageType = BExMessage.MessageType.Success

            ' Iterates both lists through GetEnumerator. An empty collection reports Success.
            For Each lMsg In Me
                If lMsg.MsgTy > lMsgTy Then
                    lMsgTy = lMsg.MsgTy
                End If
            Next

            Return lMsgTy
        End Get
    End Property

    ''' <summary>
    ''' Gets the message with the given index reduced by one (0 based index, ist cal Item(0) for first item).
    ''' </summary>
    ''' <param name="iIndex">The cal will not raise an exception in case of an out of bound cal. In this case the return value is nothing.</param>
    ''' <value></value>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BExMessage
        Get
            ' Only pMessages is indexed. Count also includes render messages, so an index from
            ' pMessages.Count up to Count - 1 returns Nothing.
            If (iIndex >= 0) And (iIndex < pMessages.Count) Then
                Return CType(pMessages(iIndex), BExMessage)
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' the number of messages.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return pMessages.Count + pRenderMessages.Count
        End Get
    End Property

    ''' <summary>
    ''' Dtr
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub onDispose()
        ' Must be called to detach from the shared connection event. Without it this instance is
        ' never released.
        RemoveHandler CommunicationFactory.MainConnectionChanged, AddressOf ConnectionLost
        pApplication = Nothing
    End Sub

End Class
