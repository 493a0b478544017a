' The state the stand-in back-end server keeps per session: the workbooks the front end opened,
' their data providers with the navigation state the commands set, and the variable values.

Namespace BackendStandIn

    ''' <summary>
    ''' One selection row of a filter or variable: sign I or E, operator EQ, BT, ... and the
    ''' bounds as internal keys.
    ''' </summary>
    Public Class Selection
        Public Sign As String = "I"
        Public Opt As String = "EQ"
        Public Low As String = ""
        Public High As String = ""

        Public Function Matches(ByVal iKey As String) As Boolean
            Dim lHit As Boolean
            Select Case Opt
                Case "EQ" : lHit = iKey = Low
                Case "NE" : lHit = iKey <> Low
                Case "BT" : lHit = String.CompareOrdinal(iKey, Low) >= 0 AndAlso String.CompareOrdinal(iKey, High) <= 0
                Case "NB" : lHit = Not (String.CompareOrdinal(iKey, Low) >= 0 AndAlso String.CompareOrdinal(iKey, High) <= 0)
                Case "GE" : lHit = String.CompareOrdinal(iKey, Low) >= 0
                Case "GT" : lHit = String.CompareOrdinal(iKey, Low) > 0
                Case "LE" : lHit = String.CompareOrdinal(iKey, Low) <= 0
                Case "LT" : lHit = String.CompareOrdinal(iKey, Low) < 0
                Case "CP" : lHit = iKey Like Low.Replace("+", "?")
                Case Else : lHit = iKey = Low
            End Select
            Return lHit
        End Function

        ''' <summary>
        ''' True when the key passes all rows: it must match an including row (when there is
        ''' one) and no excluding row.
        ''' </summary>
        Public Shared Function Passes(ByVal iSelections As List(Of Selection), ByVal iKey As String) As Boolean
            Dim lHasIncluding As Boolean = False
            Dim lIncluded As Boolean = False
            For Each lSelection As Selection In iSelections
                If lSelection.Sign = "E" Then
                    If lSelection.Matches(iKey) Then Return False
                Else
                    lHasIncluding = True
                    If lSelection.Matches(iKey) Then lIncluded = True
                End If
            Next
            Return lIncluded OrElse Not lHasIncluding
        End Function

        Public Function Clone() As Selection
            Return CType(MemberwiseClone(), Selection)
        End Function

        ''' <summary>
        ''' A value row as variables carry it (SIGN, OPT, LOW or LOW_EXT, HIGH or HIGH_EXT);
        ''' Nothing when it has no low value.
        ''' </summary>
        Public Shared Function FromRange(ByVal iRow As System.Xml.Linq.XElement) As Selection
            Dim lLow As String = If(ServerModel.Child(iRow, "LOW") <> "", ServerModel.Child(iRow, "LOW"), ServerModel.Child(iRow, "LOW_EXT"))
            If lLow.Trim() = "" Then Return Nothing
            Return New Selection With {.Sign = If(ServerModel.Child(iRow, "SIGN") = "", "I", ServerModel.Child(iRow, "SIGN")), _
                                       .Opt = If(ServerModel.Child(iRow, "OPT") = "", "EQ", ServerModel.Child(iRow, "OPT")), .Low = lLow, _
                                       .High = If(ServerModel.Child(iRow, "HIGH") <> "", ServerModel.Child(iRow, "HIGH"), ServerModel.Child(iRow, "HIGH_EXT"))}
        End Function
    End Class

    ''' <summary>
    ''' The navigation state of one characteristic or structure of a data provider.
    ''' </summary>
    Public Class DimensionState
        Public Name As String
        Public IsStructure As Boolean
        ''' <summary>
        ''' X columns, Y rows, "" free characteristics.
        ''' </summary>
        Public Axis As String = ""
        Public Position As Integer
        ''' <summary>
        ''' Presentation code: 0 key and text, 1 text, 2 key, 3 text and key, 6 none, ...
        ''' </summary>
        Public Presentation As String = "1"
        Public SortType As String = "K"
        Public SortDirection As String = "A"
        Public SortObject As String = ""
        ''' <summary>
        ''' "" never, U always, C conditional: when results are suppressed.
        ''' </summary>
        Public Suppression As String = ""
        Public ResultAccess As String = ""
        Public Cumulation As Boolean
        Public DetailOnSelection As Boolean
        Public HierarchyName As String = ""
        Public HierarchyActive As Boolean
        ''' <summary>
        ''' Hierarchy levels shown, counted from 1 for the root.
        ''' </summary>
        Public DrillLevel As Integer = 2
        ''' <summary>
        ''' Nodes opened or closed by hand, against the drill level.
        ''' </summary>
        Public Expanded As New HashSet(Of String)
        Public Collapsed As New HashSet(Of String)
        Public Filters As New List(Of Selection)
        ''' <summary>
        ''' Attributes shown next to the characteristic, in display order.
        ''' </summary>
        Public ShownAttributes As New List(Of String)
        Public AttributePresentation As New Dictionary(Of String, String)
        Public NodePresentation As New Dictionary(Of String, String)

        Public Function Clone() As DimensionState
            Dim lClone As DimensionState = CType(MemberwiseClone(), DimensionState)
            lClone.Expanded = New HashSet(Of String)(Expanded)
            lClone.Collapsed = New HashSet(Of String)(Collapsed)
            lClone.Filters = New List(Of Selection)
            For Each lSelection As Selection In Filters
                lClone.Filters.Add(lSelection.Clone())
            Next
            lClone.ShownAttributes = New List(Of String)(ShownAttributes)
            lClone.AttributePresentation = New Dictionary(Of String, String)(AttributePresentation)
            lClone.NodePresentation = New Dictionary(Of String, String)(NodePresentation)
            Return lClone
        End Function
    End Class

    ''' <summary>
    ''' Settings of a structure member or a cell (a pair of members).
    ''' </summary>
    Public Class CellSettings
        Public Decimals As Integer = -1
        Public Scaling As Integer = -1
        Public Emphasis As Boolean
        ''' <summary>
        ''' Result calculation (PLEVEL) and single value calculation (LAGGR) codes.
        ''' </summary>
        Public ResultCalculation As String = ""
        Public ValueCalculation As String = "00"
        Public ListCalculationScope As String = ""
        Public Cumulated As Boolean

        Public Function Clone() As CellSettings
            Return CType(MemberwiseClone(), CellSettings)
        End Function
    End Class

    ''' <summary>
    ''' The navigation state of a data provider: everything BACK and FORWARD step through.
    ''' </summary>
    Public Class NavigationState
        Public Dimensions As New Dictionary(Of String, DimensionState)
        Public Members As New List(Of StructureMember)
        Public MemberSettings As New Dictionary(Of String, CellSettings)
        ''' <summary>
        ''' Query properties by their id (0000000010, ...).
        ''' </summary>
        Public Properties As New Dictionary(Of String, String)
        ''' <summary>
        ''' Sort by the values of a structure member: member name and direction.
        ''' </summary>
        Public ValueSortMember As String = ""
        Public ValueSortDirection As String = "A"
        ''' <summary>
        ''' Conditions and exceptions: the definitions the server keeps for this data provider.
        ''' </summary>
        Public Definitions As New List(Of Definition)

        Public Function Clone() As NavigationState
            Dim lClone As New NavigationState
            For Each lEntry As KeyValuePair(Of String, DimensionState) In Dimensions
                lClone.Dimensions(lEntry.Key) = lEntry.Value.Clone()
            Next
            For Each lMember As StructureMember In Members
                lClone.Members.Add(lMember.Clone())
            Next
            For Each lEntry As KeyValuePair(Of String, CellSettings) In MemberSettings
                lClone.MemberSettings(lEntry.Key) = lEntry.Value.Clone()
            Next
            lClone.Properties = New Dictionary(Of String, String)(Properties)
            lClone.ValueSortMember = ValueSortMember
            lClone.ValueSortDirection = ValueSortDirection
            For Each lDefinition As Definition In Definitions
                lClone.Definitions.Add(lDefinition.Clone())
            Next
            Return lClone
        End Function

        Public Function AxisDimensions(ByVal iAxis As String) As List(Of DimensionState)
            Dim lResult As New List(Of DimensionState)
            For Each lDimension As DimensionState In Dimensions.Values
                If lDimension.Axis = iAxis Then lResult.Add(lDimension)
            Next
            lResult.Sort(Function(a, b) a.Position.CompareTo(b.Position))
            Return lResult
        End Function

        ''' <summary>
        ''' Puts the dimension at the 1-based position of the axis ("" for the free
        ''' characteristics) and renumbers both axes it touches.
        ''' </summary>
        Public Sub Place(ByVal iDimension As DimensionState, ByVal iAxis As String, ByVal iPosition As Integer)
            Dim lOldAxis As String = iDimension.Axis
            Dim lTarget As List(Of DimensionState) = AxisDimensions(iAxis)
            lTarget.Remove(iDimension)
            If iPosition < 1 OrElse iPosition > lTarget.Count + 1 Then iPosition = lTarget.Count + 1
            lTarget.Insert(iPosition - 1, iDimension)
            iDimension.Axis = iAxis
            Renumber(lTarget)
            If lOldAxis <> iAxis Then Renumber(AxisDimensions(lOldAxis))
        End Sub

        Public Shared Sub Renumber(ByVal iDimensions As List(Of DimensionState))
            For i As Integer = 0 To iDimensions.Count - 1
                iDimensions(i).Position = i + 1
            Next
        End Sub

        Public Function Member(ByVal iName As String) As StructureMember
            For Each lMember As StructureMember In Members
                If lMember.Name = iName Then Return lMember
            Next
            Return Nothing
        End Function

        Public Function Settings(ByVal iKey As String) As CellSettings
            Dim lSettings As CellSettings = Nothing
            If Not MemberSettings.TryGetValue(iKey, lSettings) Then
                lSettings = New CellSettings
                MemberSettings(iKey) = lSettings
            End If
            Return lSettings
        End Function
    End Class

    ''' <summary>
    ''' A condition (Kind 1) or exception (Kind 2) of a data provider, kept as the rows the
    ''' template sends: the header and its factor rows.
    ''' </summary>
    Public Class Definition
        Public Kind As String
        Public Id As String
        Public Description As String = ""
        Public Active As Boolean
        Public IsStatic As Boolean
        Public AfterListCalculation As Boolean
        Public AbsoluteOrRelative As String = "2"
        ''' <summary>
        ''' Characteristics a condition applies to ("" for all), or restrictions of an
        ''' exception (characteristic -> option).
        ''' </summary>
        Public Characteristics As New List(Of String)
        Public Restrictions As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' The value of a restriction (a key for EQ, a level for HL) by characteristic.
        ''' </summary>
        Public RestrictionValues As New Dictionary(Of String, String)
        Public Terms As New List(Of DefinitionTerm)

        Public Function Clone() As Definition
            Dim lClone As Definition = CType(MemberwiseClone(), Definition)
            lClone.Characteristics = New List(Of String)(Characteristics)
            lClone.Restrictions = New List(Of KeyValuePair(Of String, String))(Restrictions)
            lClone.RestrictionValues = New Dictionary(Of String, String)(RestrictionValues)
            lClone.Terms = New List(Of DefinitionTerm)
            For Each lTerm As DefinitionTerm In Terms
                lClone.Terms.Add(CType(lTerm.Clone(), DefinitionTerm))
            Next
            Return lClone
        End Function
    End Class

    ''' <summary>
    ''' One term of a condition or exception: the structure member it looks at, the operator,
    ''' the bounds and, for an exception, the alert level.
    ''' </summary>
    Public Class DefinitionTerm
        Public Member As String = ""
        Public Member2 As String = ""
        Public Opt As String = "GE"
        Public Low As String = ""
        Public High As String = ""
        Public AlertLevel As String = ""

        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class

    Public Class DataProviderState
        Public Name As String
        Public Query As QueryDefinition
        Public InfoCube As String = ""
        Public GenUniId As String = ""
        Public ViewId As String = ""
        Public ViewText As String = ""
        Public Position As Integer
        Public ResultOffline As Boolean
        Public ReferenceView As Boolean
        Public CellLimit As String
        Public InputMode As Boolean
        Public Handle As Integer
        Public Navigation As New NavigationState
        Public StartState As NavigationState
        Public History As New List(Of NavigationState)
        Public HistoryIndex As Integer = -1
        Public LastRefreshed As DateTime = DateTime.Now
        ''' <summary>
        ''' The variable rows of its last template (VariableRowsText), which the front end sends
        ''' back with INIT unless it set others.
        ''' </summary>
        Public VariableRows As String

        ''' <summary>
        ''' Remembers the current navigation before a command changes it, for BACK; a new step
        ''' drops the steps FORWARD could have gone to.
        ''' </summary>
        Public Sub RememberStep()
            If HistoryIndex < History.Count - 1 Then
                History.RemoveRange(HistoryIndex + 1, History.Count - HistoryIndex - 1)
            End If
            History.Add(Navigation.Clone())
            HistoryIndex = History.Count - 1
        End Sub
    End Class

    Public Class WorkbookState
        Public Name As String
        Public DataProviders As New List(Of DataProviderState)
        ''' <summary>
        ''' Values of the variables: variable name -> selection rows.
        ''' </summary>
        Public VariableValues As New Dictionary(Of String, List(Of Selection))
        Public VariablesSubmitted As Boolean
        Public Properties As New Dictionary(Of String, String)
        ''' <summary>
        ''' Data providers set on a query or view the server does not know: the front end gives
        ''' them a position all the same, so they hold one here, and nothing else.
        ''' </summary>
        Public Unknown As New List(Of DataProviderState)

        Public Function DataProvider(ByVal iName As String) As DataProviderState
            For Each lDp As DataProviderState In DataProviders
                If lDp.Name = iName Then Return lDp
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Numbers the data providers, those on unknown queries among them, 0, 1, ... in their
        ''' current order.
        ''' </summary>
        Public Sub Renumber()
            Dim lAll As New List(Of DataProviderState)(DataProviders)
            lAll.AddRange(Unknown)
            lAll.Sort(Function(a, b) a.Position.CompareTo(b.Position))
            For i As Integer = 0 To lAll.Count - 1
                lAll(i).Position = i
            Next
            DataProviders.Sort(Function(a, b) a.Position.CompareTo(b.Position))
        End Sub
    End Class

End Namespace
