Option Explicit On
Imports System.Collections
Imports System.Runtime.InteropServices

Imports com.sap.bi.et.common

'**
''H<description>
''Class for exceptions.
''</description>
''<example> 
'' Dim request as BExRequest = application!QueryDefinition.Requests("REQUEST_1")
'' Dim dim as BExDimension = request.Dimensions("0D_TARGET_GROUP")
'' Dim members = dim.Members
'' members.ExecuteFindMember("Female", True)
'' Dim iFound as BExMember = members.iFound(0)
'' Dim axis = request.AxisDefinition
'' axis.ExecuteFilter("Status","0D_TARGET_GROUP",iFound.Key, BExGlobals.BExOperator.EQ, "X" , "BExRestrictionDialog", 1, System.DBNull.Value.Value,null)
'' * * Get an exceptions list
'' Dim Exceptions as BExExceptions = request.Exceptions
'' * * Add new exception (Status = Female)
'' Dim exception1 as BExException = Exceptions.AddNew
'' exception1.ApplyToResultsOnly = True
'' exception1.DefinitionStructure1 = iFound.Key
'' exception1.Terms.AddNew("C&9", BExException.BExExcTermOperator.NOTBETWEEN, "5065", "5078")
'' exception1.Terms.AddNew("C&4", BExException.BExExcTermOperator.Lesser, "50", System.DBNull.Value.ToString)
'' * * Add new exception (Status = Male)
'' iFound = Members.iFound(1)
'' Dim exception2 as BExException = Exceptions.AddNew
'' exception2.ApplyToResultsOnly = True
'' exception2.DefinitionStructure1 = iFound.Key
'' exception2.Terms.AddNew("C&9", BExException.BExExcTermOperator.NOTBETWEEN, "5065", "5078")
'' exception2.Terms.AddNew("C&4", BExException.BExExcTermOperator.Lesser, "60",System.DBNull.Value.ToString)
''</example>
''</H>
'**
Public Class BExExceptions
    Implements System.Collections.IEnumerable

    Private Const cConTypeException As Double = 2
    Private pDic As ArrayList
    Private pRequest As BExRequest

    '**
    ''H<description>
    ''Number of all exceptions.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property ExceptionList() As System.Collections.ICollection
        Get
            ' Returns the list this class holds itself, so changes made through it bypass
            ' AddNew and Remove.
            Return pDic
        End Get
    End Property


    '**
    ''H<description>
    ''Enumerate all exceptions.
    ''</description>
    ''</H>
    '**
    <ComVisible(False)> _
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pDic.GetEnumerator()
    End Function

    '**
    ''H<description>
    ''Return exception with specific key.
    ''</description>
    ''<param name="iKey">exception key</param>
    ''</H>
    '**
    Default Public ReadOnly Property Item(ByVal iKey As String) As BExException
        Get
            Dim temp As BExException
            ' Linear search; the first exception with that key wins, and Nothing is returned
            ' when none matches.
            For Each temp In pDic
                If temp.ElementUId = iKey Then
                    Return temp
                End If
            Next
            Return Nothing
        End Get
    End Property


    '**
    ''H<description>
    ''The request which owns the exceptions.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Request() As BExRequest
        Get
            Return pRequest
        End Get
    End Property

#Region " Constructors "

    '**
    ''H<description>
    ''Creates a new exception list.
    ''</description>
    ''<param name="iRequest">The request which owns the selections.</param>
    ''</H>
    '**
    Friend Sub New(ByVal iRequest As BExRequest)
        pDic = New ArrayList
        pRequest = iRequest
    End Sub

#End Region

#Region " Public Methods "

    '**
    ''H<description>
    ''Creates exceptions from deserialisationstructures
    ''</description>
    ''<param name="iCon">deserialisationstructures</param>
    ''<param name="iFac">deserialisationstructures</param>
    ''</H>
    '**
    Friend Sub CreateFromDeSer(ByRef iCon() As BExDeSer_Con, ByRef iFac() As BExDeSer_Fac)
        'Get a list containing the exceptions
        If Not iCon Is Nothing Then
            ' Exceptions are appended to the current list, which is not cleared first. An iCon
            ' of Nothing adds none.
            Dim iException As BExException
            Dim i As IList = New ArrayList
            For Each conTmpItem As BExDeSer_Con In iCon
                ' Only CONTYPE "2" rows are exceptions. Several rows can share an ELTUID; only
                ' the first of them creates an exception and becomes its record.
                If conTmpItem.CONTYPE = "2" Then
                    If Not i.Contains(conTmpItem.ELTUID) Then
                        i.Add(conTmpItem.ELTUID)
                        iException = New BExException(pRequest)
                        iException.CreateFromDeSer(conTmpItem, iCon, iFac, conTmpItem.ELTUID)
                        pDic.Add(iException)
                    End If
                End If
            Next
        End If
    End Sub

    '**
    ''H<description>
    ''Create deserialisationstructures from exceptions
    ''</description>
    ''<param name="iCon">a collection of BExDeSer_Con</param>
    ''<param name="iFac">a collection of BExDeSer_Fac</param>
    ''</H>
    '**
    <ComVisible(False)> _
    Friend Sub Serialize(ByVal iCon As ArrayList, ByVal iFac As ArrayList)
        If Count > 0 Then
            Dim iTmpItem As BExException
            For Each iTmpItem In Me
                iTmpItem.Serialize(iCon, iFac)
            Next
        End If
    End Sub

    '**
    ''H<description>
    ''Adds a new exception to the collection.
    ''</description>
    ''<returns>the wanted exception</returns>
    ''</H>
    '**
    <ComVisible(False)> _
    Public Function AddNew() As BExException
        ' The new exception gets a fresh key and is held locally only; nothing is sent to the
        ' server here.
        Dim iExc As New BExException(pRequest, BExGUID.GetGuid25)
        pDic.Add(iExc)
        Return iExc
    End Function

    '**
    ''H<description>
    ''Removes an exception.
    ''</description>
    ''<param name="iException">exception to be removed</param>
    ''</H>
    '**
    <ComVisible(False)> _
    Public Sub Remove(ByVal iException As BExException)
        Dim iTemp As BExException = Nothing
        Dim iTmpItem As BExException
        For Each iTmpItem In pDic
            ' Matched by ElementUId, not by reference, so another instance with the same key
            ' removes the listed one. iException must not be Nothing while the list has
            ' entries.
            If iTmpItem.ElementUId = iException.ElementUId Then
                iTemp = iTmpItem
                Exit For
            End If
        Next
        ' Delete sends the remove command before the item leaves the list; if that call
        ' throws, the exception stays listed. An unmatched key changes nothing.
        If Not iTemp Is Nothing Then
            iTemp.Delete()
            pDic.Remove(iTemp)
        End If
    End Sub

#End Region

End Class
