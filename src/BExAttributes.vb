' Holds the BExAttribute objects of one dimension in a Hashtable keyed by attribute name, and
' converts them to and from the BExDeSer_Atr records used for serialization. CreateFromDeSer fills
' the table from records whose IOBJNM matches the dimension's InfoObject. Synchonrize can fetch
' more records from the backend with a GET_TEMPLATE call and feeds them through that same path.
' Count and Serialize trigger the fetch, while Item and enumeration only read what is already in
' the table, so a lookup made before either may miss entries. Once a fetch completes,
' pSynchronized blocks further fetches; the fetch is skipped while the ANA_SERIALIZE_PARTS switch
' is off or the data provider is offline.
Option Strict On
Option Explicit On

Imports System.Xml

''' <summary>
''' Represents the attributes of a dimension
''' </summary>
''' <remarks></remarks>
<ComClass(BExAttributes.ClassId, BExAttributes.InterfaceId, BExAttributes.EventsId)> Public Class BExAttributes
    Implements IEnumerable

#Region "Class Member"
    ''' <summary>
    ''' The COM-Class's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassId As String = "C198A772-885D-48EC-830E-69F636C653EF"
    ''' <summary>
    ''' Thge COM-Interface's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const InterfaceId As String = "72690A17-C613-4068-8D35-EBE294CAEF91"
    ''' <summary>
    ''' The COM-Event-Interface's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EventsId As String = "471E9F42-0424-4BFC-93EF-E3CFCCB3A3CF"

#Region "Members"
    ''' <summary>
    ''' Keyed by attribute name; enumeration returns values in Hashtable order, not sorted by
    ''' BExAttribute.Position.
    ''' </summary>
    Private pDic As IDictionary
    Private pDimension As BExDimension
#End Region

#End Region


#Region "Constructor"
    Friend Sub New(ByVal iDimension As BExDimension)
        pDimension = iDimension
        pDic = New Hashtable
    End Sub
#End Region

