''' <summary>
''' Holds the node types of one dimension in a Hashtable keyed by name, each record wrapped in a
''' BExNodeType that shares the dimension; enumeration yields those wrappers in no fixed order.
''' </summary>
Public Class BExNodeTypes
    Implements System.Collections.IEnumerable
    Private pNodeTypes As System.Collections.IDictionary
    Private pDimension As BExDimension

    Friend Sub New(ByVal iDimension As BExDimension)
        pDimension = iDimension
        pNodeTypes = New Hashtable
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pNodeTypes.Values.GetEnumerator
    End Function
    Friend Sub CreateFromDeSer(ByVal iNodeType As BExDeSer_NodeType())
        If Not iNodeType Is Nothing Then
            Dim lNodeType As BExDeSer_NodeType
            For Each lNodeType In iNodeType
                ' Hashtable.Add throws on a duplicate name, so a repeated NCHANM, or a second load
                ' of the same names, stops partway.
                pNodeTypes.Add(lNodeType.NCHANM, New BExNodeType(pDimension, lNodeType))
            Next
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return pNodeTypes.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iNodeTypeName As String) As BExNodeType
        Get
            ' An unknown name returns Nothing rather than throwing.
            Return pNodeTypes(iNodeTypeName)
        End Get
    End Property

End Class
