Imports System.Collections.Generic

''' <replaceable>
''' The characteristic restriction  are the current valid limitations applied to a characteristic of an infoProvider.
''' <para>
''' The characterestic restriction restricts the valus of the result set. 
''' </para>
''' <para>The case that the end user works with authorisations creates some extra difficulties:
''' <list>
''' <item>The names of the restricted characterstics are visible.
''' </item>
''' <item>Members inside and outside the authprofil are displayed.
''' </item>
''' </list>
''' </para>
''' <para>
''' Be aware that the server changes the value of the characteristic restriction if the total values should be displayed. 
''' An operator change for "All Values" to "All Values except Totals" or from "Total only" to "All Values" causes the server to change the value from "Sum" to "*".
''' </para>
''' </replaceable>
Public Class BExCharacteristicRestrictions
    Implements IEnumerable

#Region "Private Members"
    ''' <summary>
    ''' Keyed by the restriction's Iobjnm, which allows at most one restriction per characteristic.
    ''' </summary>
    Private pDic As IDictionary
    Private pException As BExException
#End Region

#Region "Properties"
    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BExCharacteristicRestriction
        Get
            Dim Values As New ArrayList(pDic.Values)
            Return CType(Values(iIndex), BExCharacteristicRestriction)
        End Get
    End Property

    ''' <summary>
    ''' iKey is the InfoObject name under which the restriction was stored.
    ''' </summary>
    Public ReadOnly Property Contains(ByVal iKey As String) As Boolean
        Get
            Return pDic.Contains(iKey)
        End Get
    End Property

    ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property
#End Region

#Region "IEnumerable Members"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the restriction objects, not their keys. Order is unspecified.
        Return pDic.Values.GetEnumerator()
    End Function
#End Region

#Region "Constructors"
    Friend Sub New(ByVal iException As BExException)
        Me.pDic = New Hashtable()
        pException = iException
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The setters run before the Add, so the exception is already flagged as changed even if the
    ''' Add fails for a duplicate name.
    ''' </summary>
    Public Function NewCharRestriction(ByVal iIobjnm As String, ByVal iOperator As BExCharacteristicRestriction.BExChaRestrictionOperator, ByVal iLow As String) As BExCharacteristicRestriction
        Dim NewRestriction As New BExCharacteristicRestriction(pException)

        NewRestriction.Iobjnm = iIobjnm
        NewRestriction.Operator = iOperator
        NewRestriction.ValueExt = iLow

        ' Hashtable.Add throws ArgumentException when a restriction for iIobjnm already exists.
        pDic.Add(iIobjnm, NewRestriction)

        Return NewRestriction
    End Function

    ''' <summary>
    ''' Removing a name that is not present does nothing, but the exception is still flagged as
    ''' changed.
    ''' </summary>
    Public Sub DeleteCharRestriction(ByVal iCharRestriction As BExCharacteristicRestriction)
        pDic.Remove(iCharRestriction.Iobjnm)
        pException.SetChanged()
    End Sub

    ''' <summary>
    ''' Only rows of the given element are taken, and the 1VALUE and 1STRUC rows are left out. Two
    ''' rows with the same IOBJNM in one element make the Add throw.
    ''' </summary>
    Public Sub CreateFromDeSer(ByRef iFac() As BExDeSer_Fac, ByVal iEltuid As String)
        Dim iFacRow As BExDeSer_Fac
        Dim Cha As BExCharacteristicRestriction
        For Each iFacRow In iFac
            'DAT - IsDataValueSelected ausschließen
            If iFacRow.ELTUID = iEltuid And iFacRow.IOBJNM <> "1VALUE" And iFacRow.IOBJNM <> "1STRUC" Then
                Cha = New BExCharacteristicRestriction(pException)
                Cha.CreateFromDeSer(iFacRow)
                pDic.Add(Cha.Iobjnm, Cha)
            End If
        Next
    End Sub
#End Region

End Class
