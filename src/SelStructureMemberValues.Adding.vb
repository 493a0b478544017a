Imports com.sap.bi.et.selector.api


''' <summary>
''' A collection of structure member values to be preselected. The value set contains
''' - old preselected member values in case of a dimension search help
''' - input values for the SearchValue callback
''' - input values for the InitialValues callback of a dimension search help
''' Implements the BEx Selector interface ISelSelectionValues, so that the selected structure member
''' values can be passed to the Selector as within the ISearchHelp.SearchValues callback. This
''' collection object extends the capabilities of the BEx Selector object model, by a indexed
''' based data access.
''' </summary>
Partial Friend Class SelStructureMemberValues
    Inherits CollectionBase
    Implements ISelSelectionValues

    Public Sub Add(ByVal iSelectionValue As ISelSelectionValue) Implements ISelSelectionValues.Add
        ' A value whose internal value is already present is ignored, so the first one added
        ' wins. A Nothing internal value makes the Hashtable throw.
        If Not pHashTable.Contains(iSelectionValue.InternalValue) Then
            ' The table and the list are updated together so that key access and position
            ' access see the same values.
            pHashTable.Add(iSelectionValue.InternalValue, iSelectionValue)
            List.Add(iSelectionValue)
        End If
    End Sub

    Public Function Contains(ByVal iKey As String) As Boolean Implements ISelSelectionValues.Contains
        Return pHashTable.Contains(iKey)
    End Function

    Public ReadOnly Property Count() As Integer Implements ISelSelectionValues.Count
        Get
            ' This matches the table size because Add stores each value in both places.
            Return MyBase.Count
        End Get
    End Property

End Class
