' Holds the receivers of a query request as an ordered, enumerable list of BExReciever objects
' that all share the list's request. A list is filled in one of two ways. CreateFromDeSer fills it
' from deserialized request data and replaces the contents. The shared CreateFromContext builds a
' new list for one cell by asking the backend for dynamic receivers and parsing the XML answer.
Imports System.IO
Imports System.Xml.Serialization
Imports com.sap.bi.et.application

Public Class BExRecieverList
    Implements System.Collections.IEnumerable

    Private pDic As ArrayList
    Private pRequest As BExRequest

    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BExReciever
        Get
            ' Zero-based; an index outside 0 to Count-1 raises ArgumentOutOfRangeException from
            ' the ArrayList.
            Return CType(pDic.Item(iIndex), BExReciever)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return pDic.Count()
        End Get
    End Property

    Public ReadOnly Property Request() As BExRequest
        Get
            Return pRequest
        End Get
    End Property

    ''' <exclude/>
    Friend Sub New(ByVal iRequest As BExRequest)
        pRequest = iRequest
        pDic = New ArrayList
    End Sub

    ''' <exclude/>
    Friend Sub CreateFromDeSer(ByVal iRecieverList As BExDeSer_Reciever())
        Dim lReciever As BExDeSer_Reciever

        ' Clearing first makes each call replace the previous receivers rather than append to
        ' them; callers in this document check iRecieverList for Nothing before calling.
        pDic.Clear()

        For Each lReciever In iRecieverList
            pDic.Add(New BExReciever(Request, lReciever))
        Next
    End Sub

    ''' <exclude/>
    Public Shared Function CreateFromContext(ByVal iRequest As BExRequest, ByVal iRow As Integer, ByVal iColumn As Integer, ByVal iInfoObject As String) As BExRecieverList
        Dim lParameter As BExParameter = New BExParameter
        Dim lResult As String = ""
        Dim lParts(0) As Byte
        Dim lSerializer As XmlSerializer 'Deserialisierung
        Dim lWorkDA As New BExDeSer_Recievers
        Dim lWorkResult As BExRecieverList
        Dim lXmlDoc As New System.Xml.XmlDocument
        Dim lXmlNodes As Xml.XmlNodeList
        Dim lXmlString As String
        Dim lSR As StringReader

        lParameter.Add("WORKBOOK_NAME", iRequest.DataProvider.Application.Name)
        lParameter.Add("DATA_PROVIDER", iRequest.DataProvider.Name)
        lParameter.Add("DATA_ROW", iRow.ToString)
        lParameter.Add("DATA_COLUMN", iColumn.ToString)
        lParameter.Add("IOBJNM", iInfoObject)
        lParameter.Add("APPLICATION", "RRI_GET_DYN_REC")

        iRequest.DataProvider.Application.BackendCall(lParameter.ToString, lResult, lParts, False)

        ' Returns Nothing, not an empty list, when the answer is empty or not well-formed XML, so
        ' callers must check for Nothing; a parsed answer always yields a list, possibly empty.
        If lResult = "" Then
            Return Nothing
        End If

        Try
            lXmlDoc.LoadXml(lResult)
        Catch ex As System.Xml.XmlException
            Return Nothing
        End Try

        lWorkResult = New BExRecieverList(iRequest)
        ' Only the first RECIEVERS element is read; without one, or with a missing or empty
        ' Recievers array, the new list stays empty.
        lXmlNodes = lXmlDoc.GetElementsByTagName("RECIEVERS")
        If lXmlNodes.Count > 0 Then
            lXmlString = lXmlNodes.Item(0).OuterXml
            lSR = New StringReader(lXmlString)
            lSerializer = New XmlSerializer(lWorkDA.GetType)
            lWorkDA = CType(lSerializer.Deserialize(lSR), BExDeSer_Recievers)


            If Not lWorkDA.Recievers Is Nothing Then
                If lWorkDA.Recievers.Length > 0 Then
                    lWorkResult.CreateFromDeSer(lWorkDA.Recievers)
                End If
            End If

        End If

        CreateFromContext = lWorkResult
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator _
       Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the underlying ArrayList, so a CreateFromDeSer call during enumeration makes
        ' the enumerator throw InvalidOperationException.
        Return pDic.GetEnumerator
    End Function
End Class
