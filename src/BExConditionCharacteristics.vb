''' <replaceable>
''' The <see cref="BExCondition"/> characteristics defines for the cube condition which characteristic members are relevant for the ranking.
''' </replaceable>
Public Class BExConditionCharacteristics
    Implements IEnumerable

#Region "Private Members"
    ''' <summary>
    ''' Keys are the info-object strings given to NewCharacteristic ("" for all characteristics,
    ''' "1ROW", "1COLUMN" or a dimension's info object); values are BExConditionCharacteristic. As a
    ''' Hashtable it keeps no insertion order.
    ''' </summary>
    Private pDic As IDictionary
    Private pCondition As BExCondition 'Top refering object
#End Region

#Region "Properties"
    ''' <replaceable>
    ''' Defines which characteristics are availiable for the condition.
    ''' </replaceable>
    ReadOnly Property CharacteristicList() As ICollection
        Get
            Return pDic.Keys
        End Get
    End Property

    Default ReadOnly Property Item(ByVal iIndex As Integer) As BExConditionCharacteristic
        Get
            ' Each call copies the values into a new ArrayList, so an index follows the
            ' Hashtable's current order, and that order can shift after any add or remove.
            Dim lValues As New ArrayList(pDic.Values)
            Return DirectCast(lValues(iIndex), BExConditionCharacteristic)
        End Get
    End Property

    ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

#End Region

#Region "IEnumerable Members"
    Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pDic.Values.GetEnumerator()
    End Function
#End Region

#Region "Constructors"
    Friend Sub New(ByVal iCondition As BExCondition)
        pDic = New Hashtable()
        pCondition = iCondition
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Setting InfoObject and Dimension below calls pCondition.SetChanged, so creating an entry
    ''' marks the condition changed; BExCondition.CreateFromDeSer clears pChanged afterwards for
    ''' that reason.
    ''' </summary>
    Public Function NewCharacteristic(ByVal iInfoObject As String) As BExConditionCharacteristic
        'Die Char mus nicht zurückgegeben werden, wenn sie als ReadOnly Property definiert ist.
        'Die Index Property der CS-Table greift auf diese Zeile immer zu!
        Dim CondCha As New BExConditionCharacteristic(pCondition)

        Select Case iInfoObject
            Case ""
                'All Characteristics = Independent
                CondCha.InfoObject = BExConditionCharacteristic.BExConditionInfoObject.Independent
                CondCha.Dimension = Nothing
                ' The AllCharacteristics setter also marks the condition changed.
                pCondition.AllCharacteristics = True

            Case "1ROW"
                'Along Rows
                CondCha.InfoObject = BExConditionCharacteristic.BExConditionInfoObject.AlongRows
                CondCha.Dimension = Nothing

            Case "1COLUMN"
                'Along Columns
                CondCha.InfoObject = BExConditionCharacteristic.BExConditionInfoObject.AlongColumns
                CondCha.Dimension = Nothing

            Case Else  'Dimension.INFOOBJECT
                'Char. Combination oder Independant
                CondCha.InfoObject = BExConditionCharacteristic.BExConditionInfoObject.CharCombination
                CondCha.Dimension = pCondition.Request.Dimensions.Item(iInfoObject)
        End Select

        ' On a duplicate key, the existing entry stays and the new object is returned without
        ' being stored. Later edits to it then change no stored entry, although SetChanged has
        ' already fired.
        If Not pDic.Contains(iInfoObject) Then
            pDic.Add(iInfoObject, CondCha)
        End If

        Return CondCha
    End Function

    Public Sub DeleteCharacteristic(ByVal iInfoobject As String)
        ' Hashtable.Remove ignores a missing key, but the condition is still marked changed.
        pDic.Remove(iInfoobject)
        pCondition.SetChanged()
    End Sub

    Public Sub DeleteAll()
        pDic.Clear()
        pCondition.SetChanged()
    End Sub

    ''' <summary>
    ''' Uses the same mapping as NewCharacteristic but creates and stores nothing, so the two must
    ''' be changed together. For example, "0MATERIAL" falls to Case Else and gives CharCombination.
    ''' </summary>
    Public Function GetConditionInfoObject(ByVal iInfoObject As String) As BExConditionCharacteristic.BExConditionInfoObject
        Select Case iInfoObject
            Case ""
                Return BExConditionCharacteristic.BExConditionInfoObject.Independent
            Case "1ROW"
                Return BExConditionCharacteristic.BExConditionInfoObject.AlongRows
            Case "1COLUMN"
                Return BExConditionCharacteristic.BExConditionInfoObject.AlongColumns
            Case Else
                Return BExConditionCharacteristic.BExConditionInfoObject.CharCombination
        End Select
    End Function
#End Region

#Region "Public Enum"

#End Region

End Class
