Imports System.Collections.Generic
Imports com.sap.bi.et.common

''' <replaceable>
''' The conditions represent the active conditions of the analyzer report.
''' In general you construct conditions with <see cref="BExConditions.AddNew"/> and delete conditions with <see cref="BExConditions.Remove(com.sap.bi.et.analyzer.api.BExCondition)"/>
''' The <see cref="BExRequest"/>  and <see cref="BExConditions"/> is a good point to start for beginners. Construct a condition with 
''' <see cref="BExConditions.AddNew"/> and set the  <see cref="BExConditionCharacteristic"/> and <see cref="BExFactor"/> with <see cref="BExCondition.SetActive(System.Boolean)"/> to effect the condition on query level.
''' <example>
''' [Visual Basic]
'''      Dim conditions = application.activeWorkbook.activeWorksheet.dataProviders.item("1").requests.item(0).conditions
'''      conditions.addNew()
'''      Dim condition As New BExCondition
'''      conditions.addNew()
''' </example>
''' </replaceable>
Public Class BExConditions
    Implements IEnumerable

    ''' <summary>
    ''' Conditions in insertion order. Lookups by ElementUId walk the whole list.
    ''' </summary>
    Private pDic As ArrayList
    Private pRequest As BExRequest

#Region "Properties"
    ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the first condition with that id, or Nothing when none matches.
    ''' </summary>
    Default ReadOnly Property Item(ByVal iElementUId As String) As BExCondition
        Get
            For Each BExCon As BExCondition In pDic
                If BExCon.ElementUId = iElementUId Then
                    Return BExCon
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region

#Region "Constructors"
    Friend Sub New(ByVal iRequest As BExRequest)
        pDic = New ArrayList()
        pRequest = iRequest
    End Sub
#End Region

#Region "Friends"
    ''' <summary>
    ''' Conditions are bound to the request given to the constructor, not to iRequest.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByRef iCon() As BExDeSer_Con, ByRef iFac() As BExDeSer_Fac, ByVal iRequest As BExRequest)
        Dim BExCon As BExCondition
        If iCon IsNot Nothing Then
            Dim pConList As IDictionary
            Dim iConItem As BExDeSer_Con

            pConList = New Hashtable()

            For Each iConItem In iCon
                If iConItem.CONTYPE = "1" Then
                    ' Many rows share one ELTUID, so each id creates only one condition.
                    ' CreateFromDeSer then collects all rows with that id.
                    If Not pConList.Contains(iConItem.ELTUID) Then
                        pConList.Add(iConItem.ELTUID, Nothing)

                        BExCon = New BExCondition(pRequest)
                        BExCon.CreateFromDeSer(iConItem, iCon, iFac, iConItem.ELTUID)
                        pDic.Add(BExCon)
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region "Public Methods"

    Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pDic.GetEnumerator()
    End Function

    Friend Sub Serialize(ByVal iCon As ArrayList, ByVal iFac As ArrayList)
        Dim cond As BExCondition

        If Me.Count > 0 Then
            For Each cond In Me
                cond.Serialize(iCon, iFac)
            Next
        End If
    End Sub


    Public Function AddNew() As BExCondition
        ' The constructor adds the all-characteristics entry, so the new condition starts changed.
        ' Nothing is sent until UpdateToServer runs.
        Dim result As New BExCondition(Me.pRequest, BExGUID.GetGuid25)
        pDic.Add(result)

        Return result
    End Function

    Public Sub Remove(ByVal iCondition As BExCondition)
        Dim ConToDelete As BExCondition = Nothing

        ' Matches on ElementUId rather than reference. An unknown condition is ignored.
        For Each BExCon As BExCondition In pDic
            If BExCon.ElementUId = iCondition.ElementUId Then
                ConToDelete = BExCon
                Exit For
            End If
        Next

        If ConToDelete IsNot Nothing Then
            ' The server removal runs first. If it throws, the condition stays in the list.
            ConToDelete.Delete()
            pDic.Remove(ConToDelete)
        End If
    End Sub
#End Region

End Class
