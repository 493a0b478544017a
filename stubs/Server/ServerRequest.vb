' A command the stand-in back-end server received: the rows of name, index and value that the
' front end serializes (ArrayOfBExSer_ParameterValue).

Namespace BackendStandIn

    Public Class ServerRequest

        Private pValues As New Dictionary(Of String, SortedDictionary(Of Integer, String))

        Public Shared Function Parse(ByVal iInput As String) As ServerRequest
            Dim lRequest As New ServerRequest
            If String.IsNullOrEmpty(iInput) Then
                Return lRequest
            End If
            Dim lDocument As XDocument
            Try
                lDocument = XDocument.Parse(iInput)
            Catch ex As System.Xml.XmlException
                Throw New BackendException("The request is not well-formed: " & ex.Message)
            End Try
            For Each lRow As XElement In lDocument.Root.Elements()
                Dim lName As String = ServerModel.Child(lRow, "Name")
                Dim lIndex As Integer
                Integer.TryParse(ServerModel.Child(lRow, "Index"), lIndex)
                Dim lValue As String = ServerModel.Child(lRow, "Value")
                ' Values with a leading blank arrive wrapped in quotes.
                If lValue.Length >= 3 AndAlso lValue.StartsWith("""") AndAlso lValue.EndsWith("""") AndAlso lValue(1) = " "c Then
                    lValue = lValue.Substring(1, lValue.Length - 2)
                End If
                lRequest.Add(lName, lIndex, lValue)
            Next
            Return lRequest
        End Function

        Public Sub Add(ByVal iName As String, ByVal iIndex As Integer, ByVal iValue As String)
            If Not pValues.ContainsKey(iName) Then
                pValues(iName) = New SortedDictionary(Of Integer, String)
            End If
            pValues(iName)(iIndex) = iValue
        End Sub

        ''' <summary>
        ''' The value of the name at the index, "" when it was not sent.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal iName As String, Optional ByVal iIndex As Integer = 0) As String
            Get
                Dim lRows As SortedDictionary(Of Integer, String) = Nothing
                Dim lValue As String = Nothing
                If pValues.TryGetValue(iName, lRows) AndAlso lRows.TryGetValue(iIndex, lValue) Then
                    Return If(lValue, "")
                End If
                Return ""
            End Get
        End Property

        Public Function Has(ByVal iName As String) As Boolean
            Return pValues.ContainsKey(iName)
        End Function

        ''' <summary>
        ''' The rows of a name in index order.
        ''' </summary>
        Public Function Rows(ByVal iName As String) As SortedDictionary(Of Integer, String)
            Dim lRows As SortedDictionary(Of Integer, String) = Nothing
            If pValues.TryGetValue(iName, lRows) Then Return lRows
            Return New SortedDictionary(Of Integer, String)
        End Function

        Public ReadOnly Property Names() As IEnumerable(Of String)
            Get
                Return pValues.Keys
            End Get
        End Property

        Public ReadOnly Property Command() As String
            Get
                Return Item("CMD")
            End Get
        End Property
    End Class

End Namespace
