' Holds the cells of one request, indexed by their pair of element ids and, for those with a
' nonzero Kid, by that number. CreateFromDeSer builds both hashtables from deserialized records,
' QueryCell and CellByKid look cells up, and Serialize turns the id-indexed cells back into
' records.
Option Strict On

Public Class BExCells
  Implements System.Collections.IEnumerable

  ''' <summary>
  ''' Hashtable key; as a structure it compares by its two string fields, so equal id pairs find the
  ''' same entry.
  ''' </summary>
  Private Structure CellDescription
    Public ElementUniqueId1 As String
    Public ElementUniqueId2 As String
  End Structure

  Private pCel As System.Collections.IDictionary
  Private pKid As System.Collections.IDictionary
  Private pRequest As BExRequest

  Public ReadOnly Property Count() As Integer
    Get
      Return pCel.Count
    End Get
  End Property

#Region "Enumerator Method"

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return pCel.Values.GetEnumerator()
  End Function

#End Region

  ''' <summary>
  ''' A missing or Nothing second id is replaced by the default string; a key not in the table makes
  ''' Hashtable return Nothing.
  ''' </summary>
  Default Public ReadOnly Property QueryCell(ByVal iMember1 As String, Optional ByVal iMember2 As String = "0000000000000000000000000") As BExCell
    Get
      If iMember2 Is Nothing Then
        iMember2 = "0000000000000000000000000"
      End If
      Dim lKey As New BExCells.CellDescription
      lKey.ElementUniqueId1 = iMember1
      lKey.ElementUniqueId2 = iMember2

      Return CType(pCel.Item(lKey), BExCell)
    End Get
  End Property

  Public ReadOnly Property CellByKid(ByVal iKid As Integer) As BExCell
    Get
      Return CType(pKid.Item(iKid), BExCell)
    End Get
  End Property

  Public ReadOnly Property Request() As BExRequest
    Get
      Return pRequest
    End Get
  End Property

  Friend Sub New(ByVal iRequest As BExRequest)
    pRequest = iRequest
    pCel = New System.Collections.Hashtable
    pKid = New System.Collections.Hashtable
  End Sub

  Friend Sub CreateFromDeSer(ByVal iCel() As BExDeSer_Cel, ByVal iCon() As BExDeSer_Con, ByVal iFac() As BExDeSer_Fac, ByVal iKid() As BExDeSer_KID)
    ' Replaces both tables, so calling this again discards earlier cells.
    pCel = New System.Collections.Hashtable(iCel.Length)
    pKid = New System.Collections.Hashtable(iCel.Length)
    Dim lCell As BExCell
    Dim lCelDSR As BExDeSer_Cel
    Dim lDistinctCells As New CellDescription
    For Each lCelDSR In iCel
      lCell = New BExCell(Me)
      lCell.CreateFromDeSer(lCelDSR, iCon, iFac, iKid)
      ' Nothing ids are stored under "!".
      If lCelDSR.ELTUID1 Is Nothing Then
        lDistinctCells.ElementUniqueId1 = "!"
      Else : lDistinctCells.ElementUniqueId1 = lCelDSR.ELTUID1
      End If
      If lCelDSR.ELTUID2 Is Nothing Then
        lDistinctCells.ElementUniqueId2 = "!"
      Else : lDistinctCells.ElementUniqueId2 = lCelDSR.ELTUID2
      End If
      ' With duplicate id pairs the first cell is kept.
      If pCel.Contains(lDistinctCells) = False Then
        pCel.Add(lDistinctCells, lCell)
      End If
      ' Hashtable.Add throws on a duplicate Kid.
      If lCell.Kid <> 0 Then
        pKid.Add(lCell.Kid, lCell)
      End If
    Next
  End Sub

  Friend Function Serialize() As BExDeSer_Cel()
    Dim lCell As BExCell
    Dim lCells As System.Collections.IEnumerator
    Dim lCounter As Integer = 0

    ' With no cells this returns a one-element array holding Nothing; otherwise the order follows
    ' hashtable enumeration.
    Dim lDeSer_Cel(0) As BExDeSer_Cel
    If Count > 0 Then
      ReDim lDeSer_Cel(Count - 1)
      lCells = GetEnumerator()
      While (lCells.MoveNext())
        lCell = CType(lCells.Current(), BExCell)
        lDeSer_Cel(lCounter) = lCell.Serialize()
        lCounter = lCounter + 1
      End While
    End If

    Return lDeSer_Cel
  End Function

End Class
