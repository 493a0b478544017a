''' <summary>
''' Container class for SelStructureMemberValue
''' </summary>
Partial Friend Class SelStructureMemberValues
    Inherits CollectionBase
    Implements com.sap.bi.et.selector.api.ISelSelectionValues

#Region "Private attributes"
    ''' <summary>
    ''' Key lookup table kept beside the ordered CollectionBase list. Remove clears an entry from
    ''' both, using the value's InternalValue as the key.
    ''' </summary>
    Private pHashTable As Hashtable
#End Region

#Region "Constructors"
    Friend Sub New()
        pHashTable = New Hashtable
    End Sub


#End Region

#Region "Public methods"
    'exclude from API
    Public Function CreateSelectionValues() As com.sap.bi.et.selector.api.ISelSelectionValues Implements com.sap.bi.et.selector.api.ISelSelectionValues.CreateSelectionValues
        ' Returns a new empty collection, independent of this one's list and table.
        Return New SelStructureMemberValues
    End Function

    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As com.sap.bi.et.selector.api.ISelSelectionValue Implements com.sap.bi.et.selector.api.ISelSelectionValues.Item
        Get
            ' An index outside 0 to Count-1 throws ArgumentOutOfRangeException from the inner
            ' list.
            Return CType(List.Item(iIndex), com.sap.bi.et.selector.api.ISelSelectionValue)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal iKey As String) As com.sap.bi.et.selector.api.ISelSelectionValue Implements com.sap.bi.et.selector.api.ISelSelectionValues.Item
        Get
            ' A key absent from the table yields Nothing rather than an exception.
            Return CType(pHashtable.Item(iKey), com.sap.bi.et.selector.api.ISelSelectionValue)
        End Get
    End Property

    Public Sub Remove(ByVal iSelectionValue As com.sap.bi.et.selector.api.ISelSelectionValue) Implements com.sap.bi.et.selector.api.ISelSelectionValues.Remove
        ' The table entry goes first. If the value is not in the list, List.Remove then throws
        ' ArgumentException after the key is already gone.
        pHashTable.Remove(iSelectionValue.InternalValue)
        List.Remove(iSelectionValue)
    End Sub
#End Region

#Region "Other"
#End Region

End Class
