' The stand-in back-end server's data, read from its data file (ServerData.xml): master data
' of the characteristics, key figures, the InfoProvider with its fact rows, the queries and the
' planning objects.

Namespace BackendStandIn

    Public Class HierarchyNode
        Public Name As String
        Public Text As String
        ''' <summary>
        ''' A leaf is a value of the characteristic; a node only groups values.
        ''' </summary>
        Public IsLeaf As Boolean
        Public Children As New List(Of HierarchyNode)
        Public Level As Integer

        ''' <summary>
        ''' The characteristic values below this node, this one included when it is a leaf.
        ''' </summary>
        Public Function Leaves() As List(Of String)
            Dim lResult As New List(Of String)
            If IsLeaf Then lResult.Add(Name)
            For Each lChild As HierarchyNode In Children
                lResult.AddRange(lChild.Leaves())
            Next
            Return lResult
        End Function

        Public Function Find(ByVal iName As String) As HierarchyNode
            If Name = iName Then Return Me
            For Each lChild As HierarchyNode In Children
                Dim lFound As HierarchyNode = lChild.Find(iName)
                If lFound IsNot Nothing Then Return lFound
            Next
            Return Nothing
        End Function
    End Class

    Public Class Hierarchy
        Public Name As String
        Public Text As String
        Public Root As HierarchyNode
    End Class

    Public Class Characteristic
        Public Name As String
        Public Text As String
        ''' <summary>
        ''' Keys in the order of the data file, and their texts.
        ''' </summary>
        Public Keys As New List(Of String)
        Public Texts As New Dictionary(Of String, String)
        Public AttributeNames As New List(Of String)
        ''' <summary>
        ''' Key -> attribute name -> attribute value.
        ''' </summary>
        Public Attributes As New Dictionary(Of String, Dictionary(Of String, String))
        Public Hierarchies As New List(Of Hierarchy)

        Public Function TextOf(ByVal iKey As String) As String
            Dim lText As String = Nothing
            If iKey IsNot Nothing AndAlso Texts.TryGetValue(iKey, lText) Then Return lText
            Return iKey
        End Function

        Public Function AttributeOf(ByVal iKey As String, ByVal iAttribute As String) As String
            Dim lValues As Dictionary(Of String, String) = Nothing
            Dim lValue As String = Nothing
            If Attributes.TryGetValue(iKey, lValues) AndAlso lValues.TryGetValue(iAttribute, lValue) Then Return lValue
            Return ""
        End Function

        Public Function FindHierarchy(ByVal iName As String) As Hierarchy
            For Each lHierarchy As Hierarchy In Hierarchies
                If lHierarchy.Name = iName Then Return lHierarchy
            Next
            Return Nothing
        End Function
    End Class

    Public Class KeyFigure
        Public Name As String
        Public Text As String
        Public Unit As String
        Public Decimals As Integer
    End Class

    Public Class InfoProvider
        Public Name As String
        Public Text As String
        Public Columns As New List(Of String)
        ''' <summary>
        ''' Each fact row: characteristic name -> key, and key figure name -> value.
        ''' </summary>
        Public Facts As New List(Of FactRow)
    End Class

    Public Class FactRow
        Public Keys As New Dictionary(Of String, String)
        Public Values As New Dictionary(Of String, Decimal)

        Public Function Key(ByVal iCharacteristic As String) As String
            Dim lKey As String = Nothing
            If Keys.TryGetValue(iCharacteristic, lKey) Then Return lKey
            Return ""
        End Function

        Public Function Value(ByVal iKeyFigure As String) As Decimal
            Dim lValue As Decimal
            If Values.TryGetValue(iKeyFigure, lValue) Then Return lValue
            Return 0D
        End Function
    End Class

    ''' <summary>
    ''' One member of a key-figure structure: a key figure, or a formula of other members.
    ''' </summary>
    Public Class StructureMember
        Public Name As String
        Public Text As String
        Public KeyFigure As String
        ''' <summary>
        ''' The steps of a formula member, step 1 first; Nothing for a key figure.
        ''' </summary>
        Public Steps As List(Of FormulaStep)
        Public Hidden As Boolean
        Public IsLocal As Boolean

        Public Function Clone() As StructureMember
            Return CType(MemberwiseClone(), StructureMember)
        End Function
    End Class

    Public Class QueryVariable
        Public Name As String
        Public Text As String
        Public Characteristic As String
        Public Mandatory As Boolean
        ''' <summary>
        ''' The kind of values it takes: P a single value, M several values, I an interval, S a
        ''' selection option.
        ''' </summary>
        Public Selection As String
    End Class

    Public Class QueryDefinition
        Public Name As String
        Public Text As String
        Public InfoProvider As String
        Public Author As String
        Public InputReady As Boolean
        Public Rows As New List(Of String)
        Public Columns As New List(Of String)
        Public Free As New List(Of String)
        Public StructureName As String
        Public StructureText As String
        Public Members As New List(Of StructureMember)
        Public Variables As New List(Of QueryVariable)
        ''' <summary>
        ''' Fixed filters of the query: characteristic -> key.
        ''' </summary>
        Public Filters As New Dictionary(Of String, String)
        Public Definitions As New List(Of XElement)
        Public Receivers As New List(Of XElement)
    End Class

    Public Class ServerModel
        Public Version As String
        Public Properties As New Dictionary(Of String, String)
        Public Users As New List(Of String)
        Public TextPool As New Dictionary(Of String, String)
        Public MessageTexts As New Dictionary(Of String, XElement)
        Public Characteristics As New Dictionary(Of String, Characteristic)
        Public KeyFigures As New Dictionary(Of String, KeyFigure)
        Public InfoProviders As New Dictionary(Of String, InfoProvider)
        Public Queries As New Dictionary(Of String, QueryDefinition)
        ''' <summary>
        ''' Everything else in the data file (planning functions, workbooks, ...), by element name.
        ''' </summary>
        Public Objects As New List(Of XElement)

        Public Shared Function Load(ByVal iDocument As XDocument) As ServerModel
            Dim lModel As New ServerModel
            Dim lRoot As XElement = iDocument.Root
            lModel.Version = Attr(lRoot, "version")
            For Each lElement As XElement In lRoot.Elements()
                Select Case lElement.Name.LocalName
                    Case "properties"
                        For Each lProperty As XElement In lElement.Elements("property")
                            lModel.Properties(Attr(lProperty, "name")) = Attr(lProperty, "value")
                        Next
                    Case "users"
                        For Each lUser As XElement In lElement.Elements("user")
                            lModel.Users.Add(Attr(lUser, "name"))
                        Next
                    Case "textpool"
                        For Each lText As XElement In lElement.Elements("text")
                            lModel.TextPool(Attr(lText, "group") & "/" & Attr(lText, "key")) = lText.Value
                        Next
                    Case "messages"
                        For Each lMessage As XElement In lElement.Elements("message")
                            lModel.MessageTexts(Attr(lMessage, "id") & "/" & Attr(lMessage, "no")) = lMessage
                        Next
                    Case "characteristic"
                        Dim lCha As New Characteristic With {.Name = Attr(lElement, "name"), .Text = Attr(lElement, "text")}
                        For Each lAttribute As XElement In lElement.Elements("attribute")
                            lCha.AttributeNames.Add(Attr(lAttribute, "name"))
                        Next
                        For Each lValue As XElement In lElement.Elements("value")
                            Dim lKey As String = Attr(lValue, "key")
                            lCha.Keys.Add(lKey)
                            lCha.Texts(lKey) = Attr(lValue, "text")
                            Dim lAttributes As New Dictionary(Of String, String)
                            For Each lPair As String In Attr(lValue, "attributes").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim lParts As String() = lPair.Split("="c)
                                lAttributes(lParts(0)) = lParts(1)
                            Next
                            lCha.Attributes(lKey) = lAttributes
                        Next
                        For Each lHierarchy As XElement In lElement.Elements("hierarchy")
                            Dim lHry As New Hierarchy With {.Name = Attr(lHierarchy, "name"), .Text = Attr(lHierarchy, "text")}
                            lHry.Root = ReadNode(lHierarchy.Element("node"), lCha, 0)
                            lCha.Hierarchies.Add(lHry)
                        Next
                        lModel.Characteristics(lCha.Name) = lCha
                    Case "keyfigure"
                        Dim lKyf As New KeyFigure With {.Name = Attr(lElement, "name"), .Text = Attr(lElement, "text"), .Unit = Attr(lElement, "unit")}
                        Integer.TryParse(Attr(lElement, "decimals"), lKyf.Decimals)
                        lModel.KeyFigures(lKyf.Name) = lKyf
                    Case "infoprovider"
                        Dim lProvider As New InfoProvider With {.Name = Attr(lElement, "name"), .Text = Attr(lElement, "text")}
                        lProvider.Columns.AddRange(Attr(lElement, "columns").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
                        For Each lFact As XElement In lElement.Elements("fact")
                            Dim lRow As New FactRow
                            Dim lValues As String() = lFact.Value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            For i As Integer = 0 To lProvider.Columns.Count - 1
                                Dim lColumn As String = lProvider.Columns(i)
                                If lModel.KeyFigures.ContainsKey(lColumn) Then
                                    lRow.Values(lColumn) = Decimal.Parse(lValues(i), CultureInfo.InvariantCulture)
                                Else
                                    lRow.Keys(lColumn) = lValues(i)
                                End If
                            Next
                            lProvider.Facts.Add(lRow)
                        Next
                        lModel.InfoProviders(lProvider.Name) = lProvider
                    Case "query"
                        Dim lQuery As QueryDefinition = ReadQuery(lElement)
                        lModel.Queries(lQuery.Name) = lQuery
                    Case Else
                        lModel.Objects.Add(lElement)
                End Select
            Next
            For Each lQuery As QueryDefinition In lModel.Queries.Values
                For Each lMember As StructureMember In lQuery.Members
                    If lMember.Text = "" AndAlso lModel.KeyFigures.ContainsKey(lMember.KeyFigure) Then lMember.Text = lModel.KeyFigures(lMember.KeyFigure).Text
                Next
            Next
            Return lModel
        End Function

        Private Shared Function ReadNode(ByVal iElement As XElement, ByVal iCha As Characteristic, ByVal iLevel As Integer) As HierarchyNode
            Dim lNode As New HierarchyNode With {.Level = iLevel}
            If iElement.Name.LocalName = "leaf" Then
                lNode.Name = Attr(iElement, "key")
                lNode.Text = iCha.TextOf(lNode.Name)
                lNode.IsLeaf = True
            Else
                lNode.Name = Attr(iElement, "name")
                lNode.Text = Attr(iElement, "text")
            End If
            For Each lChild As XElement In iElement.Elements()
                lNode.Children.Add(ReadNode(lChild, iCha, iLevel + 1))
            Next
            Return lNode
        End Function

        Private Shared Function ReadQuery(ByVal iElement As XElement) As QueryDefinition
            Dim lQuery As New QueryDefinition With {.Name = Attr(iElement, "name"), .Text = Attr(iElement, "text"), _
                                                   .InfoProvider = Attr(iElement, "infoprovider"), .Author = Attr(iElement, "author"), _
                                                   .InputReady = Attr(iElement, "input") = "X"}
            For Each lAxis As String In New String() {"rows", "columns", "free"}
                Dim lList As List(Of String) = If(lAxis = "rows", lQuery.Rows, If(lAxis = "columns", lQuery.Columns, lQuery.Free))
                Dim lAxisElement As XElement = iElement.Element(lAxis)
                If lAxisElement Is Nothing Then Continue For
                For Each lEntry As XElement In lAxisElement.Elements()
                    If lEntry.Name.LocalName = "structure" Then
                        lQuery.StructureName = Attr(lEntry, "name")
                        lQuery.StructureText = Attr(lEntry, "text")
                        lList.Add(lQuery.StructureName)
                        For Each lMember As XElement In lEntry.Elements("member")
                            lQuery.Members.Add(New StructureMember With {.Name = Attr(lMember, "name"), .Text = Attr(lMember, "text"), _
                                                                         .KeyFigure = Attr(lMember, "keyfigure")})
                        Next
                    Else
                        lList.Add(Attr(lEntry, "name"))
                    End If
                Next
            Next
            For Each lVariable As XElement In iElement.Elements("variable")
                lQuery.Variables.Add(New QueryVariable With {.Name = Attr(lVariable, "name"), .Text = Attr(lVariable, "text"), _
                                                             .Characteristic = Attr(lVariable, "characteristic"), .Mandatory = Attr(lVariable, "mandatory") = "X", _
                                                             .Selection = If(Attr(lVariable, "selection") = "", "P", Attr(lVariable, "selection"))})
            Next
            For Each lFilter As XElement In iElement.Elements("filter")
                lQuery.Filters(Attr(lFilter, "characteristic")) = Attr(lFilter, "value")
            Next
            For Each lDefinition As XElement In iElement.Elements()
                Select Case lDefinition.Name.LocalName
                    Case "condition", "exception"
                        lQuery.Definitions.Add(lDefinition)
                    Case "receiver"
                        lQuery.Receivers.Add(lDefinition)
                End Select
            Next
            Return lQuery
        End Function

        Public Shared Function Attr(ByVal iElement As XElement, ByVal iName As String) As String
            Dim lAttribute As XAttribute = iElement.Attribute(iName)
            If lAttribute Is Nothing Then Return ""
            Return lAttribute.Value
        End Function

        ''' <summary>
        ''' The text of a child element, "" when there is none.
        ''' </summary>
        Public Shared Function Child(ByVal iElement As XElement, ByVal iName As String) As String
            Dim lChild As XElement = iElement.Element(iName)
            If lChild Is Nothing Then Return ""
            Return lChild.Value
        End Function
    End Class

End Namespace
