' Holds the filter of one dimension and sends filter changes to the server. The read side fills a
' sorted dictionary from deserialized condition and factor records; enumeration returns those
' filters, or, for a structure, filters built fresh from its visible members. The write side
' builds a BExParameter command, with values indexed from 1, and passes it to the application's
' Process. Most write paths first call ThrowServerStateNeeded. Two of them share the same mapping
' from MemberAccessMode to READ_MODE.
Option Strict On
Option Explicit On

''' <summary>Contains the filter settings of a <see cref="BExDimension" />.</summary>
<Microsoft.VisualBasic.ComClass(BExFilters.ClassId, BExFilters.InterfaceId, BExFilters.EventsId)> _
Public Class BExFilters
	Implements System.Collections.IEnumerable

	''' <summary>
	''' One filter value with an optional hierarchy node name and a sign; AddFilterValues and
	''' SetFilterValuesCharacteristics accept it alongside option lines and plain values.
	''' </summary>
	Public Structure BexFilterDescription
		Dim Value As String
		Dim NodeName As String
		Dim Sign As BExSign
	End Structure

	''' <summary>
	''' Result of parsing one typed filter string in ValidateDirectFilterInput: either ValueExternal
	''' is set, or the low/high pair is; Operation and Sign already hold the two-letter and
	''' one-letter server codes.
	''' </summary>
	Public Structure BExValidFilterInput
		Dim ValueExternal As String
		Dim ValueLowExternal As String
		Dim ValueHighExternal As String
		Dim Operation As String
		Dim Sign As String
	End Structure

	Public Enum BExSign As Integer
		Excluding
		Including
	End Enum

	Public Enum BExOperator As Integer
		Equal
		NotEqual
		Between
		NotBetween
		GreaterOrEqual
		GreaterThan
		LessThan
		LessOrEqual
	End Enum

	''' <summary>
	''' Appended by GetFilterText when the joined text would exceed the requested maximum length.
	''' </summary>
	Private Const cContinue As String = "..."
	Private Const cContypeFilter As Double = 3

#Region "Interface"

	''' <summary>
	''' These identifiers are passed to the ComClass attribute above, so they fix the COM identity
	''' that existing clients bind to.
	''' </summary>
	Public Const ClassId As String = "8B6BEEDB-406A-4951-8F12-9BB10DA7D05E"
	Public Const InterfaceId As String = "582100DD-9C88-433F-93EE-114E00996285"
	Public Const EventsId As String = "A419897F-5551-471F-B239-CADC595D2313"

	''' <summary>
	''' One select-option row; SignString and OperatorString turn the enums into the codes written
	''' as FILTER_SIGN and FILTER_OPERATOR.
	''' </summary>
	Public Structure BExSelectOptionLine
		Public Sign As BExSign
		Public [Operator] As BExOperator
		Public LowExt As String
		Public HighExt As String
		Public Low As String
		Public High As String

		''' <summary>
		''' Throws for any integer cast into BExSign that is neither declared member.
		''' </summary>
		Public ReadOnly Property SignString() As String
			Get
				Select Case Sign
					Case BExSign.Excluding
						Return "E"
					Case BExSign.Including
						Return "I"
					Case Else
						Throw New Exception("Invalid Sign: " + Sign.ToString())
				End Select
			End Get
		End Property

		''' <summary>
		''' Each of the eight BExOperator members maps to a two-letter code; any other value cast
		''' into the enum throws.
		''' </summary>
		Public ReadOnly Property OperatorString() As String
			Get
				Select Case [Operator]
					Case BExOperator.Between
						Return "BT"
					Case BExOperator.Equal
						Return "EQ"
					Case BExOperator.GreaterOrEqual
						Return "GE"
					Case BExOperator.GreaterThan
						Return "GT"
					Case BExOperator.LessOrEqual
						Return "LE"
					Case BExOperator.LessThan
						Return "LT"
					Case BExOperator.NotBetween
						Return "NB"
					Case BExOperator.NotEqual
						Return "NE"
					Case Else
						Throw New Exception("Invalid Operator: " + [Operator].ToString())
				End Select
			End Get
		End Property

	End Structure

	Public ReadOnly Property Count() As Integer
		Get
			Return pDic.Count
		End Get
	End Property

	''' <summary>
	''' Direct key lookup in the dictionary; keys come only from CreateFromDeSer, so for a structure
	''' this does not see the filters synthesized by GetEnumerator, and a missing key yields
	''' Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal iEltuid As String) As BExFilter
		Get
			Return CType(pDic(iEltuid), BExFilter)
		End Get
	End Property

	''' <summary>
	''' Walks the enumerator to position iIndex, so the cost grows with the index; a negative or
	''' too-large index falls through to Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BExFilter
		Get
			Dim mIndex As Integer      'declaration on purpose inside method. Used for iteration
			Dim mFilter As BExFilter
			' Enumerating Me goes through GetEnumerator, so order is dictionary key order, or
			' member order for a structure.
			For Each mFilter In Me
				If iIndex = mIndex Then
					Return mFilter
				End If
				mIndex += 1
			Next
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Dimension() As BExDimension
		Get
			Return pDimension
		End Get
	End Property

	''' <summary>
	''' Includes any keys given a numeric suffix for duplicates in CreateFromDeSer.
	''' </summary>
	Public ReadOnly Property FilterList() As System.Collections.ICollection
		Get
			Return pDic.Keys
		End Get
	End Property

	''' <summary>
	''' True for an empty filter as well, since the loop then finds nothing to reject.
	''' </summary>
	Public ReadOnly Property IsOnlySingleValues() As Boolean
		Get
			Dim actFilter As BExFilter
			' Structure filters are always treated as single values, because GetEnumerator builds
			' them all as Including/EQ.
			If pDimension.IsStructure Then
				Return True
			Else
				For Each actFilter In Me
					If actFilter.Sign <> BExSign.Including Or actFilter.Operator <> BExOperator.Equal Then
						Return False
					End If
				Next
				Return True
			End If
		End Get
	End Property

	''' <summary>Inserts multiple single values to the filter area of <see cref="BExDimension" />, not by setting a single value as a filter, 
	''' but by adding on top of existing filter(s). This method is only applicable to characteristics. To add members 
	''' to the filter area of structures, use <see cref="AddFilterValues" />.</summary>
	''' <param name="iValues">Characteristic values</param>
	''' <example>The following example demonstrates how to set all characteristic values of a dimension filter. As a first step, 
	''' all but one values are set as filter value. The <see cref="BExFilters.AddFilterValues" /> method is used to add the last value.
	''' <code language="vb">
	'''  Dim app As BExAnalyzer
	'''  app = new BExAnalyzer
	'''  app.Open("MyWorkbook.xls")  
	'''  Dim qa015 As BExQueryAction
	'''  qa015 = app.Workbooks(1).Worksheets(1).DataProviders(1).QueryActions("QA015")
	'''  Dim qa015fil As BExFilters
	'''  qa015fil = qa015.Dimension.Filters  
	'''  qa015fil.SetFilterValue("31.12.2008")
	'''  Dim lValues1 As New ArrayList()
	'''  lValues1.Add("30.11.2008")
	'''  lValues1.Add("31.10.2008")
	'''  lValues1.Add("30.09.2008")
	'''  lValues1.Add("31.08.2008")
	'''  qa015fil.AddFilterValues(lValues1)
	'''  Dim lValues2 As New ArrayList()
	'''  lValues2.Add("31.07.2008")
	'''  qa015fil.AddFilterValues (lValues2)
	'''  app.Workbooks(1).Close
	'''  app.Close()
	'''  app = Nothing
	''' </code>
	''' </example>
	Public Sub AddFilterValues(ByVal iValues As System.Collections.ICollection, Optional ByVal iCollapseAxis As Boolean = True)

		' Merges iValues into the current selection and then replaces the whole filter with the
		' merged list, rather than sending only the additions.
		Dim lObject As Object
		Dim lFilterValues As New ArrayList
		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()

		'Create dictionary of existing filter selections
		If Dimension.IsStructure Then
			' For a structure the starting list holds element UIDs of visible members; for a
			' characteristic it holds each existing filter's option line.
			Dim lMember As BExMember
			For Each lMember In Dimension.Members
				If lMember.Visiblity = BExMember.BExVisibility.Visible Then
					lFilterValues.Add(lMember.ElementUID)
				End If
			Next
		Else
			Dim lFilter As BExFilter
			For Each lFilter In Me
				lFilterValues.Add(lFilter.SelectOptionLine)
			Next
		End If

		For Each lObject In iValues
			If Dimension.IsStructure Then
				' A description with Excluding sign drops the first equal UID from the list;
				' ArrayList.Remove does nothing if the UID is absent.
				If TypeOf lObject Is BExFilters.BexFilterDescription Then
					If CType(lObject, BExFilters.BexFilterDescription).Sign = BExSign.Including Then
						lFilterValues.Add(CType(lObject, BExFilters.BexFilterDescription).Value)
					Else
						lFilterValues.Remove(CType(lObject, BExFilters.BexFilterDescription).Value)
					End If
				Else
					lFilterValues.Add(lObject)
				End If
			Else
				' Example: existing lines with LowExt "A" and "B", input Value "B" Excluding:
				' ContainsFilter is true and RemoveFilter drops line "B", leaving ["A"]. With
				' Including instead, the value is neither removed nor appended again.
				If Me.ContainsFilter(lObject, lFilterValues) Then
					Me.RemoveFilter(lObject, lFilterValues)
				Else
					lFilterValues.Add(lObject)
				End If
			End If
		Next

		' The merged list mixes option lines and raw input objects; SetFilterValues dispatches on
		' IsStructure, and the True argument marks plain values as external representation.
		Me.SetFilterValues(lFilterValues, True, False)
	End Sub

	''' <summary>
	''' Matches only when the list holds more than one entry. With a single line "A", an Excluding
	''' "A" is therefore appended instead of removing the last remaining line.
	''' </summary>
	Private Function ContainsFilter(ByVal iValue As Object, ByVal iList As ArrayList) As Boolean
		Dim lTest As Object
		For Each lTest In iList
			If TypeOf lTest Is BExFilters.BExSelectOptionLine Then
				If CType(lTest, BExFilters.BExSelectOptionLine).LowExt <> "" AndAlso CType(lTest, BExFilters.BExSelectOptionLine).HighExt = "" Then
					' Only single-value lines (low set, high empty) are compared, and only with
					' a BexFilterDescription; other input values are appended.
					If TypeOf iValue Is BExFilters.BexFilterDescription AndAlso CType(lTest, BExFilters.BExSelectOptionLine).LowExt = CType(iValue, BExFilters.BexFilterDescription).Value Then
						If iList.Count > 1 Then
							Return True
						End If
					End If
				End If
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Removes only on Excluding sign; the Exit Sub right after Remove stops the For Each before it
	''' could continue over the changed list.
	''' </summary>
	Private Sub RemoveFilter(ByVal iValue As Object, ByRef iList As ArrayList)
		Dim lTest As Object
		For Each lTest In iList
			If TypeOf lTest Is BExFilters.BExSelectOptionLine Then
				If CType(lTest, BExFilters.BExSelectOptionLine).LowExt = CType(iValue, BExFilters.BexFilterDescription).Value Then
					If CType(iValue, BExFilters.BexFilterDescription).Sign = BExSign.Excluding Then
						iList.Remove(lTest)
						Exit Sub
					End If
				End If
			End If
		Next
	End Sub