#Region "Class Methods"
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return pDic.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Only records for this dimension are taken, and for a repeated attribute name the first
    ''' record wins, so calling again with overlapping records adds nothing twice.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iAttributes() As BExDeSer_Atr)
        Dim oAttribute As BExAttribute
        Dim oInfoobject As BExDeSer_Atr

        For Each oInfoobject In iAttributes
            If oInfoobject.IOBJNM = pDimension.InfoObject Then
                oAttribute = New BExAttribute(Me)
                oAttribute.CreateFromDeSer(oInfoobject)
                ' AttributeName was copied from ATTRINM in BExAttribute.CreateFromDeSer, so this
                ' check tests the same key that is added below.
                If Not pDic.Contains(oAttribute.AttributeName) Then
                    pDic.Add(oInfoobject.ATTRINM, oAttribute)
                End If
            End If
        Next
    End Sub

    Friend Function Serialize(ByVal iOnlyResult As Boolean) As BExDeSer_Atr()
        Dim oResult As BExDeSer_Atr()
        Dim nIndex As Integer = 0

        Dim oAttribute As BExAttribute

        ' With the parts switch on, the table is synchronized first and hidden attributes are left
        ' out; for example, three attributes with one hidden give an array of two.
        If BExUtil.isActiveANA_SERIALIZE_PARTS Then
            Synchonrize()
            Dim oVisAttr As New ArrayList
            For Each oAttribute In Me
                If oAttribute.Visible Then
                    oVisAttr.Add(oAttribute)
                End If
            Next
            oResult = CType(Array.CreateInstance(GetType(BExDeSer_Atr), oVisAttr.Count), BExDeSer_Atr())
            For Each oAttribute In oVisAttr
                oResult(nIndex) = oAttribute.Serialize(iOnlyResult)
                nIndex += 1
            Next
        Else
            ' Me.Count calls Synchonrize, which returns at once here because the switch is off, so
            ' the array length matches the entries enumerated next.
            oResult = CType(Array.CreateInstance(GetType(BExDeSer_Atr), Me.Count), BExDeSer_Atr())
            For Each oAttribute In Me
                oResult(nIndex) = oAttribute.Serialize(iOnlyResult)
                nIndex += 1
            Next
        End If

        Return oResult
    End Function

    Private pSynchronized As Boolean = False
    Friend Sub Synchonrize()
        ' The early exits leave pSynchronized false, so a later call tries again, for example once
        ' the data provider is online.
        If pSynchronized = True Then
            Return
        ElseIf Not BExUtil.isActiveANA_SERIALIZE_PARTS Then
            Return
        ElseIf Dimension.Request.DataProvider.Online = False Then
            Return
        Else


            Dim oParam As New BExParameter

            oParam.Add("CMD", "GET_TEMPLATE")
            oParam.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
            oParam.Add("DATA_PROVIDER", 0, pDimension.Request.DataProvider.Name)
            oParam.Add("PROCESS_DATA_PROVIDER", pDimension.Request.DataProvider.Name)
            oParam.Add("DIMENSION", pDimension.InfoObject)
            oParam.Add("SERIALIZE_PARTS", "X")
            oParam.Add("SERIALIZE_REQ_ATTR", "X")
            oParam.Add("DATE_MASK", Dimension.Request.DataProvider.Application.DateMask.ToUpper)
            Dim sResult As String = ""
            Dim aBuffer(0) As Byte

            ' The backend's XML answer comes back in sResult; aBuffer is not read afterwards.
            pDimension.Request.DataProvider.Application.BackendCall(oParam.ToString, sResult, aBuffer, False)
            'Get XML Doc
            Dim oXML As New XmlDocument()
            Dim oXMLList As XmlNodeList
            Dim sXML As String
            Dim oXMLReader As XmlTextReader
            Dim oXMLSerializer As Xml.Serialization.XmlSerializer
            Dim oPage As New BExDeSer_Page
            Dim oDP As BExDeSer_DataProvider
            Dim oAtr As BExDeSer_Atr
            Dim aReqAtr() As BExDeSer_Atr


            Dim oReqAttrs As New ArrayList
            Try
                ' If parsing fails, the error is wrapped and pSynchronized stays false, so the
                ' next Count or Serialize repeats the backend call.
                oXML.LoadXml(sResult)
            Catch ex As XmlException
                Throw New Exception("CritialProgramError", ex)
            End Try


            'All pages
            oXMLList = oXML.GetElementsByTagName("PAGE")

            'All data providers in this page
            If oXMLList.Count > 0 Then
                'Create XML Reader for backend XML
                sXML = oXMLList.Item(0).OuterXml
                ' Only the first PAGE element is deserialized; if there is none, nothing is added
                ' but the collection is still marked synchronized.
                oXMLReader = New XmlTextReader(sXML, XmlNodeType.Element, Nothing)
                'Get the xml serializer for the current page
                oXMLSerializer = New System.Xml.Serialization.XmlSerializer(oPage.GetType)

                oPage = CType(oXMLSerializer.Deserialize(oXMLReader), BExDeSer_Page)

                For Each oDP In oPage.DataProviders
                    If oDP.NAME = pDimension.Request.DataProvider.Name Then
                        For Each oAtr In oDP.Request.Attributes

                            If oAtr.IOBJNM = pDimension.InfoObject Then
                                oReqAttrs.Add(oAtr)
                            End If
                        Next
                    End If
                    ' This runs once per data provider in the page, each time with every matching
                    ' record gathered so far; the duplicate check in CreateFromDeSer keeps repeats
                    ' out of the table.
                    aReqAtr = CType(oReqAttrs.ToArray(GetType(BExDeSer_Atr)), BExDeSer_Atr())
                    CreateFromDeSer(aReqAtr)
                Next
            End If

            pSynchronized = True
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the dimension object of this attributes collection
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Dimension() As BExDimension
        Get
            Return pDimension
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of attributes in the collection
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            ' Synchronizing first means the count can grow between the first call and later ones.
            Synchonrize()
            Return pDic.Count
        End Get
    End Property


    ''' <summary>
    ''' Returns an BEXAttribure-Object for a given technical name
    ''' </summary>
    ''' <param name="iName">The string containing the technical name of the attribute</param>
    ''' <value>
    ''' <list type="bullet">
    ''' <item>
    ''' <c>string</c>
    ''' </item>
    ''' </list>
    ''' </value>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal iName As String) As BExAttribute
        Get
            Try
                ' A missing name gives Nothing from the Hashtable; a stored value of another type
                ' raises InvalidCastException, which is caught so the property also returns
                ' Nothing.
                Return CType(pDic.Item(iName), BExAttribute)
            Catch ex As InvalidCastException

            End Try
        End Get
    End Property


#End Region


End Class
