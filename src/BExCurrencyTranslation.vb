' Keeps a process-wide cache of currencies and currency translations read from the backend. The
' shared constructor fills the cache if a connection already exists, and it subscribes to
' main-connection changes so that each later connect reloads it. LoadFromBackend sends a
' GET_CURRENCY_TRANSLATION request and passes the reply to CreateFromXML. CreateFromXML
' deserializes the first PAGE element and replaces both shared arrays as whole arrays. Callers
' read the arrays through Currencies and Translations.
Option Explicit On

Imports System.Xml
Imports System.Collections
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication

Public Class BExCurrencyTranslation

	''' <summary>
	''' Stays Nothing until the first load, so Currencies returns Nothing before any connection has
	''' been made.
	''' </summary>
	Private Shared psCurrencies() As BExCurrency
	''' <summary>
	''' Starts as an empty array, so Translations can loop over it safely before anything is loaded.
	''' </summary>
	Private Shared psTranslation() As BExTranslation = New BExTranslation() {}

    Public Class BExTranslation
        Private pName, pText, pTargetCurrency As String
        Friend Sub New(ByVal iName As String, ByVal iText As String, ByVal iTargetCurrency As String)
            pName = iName
            pText = iText
            pTargetCurrency = iTargetCurrency
            ' A blank text falls back to the name in double quotes, e.g. name X1 with no text
            ' gives "X1".
            If pText = "" Then
                pText = Chr(34) & pName & Chr(34)
            End If
        End Sub
        ReadOnly Property Name() As String
            Get
                Return pName
            End Get
        End Property
        ReadOnly Property TargetCurrency() As String
            Get
                Return pTargetCurrency
            End Get
        End Property
        ReadOnly Property Text() As String
            Get
                Return pText
            End Get
        End Property
    End Class

    Public Class BExCurrency
        Private pName, pText As String
        Friend Sub New(ByVal iName As String, ByVal iText As String)
            pName = iName
            pText = iText
            If pText = "" Then
                pText = Chr(34) & iName & Chr(34)
            End If
        End Sub
        ReadOnly Property Name() As String
            Get
                Return pName
            End Get
        End Property
        ReadOnly Property Text() As String
            Get
                Return pText
            End Get
        End Property
    End Class

	Public Shared ReadOnly Property Currencies() As BExCurrency()
		Get
			Return psCurrencies
		End Get
	End Property

	Public Shared ReadOnly Property Translations( _
	  ByVal iCurrency As String) As BExTranslation()
		Get
			Dim lArray As New ArrayList
			Dim lTranslation As BExTranslation
			For Each lTranslation In psTranslation
				' Translations with an empty target currency match every currency. For example,
				' entries with targets "A", "" and "B" give two results for "A": the one for "A"
				' and the blank one.
				If lTranslation.TargetCurrency = iCurrency Or lTranslation.TargetCurrency = String.Empty Then
					lArray.Add(lTranslation)
				End If
			Next

			Return CType(lArray.ToArray(GetType(BExTranslation)), _
			  BExTranslation())
		End Get
	End Property

	''' <summary>
	''' Runs once, on first use of the class, so loading depends on the connection state at that
	''' moment.
	''' </summary>
	Shared Sub New()
		If CommunicationFactory.Connected Then
			LoadFromBackend()
		End If
		AddHandler CommunicationFactory.MainConnectionChanged, _
		  AddressOf ConnectionChanged
	End Sub

	Private Shared Sub ConnectionChanged( _
		  ByVal iArgs As com.sap.bi.et.Communication. _
		  BExCommunicationEventArgs)
		If CommunicationFactory.Connected Then
			LoadFromBackend()
		End If
	End Sub

    Private Shared Sub CreateFromXML(ByVal iString As String)
        Dim lDocument As New XmlDocument
        Dim lNodeList As XmlNodeList
        Dim lXMLString As String
        Dim lReader As XmlTextReader
        Dim lSerializer As XmlSerializer
        Dim itm As Object
        Dim iCurrency As BExDeSer_Currency
        Dim iTranslation As BExDeSer_Translation
        Dim lCurrency As BExCurrency
        Dim lTranslation As BExTranslation
        Dim lArray As New ArrayList

        Dim lCurTransArr As New BExDeSer_CurTransl

        lDocument.LoadXml(iString)

        lNodeList = lDocument.GetElementsByTagName("PAGE")

        If lNodeList.Count > 0 Then
            lXMLString = lNodeList.Item(0).OuterXml

            ' The fragment reader treats the PAGE element's outer XML as the root, which is what
            ' the serializer expects for BExDeSer_CurTransl.
            lReader = New XmlTextReader(lXMLString, XmlNodeType.Element, Nothing)

            lSerializer = New XmlSerializer(GetType(BExDeSer_CurTransl))
            itm = lSerializer.Deserialize(lReader)
            If itm Is Nothing Then
                lCurTransArr = New BExDeSer_CurTransl
            Else
                lCurTransArr = CType(itm, BExDeSer_CurTransl)
            End If
        End If

        'currencies by deserializing
        For Each iCurrency In lCurTransArr.Currencies
            lCurrency = New BExCurrency( _
            iCurrency.WAERS, iCurrency.TXTLG)
            ' Currencies with an empty code are dropped, but translations below are kept whatever
            ' their fields hold.
            If lCurrency.Name <> "" Then
                lArray.Add(lCurrency)
            End If
        Next

        ' A new array is assigned rather than the old one being changed, so an array returned
        ' earlier by Currencies keeps its old contents.
        psCurrencies = CType(lArray.ToArray(GetType(BExCurrency)), BExCurrency())

        'translations by deserializing
        lArray = New ArrayList
        For Each iTranslation In lCurTransArr.Translation
            lTranslation = New BExTranslation( _
              iTranslation.CTTNM, iTranslation.TXTLG, _
              iTranslation.TCUR)
            lArray.Add(lTranslation)
        Next

        psTranslation = CType(lArray.ToArray(GetType(BExTranslation)), BExTranslation())
    End Sub

    Private Shared Sub LoadFromBackend()
        Dim lParam As New BExParameter
        Dim lResponse As String = ""
        Dim lData() As Byte = New Byte(0) {}

        lParam.Add("APPLICATION", "SERVICES")
        lParam.Add("CMD", "GET_CURRENCY_TRANSLATION")

        BExApplication.StaticBackendCall(lParam.ToString, lResponse, lData)

        ' Only ArgumentNullException is caught and traced. Any other exception from parsing, such
        ' as a failure in LoadXml, reaches the caller.
        Try
            CreateFromXML(lResponse)
        Catch e As ArgumentNullException
            Trace.WriteLine("BExCurrencyTranslation.LoadFromBackend: " & _
              e.Message)
        End Try
    End Sub

End Class