#End Region

#Region "Interface based on _BExFilters"

	Public Overloads Sub SetFilterValue(ByVal iValue As String)
		SetFilterValue(iValue, Nothing)
	End Sub

	''' <summary>
	''' Sends one value with index 1 and an empty collapse flag; a Nothing node name leaves
	''' FILTER_NODE_IOBJNM out of the command.
	''' </summary>
	Public Overloads Sub SetFilterValue(ByVal iValue As String, ByVal iNodeName As String)
		Dim lParameter As New BExParameter
		lParameter.Add("CMD", "SET_FILTER")

		lParameter.Add("FILTER_IOBJNM", 1, Dimension.InfoObject)
		lParameter.Add("FILTER_VALUE", 1, iValue)

		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()
		If iNodeName IsNot Nothing Then
			lParameter.Add("FILTER_NODE_IOBJNM", iNodeName)
		End If
		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("FILTER_COLLAPS", "")
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		pDimension.Request.DataProvider.Application.Process(lParameter)
	End Sub

	''' <summary>
	''' Case lIsStructure is Case True, so structures go to SetFilterValuesStructure, which has no
	''' external-representation option.
	''' </summary>
	Public Sub SetFilterValues(ByVal iValues As System.Collections.ICollection, ByVal iExternalRep As Boolean, ByVal iCollapseAxis As Boolean)
		Dim lIsStructure As Boolean = True
		Select Case Dimension.IsStructure
			Case False
				SetFilterValuesCharacteristics(iValues, iExternalRep, iCollapseAxis)
			Case lIsStructure
				SetFilterValuesStructure(iValues, iCollapseAxis)
		End Select
	End Sub

	''' <summary>
	''' Parses typed strings such as "&gt;=5", "10-20" or "]X[" into option rows and sends them with
	''' a READ_MODE.
	''' </summary>
	Public Sub SetFilterValuesExt(ByVal iValues As System.Collections.ICollection, Optional ByVal iCollapseAxis As Boolean = True)
		'new filter procedure --> use a new method and set the filtervalue directly
		Dim lParameter As New BExParameter
		Dim lValidFilterInput As BExValidFilterInput = Nothing
		Dim lCounter As Integer = 1

		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()

		' The newer command is used only when the server version check passes; otherwise the older
		' SET_FILTER command is used.
		If (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.CheckServerVersion("70011/0006")) Then
			lParameter.Add("CMD", "SET_FILTER_USER_INPUT")
		Else
			lParameter.Add("CMD", "SET_FILTER") ' back to the old variant
		End If

		' When the old-function flag is active, the raw strings are sent unparsed as external
		' values, reusing the parameter that already carries CMD.
		If BExUtil.isActiveANA_USE_OLD_FLTRFUNC Then
			ProcessOldDirectFilterInput(iValues, lParameter)
			Exit Sub
		End If


		' A Nothing result means some entry had neither operator nor value; the method then
		' returns without contacting the server.
		Dim result As ArrayList = ValidateDirectFilterInput(iValues)
		If result Is Nothing Then
			Exit Sub
		End If

		Dim currentValidInput As Object
		For Each currentValidInput In result

			lValidFilterInput = CType(currentValidInput, BExValidFilterInput)
			lParameter.Add("FILTER_IOBJNM", lCounter, Dimension.InfoObject)
			If lValidFilterInput.ValueExternal IsNot Nothing Then
				lParameter.Add("FILTER_VALUE_EXT", lCounter, lValidFilterInput.ValueExternal)
			Else
				lParameter.Add("FILTER_VALUE_LOW_EXT", lCounter, lValidFilterInput.ValueLowExternal)
				lParameter.Add("FILTER_VALUE_HIGH_EXT", lCounter, lValidFilterInput.ValueHighExternal)
			End If
			lParameter.Add("FILTER_OPERATOR", lCounter, lValidFilterInput.Operation)
			lParameter.Add("FILTER_SIGN", lCounter, lValidFilterInput.Sign)
			If iCollapseAxis Then
				lParameter.Add("FILTER_COLLAPS", lCounter, "X")
			Else
				lParameter.Add("FILTER_COLLAPS", lCounter, "")
			End If
			lCounter += 1
		Next

		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		' The collapse flag is written once per row and once without an index.
		If iCollapseAxis Then
			lParameter.Add("FILTER_COLLAPS", "X")
		Else
			lParameter.Add("FILTER_COLLAPS", "")
		End If

		' Query mode, or Default mode when filters already exist, reads "Q"; MasterData "M";
		' Attributes "A"; Dimension and every other case, including Default without filters, read
		' "D".
		If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Query _
			 Or (pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Default _
			 AndAlso pDimension.Filters.Count > 0) Then
			lParameter.Add("READ_MODE", "Q")
		Else
			If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.MasterData Then
				lParameter.Add("READ_MODE", "M")
			Else
				If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Dimension Then
					lParameter.Add("READ_MODE", "D")
				Else
					If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Attributes Then
						lParameter.Add("READ_MODE", "A")
					Else
						lParameter.Add("READ_MODE", "D")
					End If
				End If
			End If
		End If

		pDimension.Request.DataProvider.Application.Process(lParameter)

	End Sub

	''' <summary>
	''' Each string is scanned character by character. Outside braces, text before the first
	''' operator character (&lt;, &gt;, =, -) is the low part and text after it the high part.
	''' Inside braces every character is literal, so "{a-b}" gives EQ "a-b" while "{a}-{b}" gives BT
	''' with low "a" and high "b".
	''' </summary>
	Friend Function ValidateDirectFilterInput(ByVal iValues As System.Collections.ICollection) As ArrayList

		Dim result As New ArrayList
		Dim isExcluding As Boolean = False
		Dim IsComplex As Boolean = False
		Dim countAmpersand As Integer = 0
		Dim countClosing As Integer = 0
		Dim ampersandStart As Boolean = False
		Dim operatorOccured As Boolean = False

		' A single structure is reused for every entry; adding it to the ArrayList boxes a copy,
		' so later changes do not alter entries already added.
		Dim lValidFilterInput As New BExValidFilterInput
		For Each currentInputFilter As String In iValues
			' A leading "]" and trailing "[" mark an excluding value and are stripped before
			' parsing; "]X[" becomes "X" with sign "E".
			If currentInputFilter.Substring(0, 1) = "]" And currentInputFilter.Substring(currentInputFilter.Length - 1, 1) = "[" Then
				isExcluding = True
				currentInputFilter = currentInputFilter.Substring(1, currentInputFilter.Length - 2)
			Else
				isExcluding = False
			End If
			'#evaluation of the input string
			'# Identify whether there are "{"- and "}"-Signs in the string
			countAmpersand = CountCharacterInString(currentInputFilter, "{"c)
			countClosing = CountCharacterInString(currentInputFilter, "}"c)
			' Only exactly one or two brace pairs switch on literal mode; any other count treats
			' braces as ordinary characters.
			If (countAmpersand = 1 And countClosing = 1) Or (countAmpersand = 2 And countClosing = 2) Then		 'should be false if no pair of brace characters occurs 
				IsComplex = True
			Else
				IsComplex = False
			End If
			Dim lowPart As String = Nothing
			Dim highPart As String = Nothing
			Dim operatorPart As String = Nothing
			For Each crnChar As Char In currentInputFilter
				If (IsComplex And CType(crnChar, String) = "{") Then
					'#Change the start brace mode   
					ampersandStart = True
				ElseIf IsComplex And CType(crnChar, String) = "}" Then
					ampersandStart = False
				Else
					If (IsComplex And Not ampersandStart) Or Not IsComplex Then
						' Non-operator characters outside braces go to the low part until an
						' operator has been seen, then to the high part.
						If CType(crnChar, String) <> "<" And CType(crnChar, String) <> ">" And CType(crnChar, String) <> "=" And CType(crnChar, String) <> "-" Then
							If operatorPart Is Nothing Or operatorPart = "" Then
								lowPart &= CType(crnChar, String)
							Else
								highPart &= CType(crnChar, String)
							End If
						ElseIf CType(crnChar, String) = "<" Or CType(crnChar, String) = ">" Or CType(crnChar, String) = "=" Or CType(crnChar, String) = "-" Then
							If operatorPart Is Nothing Or operatorPart = "" Then
								operatorPart &= CType(crnChar, String)
							Else
								'# character falls into the sign operation part...--> first positive check
								If CType(crnChar, String) = "=" Then
									' Only "=" extends an operator already started, forming ">="
									' or "<="; any other operator character after it becomes part
									' of the high part.
									operatorPart &= CType(crnChar, String)
								Else
									highPart &= CType(crnChar, String)
								End If
							End If

						End If
					End If
					' Characters inside braces skip the operator test and are appended to
					' whichever part is current.
					If IsComplex And ampersandStart Then
						If (operatorPart Is Nothing Or operatorPart = "") Then
							lowPart &= CType(crnChar, String)
						Else
							highPart &= CType(crnChar, String)
						End If
					End If
				End If
			Next

			'end of foreach character in string

			'property flag setting/determination
			If isExcluding Then
				lValidFilterInput.Sign = "E"
			Else
				lValidFilterInput.Sign = "I"
			End If

			' "EQ" stays when the operator is "=" alone or any string not listed below.
			lValidFilterInput.Operation = "EQ"

			If Not operatorPart Is Nothing Then
				' Example ">=5": operator ">=", low part Nothing, high part "5", giving GE with
				' ValueExternal "5".
				Select Case operatorPart
					Case ">"
						lValidFilterInput.Operation = "GT"
					Case "<"
						lValidFilterInput.Operation = "LT"
					Case ">="
						lValidFilterInput.Operation = "GE"
					Case "<="
						lValidFilterInput.Operation = "LE"
					Case "-"
						lValidFilterInput.Operation = "BT"
				End Select

				' Both parts set, as in "10-20", produce a low/high pair; VB compares a Nothing
				' string equal to "", so a missing low part counts as empty.
				If highPart <> "" And lowPart <> "" Then
					lValidFilterInput.ValueLowExternal = lowPart
					lValidFilterInput.ValueHighExternal = highPart
					lValidFilterInput.ValueExternal = Nothing
				ElseIf highPart <> "" And lowPart = "" Then
					lValidFilterInput.ValueExternal = highPart
					lValidFilterInput.ValueLowExternal = Nothing
					lValidFilterInput.ValueHighExternal = Nothing
				Else
					lValidFilterInput.ValueExternal = lowPart
					lValidFilterInput.ValueLowExternal = Nothing
					lValidFilterInput.ValueHighExternal = Nothing
				End If
				result.Add(lValidFilterInput)
			Else
				'# in case there was no operator indicating sign...--> fill only low part
				lValidFilterInput.Operation = "EQ"
				' With no operator, the low and high fields are emptied and only ValueExternal
				' carries the text.
				If isExcluding Then
					lValidFilterInput.Sign = "E"
				Else
					lValidFilterInput.Sign = "I"
				End If
				lValidFilterInput.ValueLowExternal = ""
				lValidFilterInput.ValueHighExternal = ""
				If Not lowPart Is Nothing Then
					lValidFilterInput.ValueExternal = lowPart
				Else
					' One unusable entry discards the whole batch, including entries already
					' parsed.
					result = Nothing
					Return result
				End If
				result.Add(lValidFilterInput)
			End If
		Next
		Return result
	End Function
	Public Function CountCharacterInString(iString As String, iCharacter As Char) As Integer
		Dim lcounter As Integer = 0

		For Each ch As Char In iString
			If ch = iCharacter Then
				lcounter += 1
			End If
		Next

		Return lcounter
	End Function

	''' <summary>
	''' Opens the selection dialog on the server; the dialog state is then read back from the same
	''' parameter object that Process received.
	''' </summary>
	Public Sub InvokeSelector()
		Dim lParameter As New BExParameter
		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()

		lParameter.Add("IOBJNM", pDimension.InfoObject)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		lParameter.Add("INFOCUBE", pDimension.Request.DataProvider.InfoCube)
		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("CMD", "INVOKE_SELECTOR")

		pDimension.Request.DataProvider.Application.Process(lParameter)

		' OKAY sends SET_FILTER and CANCELED sends REMOVE_FILTER, both on the same parameter
		' object; any other state returns without a second call or a frontend update.
		If lParameter("DIALOG_STATE", 0) = "OKAY" Then

			lParameter.Add("CMD", "SET_FILTER")
			lParameter.Add("FILTER_COLLAPS", 1, "")

		ElseIf lParameter("DIALOG_STATE", 0) = "CANCELED" Then
			lParameter.Add("CMD", "REMOVE_FILTER")
			lParameter.Add("FILTER_COLLAPS", 1, "")
		Else
			'Exception: do nothing
			Return
		End If
		pDimension.Request.DataProvider.Application.Process(lParameter)
		pDimension.Request.DataProvider.Application.FrontendUpdate(False, False, Nothing)
	End Sub

	''' <summary>
	''' Clears the filter of this dimension's InfoObject in one server call.
	''' </summary>
	Public Sub RemoveFilter()
		Dim lParameter As New BExParameter
		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()
		lParameter.Add("IOBJNM", pDimension.InfoObject)
		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		lParameter.Add("CMD", "REMOVE_FILTER")

		pDimension.Request.DataProvider.Application.Process(lParameter)
	End Sub

#End Region

	''' <summary>
	''' Condition record kept from CreateFromDeSer; if several records match, the last one wins.
	''' </summary>
	Private pCon As BExDeSer_Con
	Private pDimension As BExDimension
	''' <summary>
	''' SortedList orders by key, so enumeration follows string order, for example "10_1" before
	''' "2_1".
	''' </summary>
	Private pDic As System.Collections.IDictionary       ' of String, BExFilter  key is BExDeSer_Fac.TERM + "_" + BExDeSer_Fac.FACTOR

	Friend Sub New(ByVal iDimension As BExDimension)
		MyBase.New()
		pDic = New SortedList()
		pDimension = iDimension
	End Sub

	''' <summary>
	''' Takes condition records of type "3" for iIobjnm, then every factor whose ELTUID matches that
	''' condition, and builds one filter per factor.
	''' </summary>
	Friend Sub CreateFromDeSer(ByRef iCon() As BExDeSer_Con, ByRef iFac() As BExDeSer_Fac, ByVal iIobjnm As String)
		If iCon IsNot Nothing And iFac IsNot Nothing Then
			Dim lFilter As BExFilter
			Dim lFac As BExDeSer_Fac
			Dim lCon As BExDeSer_Con
			Dim lAlternativeCounter As Integer = 0
			For Each lCon In iCon
				If lCon.IOBJNM = iIobjnm And lCon.CONTYPE = "3" Then
					pCon = lCon
					For Each lFac In iFac
						If lFac.ELTUID = pCon.ELTUID Then
							lFilter = New BExFilter
							lFilter.CreateFromDeSer(lFac)
							' A duplicate TERM_FACTOR key gets a counter suffix so no factor is
							' lost; the counter runs across all duplicates in the call, giving
							' "1_1" then "1_10" and so on.
							If Not pDic.Contains(lFac.TERM + "_" + lFac.FACTOR) Then
								pDic.Add(lFac.TERM + "_" + lFac.FACTOR, lFilter)
							Else
								Trace.WriteLine("Duplicate: " + lFac.TERM + "_" + lFac.FACTOR)
								pDic.Add(lFac.TERM + "_" + lFac.FACTOR + lAlternativeCounter.ToString, lFilter)
								lAlternativeCounter += 1
							End If
						End If
					Next
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Joins distinct filter texts with ", ". Only consecutive equal texts are skipped, and empty
	''' texts are ignored.
	''' </summary>
	Friend Function GetFilterText(ByVal iMaxLen As Integer, ByVal iIobjprsnt As String) As String
		Dim lActFilterText As String = Nothing
		Dim lRetFilterText As String
		Const lSeparator As String = ", "
		Dim lTotalLen As Integer
		Dim lFilter As BExFilter

		lRetFilterText = ""
		For Each lFilter In pDic.Values
			If lActFilterText IsNot Nothing And lActFilterText = lFilter.GetFilterText(iIobjprsnt) Then
				'---do not double-print the same filter
			Else
				lActFilterText = lFilter.GetFilterText(iIobjprsnt)
				If lActFilterText.Length > 0 Then
					' Adds 2 for the separator even before the first entry. Example with iMaxLen
					' 10: "ABC" gives 5 and is kept, "DEFGH" gives 10 and is kept, "X" gives 13,
					' so the result is "ABC, DEFGH...".
					lTotalLen = lActFilterText.Length + lRetFilterText.Length + 2
					If iMaxLen > 0 And lTotalLen > iMaxLen Then
						lRetFilterText += cContinue
						Return lRetFilterText
					End If
					If lRetFilterText.Length > 0 Then
						lRetFilterText += lSeparator + lActFilterText
					Else
						lRetFilterText = lActFilterText
					End If
				End If
			End If
		Next
		Return lRetFilterText
	End Function

	''' <summary>
	''' For a structure, each call builds new filter objects from the current members, so changes to
	''' them are not stored anywhere.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		' It is expected that pDimension.Members retrieved ExecuteQuery...
		' A neede for result set dimension restrictions
		Dim lList As ArrayList

		' Only visible members count; each becomes an Including EQ filter whose low value is the
		' member's element UID and whose text is the member's text.
		If Dimension.IsStructure Then
			lList = New ArrayList
			For Each lMember As BExMember In Dimension.Members
				If lMember.Visiblity = BExMember.BExVisibility.Visible Then
					Dim lFilter As New BExFilter
					Dim lFac As New BExDeSer_Fac
					lFac.OPT = "EQ"
					lFac.SIGN = "I"
					lFac.LOW = lMember.ElementUID
					lFac.LOWTXTLG = lMember.Text
					lFilter.CreateFromDeSer(lFac)
					lList.Add(lFilter)
				End If
			Next
			Return lList.GetEnumerator
		Else
			Return pDic.Values.GetEnumerator
		End If
	End Function

	''' <summary>
	''' Sends EXPAND with the external value as filter on IObjnm and this dimension as IOBJNM, with
	''' the collapse flag set.
	''' </summary>
	Public Sub SetFilterAndDrillDown(ByVal Value As String, ByVal IObjnm As String)
		Dim lParameter As New BExParameter
		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()
		lParameter.Add("CMD", "EXPAND")
		lParameter.Add("FILTER_IOBJNM", IObjnm)
		lParameter.Add("FILTER_VALUE_EXT", Value)
		lParameter.Add("IOBJNM", pDimension.InfoObject)
		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("FILTER_COLLAPS", "X")
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		pDimension.Request.DataProvider.Application.Process(lParameter)
	End Sub

	''' <summary>
	''' Returns the stored condition only when it belongs to this dimension's InfoObject.
	''' </summary>
	Friend Function SerializeCon() As BExDeSer_Con
		If pCon.IOBJNM = pDimension.InfoObject Then
			Return pCon
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Goes through GetEnumerator, so a structure serializes factors of its synthesized filters,
	''' not dictionary entries.
	''' </summary>
	Friend Function SerializeFac() As System.Collections.ICollection
		Dim lList As New ArrayList
		Dim lFilter As BExFilter
		For Each lFilter In Me
			lList.Add(lFilter.Factor)
		Next
		Return lList
	End Function

	''' <summary>
	''' Writes one indexed row per input object; option lines, descriptions and plain values each
	''' fill different parameter names.
	''' </summary>
	Private Sub SetFilterValuesCharacteristics(ByVal iValues As System.Collections.ICollection, ByVal iExternalRep As Boolean, ByVal iCollapseAxis As Boolean)
		Dim lParameter As New BExParameter
		Dim lObject As Object
		Dim lFilterLine As BExSelectOptionLine = Nothing
		Dim lCounter As Integer = 1

		pDimension.Request.DataProvider.Application.ThrowServerStateNeeded()

		lParameter.Add("CMD", "SET_FILTER")

		For Each lObject In iValues
			lParameter.Add("FILTER_IOBJNM", lCounter, Dimension.InfoObject)
			' Option lines carry sign and operator. For a structure the external low/high values
			' are sent. With an active hierarchy, Low is the value and High the node name.
			' Otherwise the internal values are used when Low is not empty, else the external
			' ones.
			If TypeOf lObject Is BExSelectOptionLine Then
				lFilterLine = CType(lObject, BExSelectOptionLine)
				lParameter.Add("FILTER_SIGN", lCounter, lFilterLine.SignString)
				lParameter.Add("FILTER_OPERATOR", lCounter, lFilterLine.OperatorString)
				If Dimension.IsStructure Then
					lParameter.Add("FILTER_VALUE_LOW", lCounter, lFilterLine.LowExt)
					lParameter.Add("FILTER_VALUE_HIGH", lCounter, lFilterLine.HighExt)
				Else
					If Dimension.HierarchyActive Then
						lParameter.Add("FILTER_VALUE", lCounter, lFilterLine.Low)
						lParameter.Add("FILTER_NODE_IOBJNM", lCounter, lFilterLine.High)
					Else
						If lFilterLine.Low <> "" Then
							lParameter.Add("FILTER_VALUE_LOW", lCounter, lFilterLine.Low)
							lParameter.Add("FILTER_VALUE_HIGH", lCounter, lFilterLine.High)
						Else
							lParameter.Add("FILTER_VALUE_LOW_EXT", lCounter, lFilterLine.LowExt)
							lParameter.Add("FILTER_VALUE_HIGH_EXT", lCounter, lFilterLine.HighExt)
						End If
					End If
				End If
			ElseIf TypeOf lObject Is BexFilterDescription Then
				lParameter.Add("FILTER_VALUE", lCounter, CType(lObject, BexFilterDescription).Value)
				If CType(lObject, BexFilterDescription).NodeName <> "" Then
					lParameter.Add("FILTER_NODE_IOBJNM", lCounter, CType(lObject, BexFilterDescription).NodeName)
				End If
				' The option-line variable only serves to turn the sign into its letter; an
				' Including description sends no FILTER_SIGN.
				If CType(lObject, BexFilterDescription).Sign = BExSign.Excluding Then
					lFilterLine.Sign = CType(lObject, BexFilterDescription).Sign
					lParameter.Add("FILTER_SIGN", lCounter, lFilterLine.SignString)
				End If
			Else
				If Dimension.IsStructure Then
					lParameter.Add("FILTER_VALUE", lCounter, lObject.ToString)
				Else
					' Plain objects are sent by ToString, as external values when iExternalRep is
					' set.
					If iExternalRep Then
						lParameter.Add("FILTER_VALUE_EXT", lCounter, lObject.ToString)
					Else
						lParameter.Add("FILTER_VALUE", lCounter, lObject.ToString)
					End If
				End If
			End If
			' This collapse flag carries no index, unlike the value rows.
			If iCollapseAxis Then
				lParameter.Add("FILTER_COLLAPS", "X")
			Else
				lParameter.Add("FILTER_COLLAPS", "")
			End If
			lCounter += 1
		Next

		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		If iCollapseAxis Then
			lParameter.Add("FILTER_COLLAPS", "X")
		Else
			lParameter.Add("FILTER_COLLAPS", "")
		End If

		pDimension.Request.DataProvider.Application.Process(lParameter)

	End Sub

	''' <summary>
	''' Builds included and excluded UID lists and sends included minus excluded, one FILTER_VALUE
	''' per UID.
	''' </summary>
	Private Sub SetFilterValuesStructure(ByVal iValues As System.Collections.ICollection, Optional ByVal iCollapseAxis As Boolean = True)
		Dim lParameter As New BExParameter
		Dim lIncludedValues As New ArrayList
		Dim lExcludedValues As New ArrayList
		Dim lSetFilterValues As New ArrayList
		Dim lObject As Object
		Dim lFilterLine As BExSelectOptionLine
		Dim lElement As BExMember
		Dim lFilterValue As String
		Dim lCounter As Integer = 1

		lParameter.Add("CMD", "SET_FILTER")

		' Option lines are sorted by sign using LowExt; descriptions and plain objects always
		' count as included.
		For Each lObject In iValues
			If TypeOf lObject Is BExSelectOptionLine Then
				lFilterLine = CType(lObject, BExSelectOptionLine)
				Select Case lFilterLine.Sign
					Case BExSign.Excluding
						lExcludedValues.Add(lFilterLine.LowExt)
					Case BExSign.Including
						lIncludedValues.Add(lFilterLine.LowExt)
				End Select
			ElseIf TypeOf lObject Is BexFilterDescription Then
				lIncludedValues.Add(CType(lObject, BexFilterDescription).Value)
			Else
				lIncludedValues.Add(lObject)
			End If
		Next

		'If no values, include all values
		If lIncludedValues.Count = 0 Then
			' Example: only E:"B" given, with members A, B, C not very hidden: all three are
			' included, and B is then removed, so A and C are sent.
			For Each lElement In Dimension.Members
				If lElement.Visiblity <> BExMember.BExVisibility.VeryHidden Then
					lIncludedValues.Add(lElement.ElementUID)
				End If
			Next
		End If

		For Each lFilterValue In lIncludedValues
			If Not lExcludedValues.Contains(lFilterValue) Then
				lSetFilterValues.Add(lFilterValue)
			End If
		Next

		For Each lFilterValue In lSetFilterValues
			lParameter.Add("FILTER_IOBJNM", lCounter, Dimension.InfoObject)
			lParameter.Add("FILTER_VALUE", lCounter, lFilterValue)
			If iCollapseAxis Then
				lParameter.Add("FILTER_COLLAPS", lCounter, "X")
			Else
				lParameter.Add("FILTER_COLLAPS", lCounter, "")
			End If
			lCounter += 1
		Next

		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		If iCollapseAxis Then
			lParameter.Add("FILTER_COLLAPS", "X")
		Else
			lParameter.Add("FILTER_COLLAPS", "")
		End If

		pDimension.Request.DataProvider.Application.Process(lParameter)
	End Sub

	''' <summary>
	''' Sends each raw value unparsed as an external value with an empty collapse flag, after CMD
	''' has been set by the caller.
	''' </summary>
	Private Sub ProcessOldDirectFilterInput(ByVal iValues As System.Collections.ICollection, ByVal lParameter As BExParameter)
		Dim lCounter As Integer = 1
		For Each lObject As Object In iValues
			lParameter.Add("FILTER_IOBJNM", lCounter, Dimension.InfoObject)
			lParameter.Add("FILTER_VALUE_EXT", lCounter, lObject.ToString)
			lParameter.Add("FILTER_COLLAPS", lCounter, "")
			lCounter += 1
		Next
		lParameter.Add("DATA_PROVIDER", pDimension.Request.DataProvider.Name)
		lParameter.Add("WORKBOOK_NAME", pDimension.Request.DataProvider.Application.Name)
		lParameter.Add("FILTER_COLLAPS", "")

		' Same READ_MODE mapping as in SetFilterValuesExt.
		If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Query _
			Or (pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Default _
			AndAlso pDimension.Filters.Count > 0) Then
			lParameter.Add("READ_MODE", "Q")
		Else
			If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.MasterData Then
				lParameter.Add("READ_MODE", "M")
			Else
				If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Dimension Then
					lParameter.Add("READ_MODE", "D")
				Else
					If pDimension.MemberAccessMode = BExDimension.BExMemberAccessMode.Attributes Then
						lParameter.Add("READ_MODE", "A")
					Else
						lParameter.Add("READ_MODE", "D")
					End If
				End If
			End If
		End If

		pDimension.Request.DataProvider.Application.Process(lParameter)
	End Sub
End Class
