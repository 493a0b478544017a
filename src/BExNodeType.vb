' Wraps one deserialized node-type record of a dimension and exposes its name, its display text,
' and a presentation and text type decoded from the one-character code in CHAPRSNT. The
' text-support flags load lazily. The first read of any Supports property calls FetchCobPro, which
' queries the backend once through CommunicationFactory.RZX0 and caches the first returned row for
' later reads. SetPresentation works the other way. It builds a BExParameter command from the
' chosen presentation and text type plus the dimension, data provider and workbook identifiers,
' and passes it to the application's Process method.
Imports com.sap.bi.et.Communication
Public Class BExNodeType
    Private pNodeType As BExDeSer_NodeType
    Private pDimension As BExDimension

    Private pCobProFetched As Boolean = False
    Private psCObPro As Communication.RZX0.RSZ_X_COBPRO
    Private psCobProTAble As Communication.RZX0.RSZ_X_COBPROTable
    Public ReadOnly Property Name As String
        Get
            Return pNodeType.NCHANM
        End Get
    End Property
    Public ReadOnly Property Dimension As BExDimension
        Get
            Return pDimension
        End Get
    End Property
    Public ReadOnly Property Presentation As BExAttribute.BExPresentation
        Get
            ' Several codes share a result (for example "1", "4" and "5" all give Text), and any
            ' code not listed falls back to Key instead of failing.
            Select Case pNodeType.CHAPRSNT
                Case "6"
                    Return BExAttribute.BExPresentation.NoDisplay
                Case "0"
                    Return BExAttribute.BExPresentation.KeyText
                Case "1"
                    Return BExAttribute.BExPresentation.Text
                Case "2"
                    Return BExAttribute.BExPresentation.Key
                Case "3"
                    Return BExAttribute.BExPresentation.TextKey
                Case "4"
                    Return BExAttribute.BExPresentation.Text
                Case "5"
                    Return BExAttribute.BExPresentation.Text

                Case "B" 'BEX_BA_NODE_PRESENTATION_BINARRAY_SHORT_KY()
                    Return BExAttribute.BExPresentation.TextKey
                Case "C" 'BEX_BA_NODE_PRESENTATION_BINARRAY_MIDDLE_KY()
                    Return BExAttribute.BExPresentation.TextKey
                Case "D" 'BEX_BA_NODE_PRESENTATION_BINARRAY_LONG_KY()
                    Return BExAttribute.BExPresentation.TextKey

                Case "E" ''BEX_BA_NODE_PRESENTATION_BINARRAY_SHORT_NOKY()
                    Return BExAttribute.BExPresentation.KeyText
                Case "7" ''BEX_BA_NODE_PRESENTATION_BINARRAY_MIDDLE_NOKY()
                    Return BExAttribute.BExPresentation.Text
                Case "F" ''BEX_BA_NODE_PRESENTATION_BINARRAY_LONG_NOKY()
                    Return BExAttribute.BExPresentation.KeyText

                Case "G" ''ex UP_CHARBYTE_OR_TEXT_PRESENTATIO;
                    Return BExAttribute.BExPresentation.KeyText

                Case Else
                    Return BExAttribute.BExPresentation.Key
            End Select
        End Get
    End Property
    Public ReadOnly Property SupportsShortText() As Boolean
        Get
            ' If FetchCobPro throws, the flag stays False, so the next read tries the query again.
            If pCobProFetched = False Then FetchCobPro()
            ' Only the exact value "X" counts as supported; any other value gives False.
            If psCObPro.TXTSHFL = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property SupportsMiddleText As Boolean
        Get
            If pCobProFetched = False Then FetchCobPro()
            If psCObPro.TXTMDFL = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property SupportsLongText As Boolean
        Get
            If pCobProFetched = False Then FetchCobPro()
            If psCObPro.TXTLGFL = "X" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property SupportsText() As Boolean
        Get
            ' Or does not short-circuit, so all three getters run, but only the first of them can
            ' trigger the backend query.
            Return SupportsLongText() Or SupportsMiddleText() Or SupportsShortText()
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            ' With no text, the technical name is shown in single quotes, e.g. a name ABC gives
            ' 'ABC'.
            If pNodeType.IOBJTXT <> String.Empty Then
                Return pNodeType.IOBJTXT
            Else
                Return "'" & Name & "'"
            End If
        End Get
    End Property
    Public ReadOnly Property TextType As BExDimension.BExDimensionTextType
        Get
            ' Unlike Presentation, an unlisted code throws here rather than defaulting. For
            ' example, code "D" gives Presentation TextKey and TextType Long, which
            ' SetPresentation would send back as "TEXT_KEY_LG".
            Select Case pNodeType.CHAPRSNT
                Case "6", "0", "1", "2", "3"
                    Return BExDimension.BExDimensionTextType.Default
                Case "4", "D", "G" 'wording for "long" or "default"
                    Return BExDimension.BExDimensionTextType.Long
                Case "B", "E", "7" 'wording for "Short"
                    Return BExDimension.BExDimensionTextType.Short
                Case "C", "5", "F" 'wording for "Middle" or "default"
                    Return BExDimension.BExDimensionTextType.Middle
                Case Else
                    Throw New System.Exception("Invalid IobjPrsnt in BExDimension, TextType")
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The dimension is kept so SetPresentation can reach the request, data provider and
    ''' application through it; nothing is queried at construction.
    ''' </summary>
    Friend Sub New(ByVal iDimension As BExDimension, ByVal iNodeType As BExDeSer_NodeType)
        Me.pNodeType = iNodeType
        Me.pDimension = iDimension
    End Sub
    Friend Sub FetchCobPro()
        If pCobProFetched = True Then
            Exit Sub
        End If
        Dim ri As Integer
        ' The call fills psCobProTAble and reports its status in ri; a nonzero status throws
        ' before the cached flag is set.
        CommunicationFactory.RZX0.rszxSingleInfoObjectGet(pNodeType.NCHANM, Nothing, psCobProTAble, Nothing, ri)
        If ri <> 0 Then
            Throw New Exception("CobProGet FAiled!")
        End If
        ' find Attribute and set it's propertys
        For Each lCobPro As Communication.RZX0.RSZ_X_COBPRO In psCobProTAble
            psCObPro = lCobPro
            Exit For
        Next
        ' Set last, so that any failure above leaves the object ready to query again.
        pCobProFetched = True

    End Sub
    ''' <summary>
    ''' The text type only matters for KeyText, Text and TextKey; Key ignores it, and for NoDisplay
    ''' the Select adds no PRESENTATION entry.
    ''' </summary>
    Public Sub SetPresentation(ByVal iPresentation As BExAttribute.BExPresentation, ByVal iTextType As BExDimension.BExDimensionTextType)
        ' Set + Save Attribute-Presentation
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "SET_PRESENTATION")
        lParameter.Add("IOBJNM", pDimension.InfoObject)
        lParameter.Add("NODE_IOBJNM", Me.Name)
        ' Dimension returns the same object as pDimension, so both paths lead to one request and
        ' data provider.
        lParameter.Add("DATA_PROVIDER", Dimension.Request.DataProvider.Name)
        lParameter.Add("WORKBOOK_NAME", Dimension.Request.DataProvider.Application.Name)
        Select Case iPresentation
            Case BExAttribute.BExPresentation.Key
                lParameter.Add("PRESENTATION", "KEY")
            Case BExAttribute.BExPresentation.KeyText
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        lParameter.Add("PRESENTATION", "KEY_TEXT")
                    Case BExDimension.BExDimensionTextType.Long
                        lParameter.Add("PRESENTATION", "KEY_TEXT_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        lParameter.Add("PRESENTATION", "KEY_TEXT_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        lParameter.Add("PRESENTATION", "KEY_TEXT_SH")
                End Select
            Case BExAttribute.BExPresentation.Text
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        lParameter.Add("PRESENTATION", "TEXT")
                    Case BExDimension.BExDimensionTextType.Long
                        lParameter.Add("PRESENTATION", "TEXT_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        lParameter.Add("PRESENTATION", "TEXT_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        lParameter.Add("PRESENTATION", "TEXT_SH")
                End Select
            Case BExAttribute.BExPresentation.TextKey
                Select Case iTextType
                    Case BExDimension.BExDimensionTextType.Default
                        lParameter.Add("PRESENTATION", "TEXT_KEY")
                    Case BExDimension.BExDimensionTextType.Long
                        lParameter.Add("PRESENTATION", "TEXT_KEY_LG")
                    Case BExDimension.BExDimensionTextType.Middle
                        lParameter.Add("PRESENTATION", "TEXT_KEY_MD")
                    Case BExDimension.BExDimensionTextType.Short
                        lParameter.Add("PRESENTATION", "TEXT_KEY_SH")
                End Select
        End Select
        ' ACTIVE "X" is sent with every command, whatever presentation was chosen.
        lParameter.Add("ACTIVE", "X")
        ' Process carries out the change, but pNodeType is not updated, so Presentation and
        ' TextType on this object still report the old code afterwards.
        Dimension.Request.DataProvider.Application.Process(lParameter)
    End Sub

End Class
