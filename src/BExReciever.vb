' Wraps one deserialized receiver entry of a query request, exposes its name, display text and
' kind, and can trigger a jump to it. The constructor stores the owning BExRequest and the
' BExDeSer_Reciever data, and every property reads from that data. Jump reaches the application
' through the request's data provider. It sends a backend call for the given cell and receiver,
' deserializes the returned context and hands it, with the mapped Type, to the application's Jump.
Imports System.IO
Imports System.Xml.Serialization
Imports com.sap.bi.et.application

Public Class BExReciever
    Public Enum BExType
        ABAPReport = 0
        ChrystalReport = 1
        Query = 2
        Transaction = 3
        WebApplication = 4
        URL = 5
        Unknown = 6
        Workbook = 7
    End Enum

    Private pRequest As BExRequest
    Private pReciever As BExDeSer_Reciever

    Public ReadOnly Property Name() As String
        Get
            Return pReciever.TECHNM
        End Get
    End Property

    ''' <summary>
    ''' An empty TEXT, or Nothing since VB string equality treats it as empty, falls back to the
    ''' technical name wrapped in double quotes, so TECHNM ZQ1 gives "ZQ1" including the quotes.
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            If pReciever.TEXT = "" Then
                Return """" & pReciever.TECHNM & """"
            End If
            Return pReciever.TEXT
        End Get
    End Property

    Public ReadOnly Property Type() As BExType
        Get
            ' Any code not listed, including an empty one, yields Unknown, so ABAPReport and
            ' Transaction are never produced by this mapping.
            Select Case pReciever.TYPE
                Case "Q"
                    Return BExType.Query
                Case "WBID"
                    Return BExType.Workbook
                Case "U"
                    Return BExType.URL
                Case "C"
                    Return BExType.ChrystalReport
                Case "W"
                    Return BExType.WebApplication
                Case Else
                    Return BExType.Unknown
            End Select
        End Get
    End Property

    ''' <exclude/>
    Friend Sub New(ByVal iRequest As BExRequest, ByVal iDeSerReciever As BExDeSer_Reciever)
        pRequest = iRequest
        pReciever = iDeSerReciever
    End Sub

    ''' <exclude/>
    Public Sub Jump(ByVal iRow As Integer, ByVal iColumn As Integer, ByVal iInfoObject As String)
        Dim lParameter As BExParameter = New BExParameter
        Dim lResult As String = ""
        Dim lParts(0) As Byte
        Dim lSerializer As XmlSerializer 'Deserialisierung
        Dim lWorkDA As New BExDeSer_RriContext
        Dim lXmlDoc As New System.Xml.XmlDocument
        Dim lXmlNodes As Xml.XmlNodeList
        Dim lXmlString As String
        Dim lSR As StringReader

        ' The parameters identify the workbook, data provider, clicked cell and InfoObject; the
        ' receiver is sent by its RECEIVER field, not by TECHNM.
        lParameter.Add("WORKBOOK_NAME", pRequest.DataProvider.Application.Name)
        lParameter.Add("DATA_PROVIDER", pRequest.DataProvider.Name)

        lParameter.Add("DATA_ROW", iRow.ToString)
        lParameter.Add("DATA_COLUMN", iColumn.ToString)
        lParameter.Add("IOBJNM", iInfoObject)

        lParameter.Add("APPLICATION", "RRI")
        lParameter.Add("RECIEVER", pReciever.RECEIVER)

        pRequest.DataProvider.Application.BackendCall(lParameter.ToString, lResult, lParts, True)

        ' An empty or malformed result makes LoadXml raise XmlException, which this method does
        ' not catch.
        lXmlDoc.LoadXml(lResult)

        ' Only the first PAGE element anywhere in the result is deserialized; without one, no jump
        ' happens and the method simply returns.
        lXmlNodes = lXmlDoc.GetElementsByTagName("PAGE")
        If lXmlNodes.Count > 0 Then
            lXmlString = lXmlNodes.Item(0).OuterXml
            lSR = New StringReader(lXmlString)
            ' lWorkDA was created only so its runtime type can configure the serializer; the
            ' deserialized instance then replaces it.
            lSerializer = New XmlSerializer(lWorkDA.GetType)
            lWorkDA = CType(lSerializer.Deserialize(lSR), BExDeSer_RriContext)

            pRequest.DataProvider.Application.Jump(Me.Type, lWorkDA)
        End If


    End Sub
End Class
