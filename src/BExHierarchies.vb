' Holds the hierarchies of one dimension and loads them lazily. Item, Count and enumeration each
' call Synchonrize first. Until the collection is marked synchronized, Synchonrize sends a
' GET_TEMPLATE backend request, deserializes the first PAGE element and passes the matching
' dimension's hierarchy records to CreateFromDeSer. CreateFromDeSer rebuilds the store keyed by
' name!version!dateto and picks the current hierarchy. BExHierarchy wraps one deserialized record
' and forwards activation to its dimension.
Imports System.Collections.Generic
Imports System.Collections

Public Class BExHierarchies
    Implements System.Collections.IEnumerable
    Private pHrys As IDictionary
    Private pDimension As BExDimension
    ''' <summary>
    ''' Starts False so the first read goes to the backend; CreateFromDeSer and Synchonrize set it.
    ''' </summary>
    Private pSynchronized As Boolean = False

    Private pCurrentHierarchy As BExHierarchy
    ''' <summary>
    ''' Does not call Synchonrize, so it stays Nothing until CreateFromDeSer has run with a
    ''' non-Nothing array.
    ''' </summary>
    Public ReadOnly Property CurrentHierarchy() As BExHierarchy
        Get
            Return Me.pCurrentHierarchy

        End Get
    End Property


    ''' <summary>
    ''' The key is composed exactly like BExHierarchy.Key. An unknown key yields Nothing, because
    ''' Hashtable and SortedList return Nothing from the non-generic indexer.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iName As String, ByVal iVersion As String, Optional ByVal iDateTo As String = "99991231") As BExHierarchy
        Get
            Synchonrize()
            Return Me.pHrys.Item(iName & "!" & iVersion & "!" & iDateTo)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal iKey As String) As BExHierarchy
        Get
            Synchonrize()
            Return Me.pHrys.Item(iKey)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Synchonrize()
            Return Me.pHrys.Count
        End Get
    End Property
    Friend Sub New(ByVal iDimension As BExDimension)
        Me.pDimension = iDimension
        ' Starts as an empty Hashtable; CreateFromDeSer replaces it with a SortedList.
        Me.pHrys = New System.Collections.Hashtable
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Me.Synchonrize()
        Return Me.pHrys.Values.GetEnumerator
    End Function
    Friend Sub CreateFromDeSer(ByVal iHrys() As BExDeSer_Hrys)
        Dim lHry As BExDeSer_Hrys
        Dim lNew As BExHierarchy
        Dim lSortList As New System.Collections.SortedList()
        ' With serialize-parts active, the flag stays False, so the next read fetches from the
        ' backend again.
        If BExUtil.isActiveANA_SERIALIZE_PARTS Then
            Me.pSynchronized = False
        Else
            Me.pSynchronized = True
        End If
        Me.pHrys = New SortedList()

        If Not (iHrys Is Nothing) Then
            If iHrys.Length <> 0 Then
                ' Under Default settings, a non-empty array gets a leading placeholder with empty
                ' name, version and date, so its key is "!!".
                If Me.pDimension.HierarchyActiveSettings = BExDimension.BExHierarchyActiveSettings.Default Then
                    lHry = New BExDeSer_Hrys
                    lHry.DATETO = ""
                    lHry.HIENM = ""
                    lHry.TEXT = BExAPITexts.NoHierarchy
                    lHry.VERSION = ""
                    lNew = New BExHierarchy(Me.pDimension, lHry)
                    ' On a duplicate key, the first entry is kept and later ones are dropped.
                    If Me.pHrys.Contains(lNew.Key) = False Then
                        Me.pHrys.Add(lNew.Key, lNew)
                    End If
                End If
            End If

            For Each lHry In iHrys
                Try
                    lNew = New BExHierarchy(Me.pDimension, lHry)
                    If Me.pHrys.Contains(lNew.Key) = False Then
                        Me.pHrys.Add(lNew.Key, lNew)
                        ' The store already rejects duplicate name!version!dateto keys, so entries
                        ' reaching here never repeat a DateTo and the Add cannot collide.
                        If lNew.Name = Me.pDimension.HierarchyName And lNew.Version = Me.pDimension.HierarchyVersion Then
                            lSortList.Add(lNew.DateTo, lNew)
                        End If
                    End If
                Catch ex As System.Exception
                    ' Any failure while wrapping a record aborts the whole load.
                    Throw New System.Exception("CriticlaProgramError", ex)
                End Try
            Next

            ' The keys come in ascending order. An exact match wins at once; otherwise every key
            ' above HierarchyDate, or an empty key, overwrites the choice, so the largest later
            ' one remains. For example, with keys "", A < B < C and HierarchyDate between A and B,
            ' the result is C. If no key qualifies, "00000000" stays and the lookup returns
            ' Nothing.
            Dim fCurrentHierarchyDate As String = "00000000"
            For Each lDateTo As String In lSortList.Keys
                If lDateTo = Me.pDimension.HierarchyDate Then
                    fCurrentHierarchyDate = lDateTo
                    Exit For
                ElseIf lDateTo > Me.pDimension.HierarchyDate Or lDateTo = "" Then
                    fCurrentHierarchyDate = lDateTo
                End If
            Next

            Me.pCurrentHierarchy = lSortList.Item(fCurrentHierarchyDate)

        End If
    End Sub

    ''' <summary>
    ''' Runs only while unsynchronized and leaves the flag True, so it reaches the backend at most
    ''' once per reset.
    ''' </summary>
    Friend Sub Synchonrize()
        If pSynchronized = False Then
            Dim fParam As New BExParameter

            fParam.Add("CMD", "GET_TEMPLATE")
            fParam.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
            fParam.Add("DATA_PROVIDER", 0, pDimension.Request.DataProvider.Name)
            fParam.Add("PROCESS_DATA_PROVIDER", pDimension.Request.DataProvider.Name)
            fParam.Add("DIMENSION", Me.pDimension.InfoObject)
            fParam.Add("SERIALIZE_PARTS", "X")
            fParam.Add("SERIALIZE_REQ_DIM_HIER", "X")
            fParam.Add("DATE_MASK", pDimension.Request.DataProvider.Application.DateMask.ToUpper)

            Dim fTemplate As String = ""
            ' One-byte buffer handed to BackendCall together with the empty template string.
            Dim fCRCList() As Byte = New Byte(0) {}
            pDimension.Request.DataProvider.Application.BackendCall(fParam.ToString, fTemplate, fCRCList, False)
            Dim fXmlDoc As New Xml.XmlDocument
            Try
                fXmlDoc.LoadXml(fTemplate)
            Catch ex As System.Xml.XmlException
                Throw New System.Exception("CritialProgramError", ex)
            End Try

            ' Only the first PAGE element is read; later ones are ignored.
            Dim fXmlList As Xml.XmlNodeList = fXmlDoc.GetElementsByTagName("PAGE")
            Dim fPage As BExDeSer_Page
            If fXmlList.Count > 0 Then
                Dim fXml As String = fXmlList.Item(0).OuterXml
                Dim fReader As System.Xml.XmlReader = New System.Xml.XmlTextReader(fXml, Xml.XmlNodeType.Element, Nothing)
                Dim fSer As New System.Xml.Serialization.XmlSerializer(fPage.GetType)
                fPage = fSer.Deserialize(fReader)
                For Each fProv As BExDeSer_DataProvider In fPage.DataProviders
                    '.DIM[].IOBJNM - gefunden das Info-Objekt verwendet wird.
                    If fProv.NAME = pDimension.Request.DataProvider.Name Then
                        Dim fDim As BExDeSer_Dim
                        For Each fDim In fProv.Request.Dimensions
                            If fDim.IOBJNM = Me.pDimension.InfoObject Then
                                ' If several dimension entries match, each call replaces the
                                ' store, so the last one wins.
                                Me.CreateFromDeSer(fDim.HRYS)
                            End If
                        Next
                    End If
                Next
            End If
            ' Set even when no PAGE was found, so an empty result is not retried.
            pSynchronized = True
        End If
    End Sub
