Option Strict On
Option Explicit On

Imports com.sap.bi.et.Communication

''' <summary>
''' Represents a dimension's attribute
''' </summary>
''' <remarks>
''' </remarks>
<ComClass(BExAttribute.ClassId, BExAttribute.InterfaceId, BExAttribute.EventsId)> Public Class BExAttribute

#Region "Class Member"
    ''' <summary>
    ''' The COM-Classe's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassId As String = "35C15B07-3A7B-4AD8-8020-F5293F2196DF"
    ''' <summary>
    ''' The COM-Interface's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const InterfaceId As String = "CFBA82AE-E9D5-4E8B-B758-4BA7A996FF64"
    ''' <summary>
    ''' The COM-Event-Interface's GUID
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EventsId As String = "2355F654-EC98-4BCE-8FE0-10BDE828B0B2"

#Region "Members"

    Private pATTRINM As String
    Private pAttributes As BExAttributes
    Private pAtr As BExDeSer_Atr
    Private pATTRITXT As String
    Private pELTUID As String
    Private pFLAT_POSIT As Integer
    Private pFLAT_S_DIR As BExSortDirection
    Private pFLAT_S_POSIT As Integer
    Private pFLAT_S_TYP As BExSortType
    Private pHidden As Boolean
    Private pIOBJPRSNT As BExPresentation
    Private pPosit As Integer
#End Region

#End Region

#Region "constructor"
    ''' <summary>
    ''' The owning collection is kept so that SetVisibility and SetPresentation can reach the
    ''' dimension, data provider and application through Attributes.
    ''' </summary>
    Friend Sub New(ByVal iAttributes As BExAttributes)
        pAttributes = iAttributes
    End Sub
#End Region

#Region "class methods"
    ''' <summary>
    ''' Call this before any property that reads pAtr, which includes Text, TextType and
    ''' Serialize. The record is kept as received, and the fields below are decoded copies of
    ''' it.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iAtr As BExDeSer_Atr)
        pAtr = iAtr

        pDimension = iAtr.IOBJNM
        pATTRINM = iAtr.ATTRINM
        pATTRITXT = iAtr.ATTRITXT
        pELTUID = iAtr.ELTUID
        ' A missing or empty FLAT_POSIT leaves the position at 0. A non-numeric value makes
        ' Integer.Parse throw.
        If Not iAtr.FLAT_POSIT Is Nothing Then
            If iAtr.FLAT_POSIT <> "" Then
                pFLAT_POSIT = Integer.Parse(iAtr.FLAT_POSIT)
            End If
        End If
        If Not iAtr.FLAT_S_POSIT Is Nothing Then
            If iAtr.FLAT_S_POSIT <> "" Then
                pFLAT_S_POSIT = Integer.Parse(iAtr.FLAT_S_POSIT)
            End If
        End If

        ' Any code other than A, D or H, including an empty one, becomes Unknown.
        Select Case iAtr.FLAT_S_DIR
            Case "A" : pFLAT_S_DIR = BExSortDirection.Ascending
            Case "D" : pFLAT_S_DIR = BExSortDirection.Descending
            Case "H" : pFLAT_S_DIR = BExSortDirection.Hierarchy
            Case Else : pFLAT_S_DIR = BExSortDirection.Unknown
        End Select

        ' No code maps to Hierarchy or Slicer here, so after loading FlatSortType is only ever
        ' Key, Text, Value, Selection or Unknown.
        Select Case iAtr.FLAT_S_TYP
            Case "K" : pFLAT_S_TYP = BExSortType.Key
            Case "T" : pFLAT_S_TYP = BExSortType.Text
            Case "W" : pFLAT_S_TYP = BExSortType.Value
            Case "S" : pFLAT_S_TYP = BExSortType.Selection
            Case Else : pFLAT_S_TYP = BExSortType.Unknown
        End Select

        ' Only the exact value "X" hides the attribute. Anything else, including an empty
        ' value, leaves it visible.
        If iAtr.HIDDEN = "X" Then
            pHidden = True
        Else
            pHidden = False
        End If

        ' Several codes collapse into one presentation, and the text length they carry is lost
        ' here. TextType recovers it from the raw code. For example, "C" gives TextKey here
        ' and Middle in TextType. LongText, MediumText, NoDisplay and undefined are never
        ' produced. Unrecognised codes fall back to Key.
        Select Case iAtr.IOBJPRSNT
            Case "0" : pIOBJPRSNT = BExPresentation.KeyText
            Case "1" : pIOBJPRSNT = BExPresentation.Text
            Case "2" : pIOBJPRSNT = BExPresentation.Key
            Case "3" : pIOBJPRSNT = BExPresentation.TextKey
            Case "4" : pIOBJPRSNT = BExPresentation.Text
            Case "5" : pIOBJPRSNT = BExPresentation.Text
            Case "B" : pIOBJPRSNT = BExPresentation.TextKey
            Case "C" : pIOBJPRSNT = BExPresentation.TextKey
            Case "D" : pIOBJPRSNT = BExPresentation.TextKey
            Case "E" : pIOBJPRSNT = BExPresentation.KeyText
            Case "7" : pIOBJPRSNT = BExPresentation.Text
            Case Else : pIOBJPRSNT = BExPresentation.Key
        End Select
        ' Unlike the flat positions, POSIT is parsed without a check, so a missing or empty
        ' value throws here.
        pPosit = Integer.Parse(iAtr.POSIT)
    End Sub

    ''' <summary>
    ''' Text-length support is fetched from the server at most once per attribute, on the first
    ''' Supports* call.
    ''' </summary>
    Private pCobProFetched As Boolean = False
    Private psCObPro As com.sap.bi.et.Communication.RZX0.RSZ_X_COBPRO
    Private psCobProTAble As com.sap.bi.et.Communication.RZX0.RSZ_X_COBPROTable


    ''' <summary>
    ''' The fetch is keyed by the attribute's technical name. A non-zero error code throws
    ''' before the flag is set, so a later call tries again.
    ''' </summary>
    Friend Sub FetchCobPro()
        If pCobProFetched Then
            Return
        Else
            Dim nError As Integer
            CommunicationFactory.RZX0.rszxSingleInfoObjectGet(pATTRINM, Nothing, psCobProTAble, Nothing, nError)
            If Not nError = 0 Then
                Throw New Exception("CobProGet FAiled!")
            End If
            Dim oRow As rzx0.RSZ_X_COBPRO
            ' Only the first returned row is used.
            For Each oRow In psCobProTAble
                psCObPro = oRow
                Exit For
            Next
            pCobProFetched = True
        End If


    End Sub

    ''' <summary>
    ''' With iOnlyResult the returned record has ATTRITXT set to an empty string. Otherwise the
    ''' stored record is returned as loaded.
    ''' </summary>
    Friend Function Serialize(ByVal iOnlyResult As Boolean) As BExDeSer_Atr
        If iOnlyResult Then
            Dim oAtr As BExDeSer_Atr = pAtr
            oAtr.ATTRITXT = ""
            Return oAtr
        Else
            Return pAtr
        End If
    End Function
#End Region

#Region "Properties"

    ''' <summary>
    ''' Sends ACTIVE "X" to show the attribute and an empty value to hide it. Visible is not
    ''' changed here; it keeps the value from the last load.
    ''' </summary>
    Public Sub SetVisibility(ByVal iValue As Boolean)
        Dim oParam As New BExParameter
        Dim sValue As String
        If iValue Then
            sValue = "X"
        Else
            sValue = ""
        End If
        oParam.Add("CMD", "SET_ATTRIBUTE")
        oParam.Add("IOBJNM", Attributes.Dimension.InfoObject)
        oParam.Add("ATTRINM", AttributeName)
        oParam.Add("DATA_PROVIDER", Attributes.Dimension.Request.DataProvider.Name)
        oParam.Add("ACTIVE", sValue)
        oParam.Add("WORKBOOK_NAME", Attributes.Dimension.Request.DataProvider.Application.Name)
        Attributes.Dimension.Request.DataProvider.Application.Process(oParam)
    End Sub


    ''' <summary>
    ''' The text type only matters for KeyText, Text and TextKey, and adds a suffix to the code:
    ''' Default none, Long _LG, Middle _MD, Short _SH. For example, Text with Middle sends
    ''' "TEXT_MD". Key ignores the text type. LongText, MediumText, NoDisplay and undefined send
    ''' no PRESENTATION at all.
    ''' </summary>
    Public Sub SetPresentation(ByVal iPresentation As BExPresentation, Optional ByVal iTextType As BExDimension.BExDimensionTextType = BExDimension.BExDimensionTextType.Default, Optional ByVal iPosition As Integer = 0)
        Dim oParam As New BExParameter

        oParam.Add("CMD", "SET_ATTRIBUTE")
        oParam.Add("IOBJNM", Attributes.Dimension.InfoObject)
        oParam.Add("ATTRINM", AttributeName)
        oParam.Add("DATA_PROVIDER", Attributes.Dimension.Request.DataProvider.Name)
        oParam.Add("WORKBOOK_NAME", Attributes.Dimension.Request.DataProvider.Application.Name)
        Select Case iPresentation
            Case BExAttribute.BExPresentation.Key
                oParam.Add("PRESENTATION", "KEY")
            Case BExAttribute.BExPresentation.KeyText
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        oParam.Add("PRESENTATION", "KEY_TEXT")
                    Case BExDimension.BExDimensionTextType.Long
                        oParam.Add("PRESENTATION", "KEY_TEXT_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        oParam.Add("PRESENTATION", "KEY_TEXT_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        oParam.Add("PRESENTATION", "KEY_TEXT_SH")
                End Select
            Case BExAttribute.BExPresentation.Text
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        oParam.Add("PRESENTATION", "TEXT")
                    Case BExDimension.BExDimensionTextType.Long
                        oParam.Add("PRESENTATION", "TEXT_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        oParam.Add("PRESENTATION", "TEXT_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        oParam.Add("PRESENTATION", "TEXT_SH")
                End Select
            Case BExAttribute.BExPresentation.TextKey
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        oParam.Add("PRESENTATION", "TEXT_KEY")
                    Case BExDimension.BExDimensionTextType.Long
                        oParam.Add("PRESENTATION", "TEXT_KEY_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        oParam.Add("PRESENTATION", "TEXT_KEY_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        oParam.Add("PRESENTATION", "TEXT_KEY_SH")
                End Select
        End Select
        ' POSITION is only sent for values above 0, so the default of 0 omits it.
        If iPosition > 0 Then
            oParam.Add("POSITION", iPosition.ToString)
        End If
        ' ACTIVE is always "X", the same value SetVisibility sends to show the attribute.
        oParam.Add("ACTIVE", "X")
        Attributes.Dimension.Request.DataProvider.Application.Process(oParam)

    End Sub

    ''' <summary>
    ''' Returns the attribute's name
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AttributeName() As String
        Get
            Return pATTRINM
        End Get
    End Property


    ''' <summary>
    ''' Returns the BExAttributes collection object
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Attributes() As BExAttributes
        Get
            Return pAttributes
        End Get
    End Property


    ''' <summary>
    ''' Returns the dimension name
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Dimension() As String
        Get
            Return pDimension
        End Get
    End Property

    ''' <summary>
    ''' Returns the element's UID (accessible via the BExObjects walker under GETC / ELTUID )
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ElementUniqueId() As String
        Get
            Return pELTUID
        End Get
    End Property


    ''' <summary>
    ''' Returns the position of the dimension in rows and columns art report
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FlatPosition() As Integer
        Get
            Return pFLAT_POSIT
        End Get
    End Property


    ''' <summary>
    ''' Returns the position of the dimension in the sort table of rows and columns market report
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FlatSortPosition() As Integer
        Get
            Return pFLAT_S_POSIT
        End Get
    End Property


    ''' <summary>
    ''' Returns the kind of sorting  of the dimension in rows and columns market report
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FlatSortType() As BExSortType
        Get
            Return pFLAT_S_TYP
        End Get
    End Property


    ''' <summary>
    ''' Returns the position of the initial display. This property indicates the order of the attributes in the attribute specification of attribute specification. 
    ''' The system arranges the attributes in ascending order according to this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Position() As Integer
        Get
            Return pPosit
        End Get
    End Property


    ''' <summary>
    ''' Returns the presentation mode 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Presentation() As BExPresentation
        Get
            Return pIOBJPRSNT
        End Get
    End Property


    ''' <summary>
    ''' Returns the sort direction
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FlatSortDirection() As BExSortDirection
        Get
            Return pFLAT_S_DIR
        End Get
    End Property
    ''' <summary>
    ''' Gets whether the attribute has a short text available
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsShortText() As Boolean
        Get
            ' The first access goes to the server and throws if that call fails.
            If Not pCobProFetched Then
                Me.FetchCobPro()
            End If
            ' Only "X" counts as available.
            If psCObPro.TXTSHFL = "X" Then Return True Else Return False
        End Get

    End Property
    ''' <summary>
    ''' Gets whether the attribute has a middel text available
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsMiddleText() As Boolean
        Get
            If Not pCobProFetched Then
                Me.FetchCobPro()
            End If
            If psCObPro.TXTMDFL = "X" Then Return True Else Return False
        End Get

    End Property
    ''' <summary>
    ''' Wether the InfoObject supports long text available
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsLongText() As Boolean
        Get
            If Not pCobProFetched Then
                Me.FetchCobPro()
            End If
            If psCObPro.TXTLGFL = "X" Then Return True Else Return False
        End Get

    End Property

    Public ReadOnly Property SupportsText() As Boolean
        Get
            ' Or does not short-circuit, so all three flags are read. The server is still
            ' called only once, because of the fetch flag.
            Return SupportsLongText Or SupportsMiddleText Or SupportsShortText
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            ' With no text, the technical name is returned wrapped in double quotes, so a name
            ' ABC gives "ABC" including the quotes. The check uses the stored record, while
            ' the text returned comes from the copy taken at load time.
            If pAtr.ATTRITXT = "" Then
                Return """" & pAtr.ATTRINM & """"
            Else
                Return pATTRITXT
            End If
        End Get

    End Property

    ''' <summary>
    ''' Reads the raw presentation code so that, together with Presentation, it can be passed
    ''' back to SetPresentation. For example, code "C" gives TextKey with Middle, which is sent
    ''' as "TEXT_KEY_MD". Codes 0 to 3 and unknown codes give Default.
    ''' </summary>
    Public ReadOnly Property TextType() As BExDimension.BExDimensionTextType
        Get
            Select Case pAtr.IOBJPRSNT
                Case "0" : Return BExDimension.BExDimensionTextType.Default
                Case "1" : Return BExDimension.BExDimensionTextType.Default
                Case "2" : Return BExDimension.BExDimensionTextType.Default
                Case "3" : Return BExDimension.BExDimensionTextType.Default
                Case "4" : Return BExDimension.BExDimensionTextType.Long
                Case "5" : Return BExDimension.BExDimensionTextType.Middle
                Case "B" : Return BExDimension.BExDimensionTextType.Short
                Case "C" : Return BExDimension.BExDimensionTextType.Middle
                Case "D" : Return BExDimension.BExDimensionTextType.Long
                Case "E" : Return BExDimension.BExDimensionTextType.Short
                Case "7" : Return BExDimension.BExDimensionTextType.Short
                Case Else : Return BExDimension.BExDimensionTextType.Default
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Returns if the attribute is visible
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Visible() As Boolean
        Get
            Return Not pHidden
        End Get
    End Property

    ''' <summary>
    ''' The presentation values
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExPresentation
        ''' <summary>
        ''' Displays the key about the text
        ''' </summary>
        ''' <remarks></remarks>
        KeyText = 0
        ''' <summary>
        ''' Displays the text
        ''' </summary>
        ''' <remarks></remarks>
        Text = 1
        ''' <summary>
        ''' Displays the key
        ''' </summary>
        ''' <remarks></remarks>
        Key = 2
        ''' <summary>
        ''' These values are exposed to COM callers as numbers, so renumbering changes what
        ''' clients see.
        ''' </summary>
        TextKey = 3
        LongText = 4
        MediumText = 5
        ''' <summary>
        ''' CreateFromDeSer never yields NoDisplay or undefined.
        ''' </summary>
        NoDisplay = 6
        undefined = 7
    End Enum

    ''' <summary>
    ''' Returns the kind of sorting of the attribute
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExSortType
        ''' <summary>
        ''' Sort by key
        ''' </summary>
        ''' <remarks></remarks>
        Key = 1
        ''' <summary>
        ''' Sort by text
        ''' </summary>
        ''' <remarks></remarks>
        Text
        ''' <summary>
        ''' Sort by value
        ''' </summary>
        ''' <remarks></remarks>
        Value
        ''' <summary>
        ''' Sort hierarchically
        ''' </summary>
        ''' <remarks></remarks>
        Hierarchy
        ''' <summary>
        ''' Sort by selectio order
        ''' </summary>
        ''' <remarks></remarks>
        Selection
        ''' <summary>
        ''' The members without explicit values count on from Key = 1: Slicer is 6 and Unknown
        ''' is 7.
        ''' </summary>
        Slicer
        Unknown
    End Enum

    ''' <summary>
    ''' The sort directions
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BExSortDirection
        ''' <summary>
        ''' Sort ascending
        ''' </summary>
        ''' <remarks></remarks>
        Ascending = 1
        ''' <summary>
        ''' Sort descending
        ''' </summary>
        ''' <remarks></remarks>
        Descending
        ''' <summary>
        ''' Hierarchy is 3 and Unknown is 4. CreateFromDeSer uses Unknown for any unrecognised
        ''' code.
        ''' </summary>
        Hierarchy
        Unknown
    End Enum

#End Region

    ''' <summary>
    ''' Holds the dimension's technical name from IOBJNM, not the BExDimension object that the
    ''' collection holds.
    ''' </summary>
    Private pDimension As String
End Class