End Class

''' <summary>
''' Read-only view over one deserialized hierarchy record.
''' </summary>
Public Class BExHierarchy
    Private pHRY As BExDeSer_Hrys
    Private pDimension As BExDimension
    Friend Sub New(ByVal iDimension As BExDimension, ByVal iHry As BExDeSer_Hrys)
        Me.pHRY = iHry
        Me.pDimension = iDimension
    End Sub

    Public Sub SetHierarchy(ByVal iActive As Boolean)
        ' Passes the full identity (name, version, date) so the dimension can address exactly this
        ' entry.
        pDimension.SetHierarchy(pHRY.HIENM, iActive, pHRY.VERSION, pHRY.DATETO)
    End Sub
    Public ReadOnly Property DateTo() As String
        Get
            Return Me.pHRY.DATETO
        End Get
    End Property
    Public ReadOnly Property DateToDate() As DateTime
        Get
            ' An empty date and "99991231" both map to the maximum date; otherwise the string is
            ' read as four year digits, two month digits and two day digits.
            If Me.pHRY.DATETO = "" Or Me.pHRY.DATETO = "99991231" Then
                Return New DateTime(9999, 12, 31)
            Else
                Return New DateTime(Int32.Parse(Me.pHRY.DATETO.Substring(0, 4)), Int32.Parse(Me.pHRY.DATETO.Substring(4, 2)), Int32.Parse(Me.pHRY.DATETO.Substring(6, 2)))
            End If
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            ' Must match the composite built by BExHierarchies.Item, or lookups by name and
            ' version miss.
            Return Name & "!" & Version & "!" & DateTo
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me.pHRY.HIENM
        End Get
    End Property
    Public ReadOnly Property Text() As String
        Get
            ' Without a text, the name is shown in single quotes, so ABC becomes 'ABC'.
            If Me.pHRY.TEXT <> String.Empty Then
                Return Me.pHRY.TEXT
            Else
                Return "'" & Me.Name & "'"
            End If
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return Me.pHRY.VERSION
        End Get
    End Property
End Class
