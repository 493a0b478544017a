' Wraps one cell of a query result, identified by a pair of structure element ids, and turns a
' deserialized server record into typed settings. BExCells creates each instance with New and then
' calls CreateFromDeSer, which parses the record's code strings into the enums and fields that the
' read-only properties expose. Member1, Member2 and Text resolve the ids through the owning
' collection's request state. SetListCalculation, SetValueProperties and Sort work the other way:
' each encodes its arguments into a BExParameter command and hands it to the application's
' Process, without changing the fields read here.
Imports com.sap.bi.et.analyzer.exceptions

Public NotInheritable Class BExCell

  Public Enum BExPerCentLevel
    NormResult = 1
    NormOverallResult = 2
    NormQueryResult = 3
    RankedList = 4
    RankedListOlympic = 5
    Maximum = 6
    Minimum = 7
    Count = 8
    CountNonZero = 9
    [Average] = 10
    AverageNonZero = 11
    SuppressValues = 12
    Undefined = 13
  End Enum

  Public Enum BExDirectionForCalculation
    Columns = 0
    Rows = 1
    Both = 2
  End Enum

  Public Enum BExLocalAggregation
    Undefined = 0
    Summation = 1
    Maximum = 2
    Minimum = 3
    Count = 4
    CountNonZero = 5
    [Average] = 6
    AverageNonZero = 7
    StandardDeviation = 8
    Variance = 9
    SuppressResult = 10
    FirstValue = 11
    LastValue = 12
    SummationOfRoundedValues = 13
  End Enum

  Public Enum BExSortType
    Key = 1
    Text = 2
    Value = 3
    Hierarchy = 4
    Selection = 5
    Slicer = 6
    Unknown = 7
  End Enum

  Public Enum BExSortDirection
    Ascending = 1
    Descending = 2
    Hierarchy = 3
    Unknown = 4
  End Enum

  ''' <summary>
  ''' Owning collection, set once in New; every member lookup and server command reaches the
  ''' request, data provider and application through it.
  ''' </summary>
  Private pCells As BExCells

  Private pDirectionForCalculation As BExCell.BExDirectionForCalculation
  ''' <summary>
  ''' Record passed to CreateFromDeSer, kept unchanged so Serialize can return it.
  ''' </summary>
  Private pCell As BExDeSer_Cel
  Private pCUMUL As Boolean
  Private pEltUId1 As String
  Private pEltUId2 As String
  Private pEMPHASIS As Boolean
  Private pFLAT_POSIT As Integer
  Private pFLAT_S_POSIT As Integer
  Private pFLAT_S_DIR As BExCell.BExSortDirection
  Private pFLAT_S_TYP As BExCell.BExSortType
  Private pLAGGR As BExLocalAggregation
  ''' <summary>
  ''' Both NUM fields hold -1 when the record left them empty, the same sentinel SetValueProperties
  ''' treats as "do not send".
  ''' </summary>
  Private pNUM_PREC As Integer
  Private pNUM_SCALE As Integer
  Private pNSUBR As Boolean
  Private pKid As Integer
  Private pInputable As Boolean

  Private pPLEVEL As BExCell.BExPerCentLevel

  ''' <summary>
  ''' Holds the inverted NSUBR flag computed at the end of CreateFromDeSer.
  ''' </summary>
  Public ReadOnly Property ApplyToResults() As Boolean
    Get
      Return pNSUBR
    End Get
  End Property

  Public ReadOnly Property Cells() As BExCells
    Get
      Return pCells
    End Get
  End Property

  Public ReadOnly Property Cumulate() As Boolean
    Get
      Return pCUMUL
    End Get
  End Property

  Public ReadOnly Property DirectionForCalculation() As BExCell.BExDirectionForCalculation
    Get
      Return pDirectionForCalculation
    End Get
  End Property

  Public ReadOnly Property Emphasis() As Boolean
    Get
      Return pEMPHASIS
    End Get
  End Property

  Public ReadOnly Property Eltuid1() As String
    Get
      Return pEltUId1
    End Get
  End Property

  Public ReadOnly Property Eltuid2() As String
    Get
      Return pEltUId2
    End Get
  End Property

  Public ReadOnly Property FlatPosition() As Integer
    Get
      Return pFLAT_POSIT
    End Get
  End Property

  Public ReadOnly Property FlatSortDirection() As BExCell.BExSortDirection
    Get
      Return pFLAT_S_DIR
    End Get
  End Property

  Public ReadOnly Property FlatSortPosition() As Integer
    Get
      Return pFLAT_S_POSIT
    End Get
  End Property

  Public ReadOnly Property FlatSortType() As BExCell.BExSortType
    Get
      Return pFLAT_S_TYP
    End Get
  End Property

  Public ReadOnly Property LocalAggregation() As BExCell.BExLocalAggregation
    Get
      Return pLAGGR
    End Get
  End Property

  Public ReadOnly Property Kid() As Integer
    Get
      Return pKid
    End Get
  End Property

  Public ReadOnly Property Inputable() As Boolean
    Get
      Return pInputable
    End Get
  End Property

  ''' <summary>
  ''' Looks the first element id up in the first structure's members; returns Nothing when the
  ''' request has no first structure.
  ''' </summary>
  Public ReadOnly Property Member1() As BExMember
    Get
      If Cells.Request.State.Structure1 Is Nothing Then
        Return Nothing
      Else
        Return Cells.Request.State.Structure1.Members(pEltUId1)
      End If
    End Get
  End Property

  Public ReadOnly Property Member2() As BExMember
    Get
      If Cells.Request.State.Structure2 Is Nothing Then
        Return Nothing
      Else
        Return Cells.Request.State.Structure2.Members(pEltUId2)
      End If
    End Get
  End Property

  Public ReadOnly Property PerCentLevel() As BExCell.BExPerCentLevel
    Get
      Return pPLEVEL
    End Get
  End Property

  Public ReadOnly Property Precision() As Integer
    Get
      Return pNUM_PREC
    End Get
  End Property

  Public ReadOnly Property ScalingFactor() As Integer
    Get
      Return pNUM_SCALE
    End Get
  End Property

  ''' <summary>
  ''' Joins the member texts with " / ". With only Member2 present the result starts with the
  ''' separator, e.g. " / Revenue"; with neither it is an empty string.
  ''' </summary>
  Public ReadOnly Property Text() As String
    Get
      Dim lString As String = ""
      If Not (Member1 Is Nothing) Then
        lString = Member1.Text
      End If
      If Not (Member2 Is Nothing) Then
        lString = lString + " / " + Member2.Text
      End If
      Return lString
    End Get
  End Property

  ''' <summary>
  ''' Only CreateFromDeSer fills the remaining fields, so it must be called before the properties
  ''' are read.
  ''' </summary>
  Friend Sub New(ByVal iCells As BExCells)
    pCells = iCells
  End Sub

  ''' <summary>
  ''' Encodes the axis for the AXIS parameter: Both to "0", Columns to "X", Rows to "Y"; any other
  ''' value throws.
  ''' </summary>
  Private Shared Function ConvertAxis(ByVal iAxis As BExCell.BExDirectionForCalculation) As String
    Select Case iAxis
      Case BExDirectionForCalculation.Both
        Return "0"
      Case BExDirectionForCalculation.Columns
        Return "X"
      Case BExDirectionForCalculation.Rows
        Return "Y"
      Case Else
        Throw New Exception("Invalid BExDirectionFor Calculation:" + iAxis.ToString)
    End Select
  End Function

  ''' <summary>
  ''' Two-digit codes that mirror the LAGGR parsing in CreateFromDeSer, e.g. Summation to "01"; a
  ''' value outside the enum gives an empty string.
  ''' </summary>
  Private Shared Function ConvertResultCalculation(ByVal iLocalAggregation As BExLocalAggregation) As String

    Select Case iLocalAggregation
      Case BExCell.BExLocalAggregation.Average
        Return "06"
      Case BExCell.BExLocalAggregation.AverageNonZero
        Return "07"
      Case BExCell.BExLocalAggregation.Count
        Return "04"
      Case BExCell.BExLocalAggregation.CountNonZero
        Return "05"
      Case BExCell.BExLocalAggregation.FirstValue
        Return "11"
      Case BExCell.BExLocalAggregation.LastValue
        Return "12"
      Case BExCell.BExLocalAggregation.Maximum
        Return "02"
      Case BExCell.BExLocalAggregation.Minimum
        Return "03"
      Case BExCell.BExLocalAggregation.StandardDeviation
        Return "08"
      Case BExCell.BExLocalAggregation.Summation
        Return "01"
      Case BExCell.BExLocalAggregation.SummationOfRoundedValues
        Return "13"
      Case BExCell.BExLocalAggregation.SuppressResult
        Return "10"
      Case BExCell.BExLocalAggregation.Undefined
        Return "00"
      Case BExCell.BExLocalAggregation.Variance
        Return "09"
      Case Else
        Return ""
    End Select
  End Function

  ''' <summary>
  ''' One-character codes that mirror the PLEVEL parsing in CreateFromDeSer; Undefined and
  ''' out-of-range values both give an empty string.
  ''' </summary>
  Private Shared Function ConvertValueCalculation(ByVal iPercentLevel As BExPerCentLevel) As String
    Select Case (iPercentLevel)
      Case BExCell.BExPerCentLevel.Average
        Return "6"
      Case BExCell.BExPerCentLevel.AverageNonZero
        Return "7"
      Case BExCell.BExPerCentLevel.Count
        Return "4"
      Case BExCell.BExPerCentLevel.CountNonZero
        Return "5"
      Case BExCell.BExPerCentLevel.Maximum
        Return "2"
      Case BExCell.BExPerCentLevel.Minimum
        Return "3"
      Case BExCell.BExPerCentLevel.NormOverallResult
        Return "G"
      Case BExCell.BExPerCentLevel.NormQueryResult
        Return "R"
      Case BExCell.BExPerCentLevel.NormResult
        Return "C"
      Case BExCell.BExPerCentLevel.RankedList
        Return "S"
      Case BExCell.BExPerCentLevel.RankedListOlympic
        Return "O"
      Case BExCell.BExPerCentLevel.SuppressValues
        Return "0"
      Case BExCell.BExPerCentLevel.Undefined
        Return ""
      Case Else
        Return ""
    End Select
  End Function

  Friend Sub CreateFromDeSer(ByVal iCel As BExDeSer_Cel, ByVal iCon As BExDeSer_Con(), ByVal iFac As BExDeSer_Fac(), ByVal iKid() As BExDeSer_KID)
    pCell = iCel
    pEltUId1 = iCel.ELTUID1
    pEltUId2 = iCel.ELTUID2
    ' In Visual Basic a Nothing string compares equal to "", so a missing value also yields -1;
    ' any other non-numeric text makes Integer.Parse throw.
    If iCel.NUM_SCALE = "" Then
      pNUM_SCALE = -1
    Else : pNUM_SCALE = Integer.Parse(iCel.NUM_SCALE)
    End If
    If iCel.NUM_PREC = "" Then
      pNUM_PREC = -1
    Else : pNUM_PREC = Integer.Parse(iCel.NUM_PREC)
    End If
    ' Only the exact flag "X" counts as true; anything else, including Nothing, is false.
    If iCel.EMPHASIS = "X" Then
      pEMPHASIS = True
    Else : pEMPHASIS = False
    End If

    ' Unlike LAGGR below, an unknown code here is rejected with an exception instead of being
    ' mapped to Undefined.
    Select Case iCel.PLEVEL
      Case "C"
        pPLEVEL = BExCell.BExPerCentLevel.NormResult
      Case "G"
        pPLEVEL = BExCell.BExPerCentLevel.NormOverallResult
      Case "R"
        pPLEVEL = BExCell.BExPerCentLevel.NormQueryResult
      Case "S"
        pPLEVEL = BExCell.BExPerCentLevel.RankedList
      Case "O"
        pPLEVEL = BExCell.BExPerCentLevel.RankedListOlympic
      Case "2"
        pPLEVEL = BExCell.BExPerCentLevel.Maximum
      Case "3"
        pPLEVEL = BExCell.BExPerCentLevel.Minimum
      Case "4"
        pPLEVEL = BExCell.BExPerCentLevel.Count
      Case "5"
        pPLEVEL = BExCell.BExPerCentLevel.CountNonZero
      Case "6"
        pPLEVEL = BExCell.BExPerCentLevel.Average
      Case "7"
        pPLEVEL = BExCell.BExPerCentLevel.AverageNonZero
      Case "0"
        pPLEVEL = BExCell.BExPerCentLevel.SuppressValues
      Case "" '#PCMR 50023
        pPLEVEL = BExCell.BExPerCentLevel.Undefined
      Case Else
        Throw New Exception("Invalid Percentage Level")
    End Select

    If iCel.CUMUL = "X" Then
      pCUMUL = True
    Else : pCUMUL = False
    End If
    ' Unknown codes fall back to Undefined, the same as "00".
    Select Case iCel.LAGGR
      Case "00"
        pLAGGR = BExLocalAggregation.Undefined
      Case "01"
        pLAGGR = BExLocalAggregation.Summation
      Case "02"
        pLAGGR = BExLocalAggregation.Maximum
      Case "03"
        pLAGGR = BExLocalAggregation.Minimum
      Case "04"
        pLAGGR = BExLocalAggregation.Count
      Case "05"
        pLAGGR = BExLocalAggregation.CountNonZero
      Case "06"
        pLAGGR = BExLocalAggregation.Average
      Case "07"
        pLAGGR = BExLocalAggregation.AverageNonZero
      Case "08"
        pLAGGR = BExLocalAggregation.StandardDeviation
      Case "09"
        pLAGGR = BExLocalAggregation.Variance
      Case "10"
        pLAGGR = BExLocalAggregation.SuppressResult
      Case "11"
        pLAGGR = BExLocalAggregation.FirstValue
      Case "12"
        pLAGGR = BExLocalAggregation.LastValue
      Case "13"
        pLAGGR = BExLocalAggregation.SummationOfRoundedValues
      Case Else
        pLAGGR = BExLocalAggregation.Undefined
    End Select
    ' Empty or missing positions leave the field at its default of 0.
    If Not iCel.FLAT_POSIT Is Nothing Then
      If Not iCel.FLAT_POSIT = "" Then
        pFLAT_POSIT = Integer.Parse(iCel.FLAT_POSIT)
      End If
    End If
    If Not iCel.FLAT_S_POSIT Is Nothing Then
      If Not iCel.FLAT_S_POSIT = "" Then
        pFLAT_S_POSIT = Integer.Parse(iCel.FLAT_S_POSIT)
      End If
    End If
    ' Unrecognised codes map to Unknown; Slicer is never produced here.
    Select Case iCel.FLAT_S_TYP
      Case "T"
        pFLAT_S_TYP = BExSortType.Text
      Case "W"
        pFLAT_S_TYP = BExSortType.Value
      Case "K"
        pFLAT_S_TYP = BExSortType.Key
      Case "H"
        pFLAT_S_TYP = BExSortType.Hierarchy
      Case "S"
        pFLAT_S_TYP = BExSortType.Selection
      Case Else
        pFLAT_S_TYP = BExSortType.Unknown
    End Select
    Select Case iCel.FLAT_S_DIR
      Case "A"
        pFLAT_S_DIR = BExSortDirection.Ascending
      Case "D"
        pFLAT_S_DIR = BExSortDirection.Descending
      Case "H"
        pFLAT_S_DIR = BExSortDirection.Hierarchy
      Case Else
        pFLAT_S_DIR = BExSortDirection.Unknown
    End Select
    ' Each code sets both the flag and the axis, e.g. "4" gives True and Columns. A code outside
    ' these six matches no case, leaving the flag False and the axis at its default of Columns.
    Select Case iCel.NSUBR
      Case "X"
        pNSUBR = True
        pDirectionForCalculation = BExDirectionForCalculation.Both
      Case "4"
        pNSUBR = True
        pDirectionForCalculation = BExDirectionForCalculation.Columns
      Case "3"
        pNSUBR = True
        pDirectionForCalculation = BExDirectionForCalculation.Rows
      Case ""
        pNSUBR = False
        pDirectionForCalculation = BExDirectionForCalculation.Both
      Case "2"
        pNSUBR = False
        pDirectionForCalculation = BExDirectionForCalculation.Columns
      Case "1"
        pNSUBR = False
        pDirectionForCalculation = BExDirectionForCalculation.Rows
    End Select
    ' The flag is inverted after the table, so ApplyToResults is False for "X", "4" and "3" and
    ' True for "", "2" and "1" (and for unmatched codes).
    pNSUBR = Not pNSUBR

    ' Scans for the first KID entry whose two ids both equal this cell's; without a match Kid
    ' stays 0 and Inputable stays False, which BExCells reads as "no Kid".
    If Not iKid Is Nothing Then
      For Each lKid As BExDeSer_KID In iKid
        If lKid.ELTUID1 = Me.Eltuid1 AndAlso lKid.ELTUID2 = Me.Eltuid2 Then
          pKid = lKid.KID
          pInputable = CBool(IIf(lKid.INPUTABLE = "X", True, False))
          Exit For
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Returns the stored deserialized record, not a record rebuilt from the current fields.
  ''' </summary>
  Friend Function Serialize() As BExDeSer_Cel
    Return pCell
  End Function

  ''' <summary>
  ''' Builds a SET_LIST_CALCULATION command. The two STRUCTURE_MEMBER entries, indexed 1 and 2,
  ''' carry this cell's element ids, and the booleans are sent as "X" or an empty string.
  ''' </summary>
  Public Sub SetListCalculation(ByVal iApplyToResults As Boolean, ByVal iCumulate As Boolean, ByVal iValueCalculation As BExCell.BExPerCentLevel, ByVal iResultCalculation As BExCell.BExLocalAggregation, ByVal iCalculationAxis As BExCell.BExDirectionForCalculation)
    Dim lParameter As New BExParameter
    ' Runs before any parameter is added, so a failure here sends nothing.
    Cells.Request.DataProvider.Application.ThrowServerStateNeeded()
    lParameter.Add("CMD", "SET_LIST_CALCULATION")
    lParameter.Add("STRUCTURE_MEMBER", 1, pEltUId1)
    lParameter.Add("STRUCTURE_MEMBER", 2, pEltUId2)
    Dim lApply As String
    If iApplyToResults = True Then
      lApply = "X"
    Else : lApply = ""
    End If
    lParameter.Add("APPLY_TO_RESULTS", lApply)
    If iCumulate = True Then
      lApply = "X"
    Else : lApply = ""
    End If
    lParameter.Add("CUMULATION", lApply)

    lParameter.Add("RESULT_CALCULATION", BExCell.ConvertValueCalculation(iValueCalculation))
    lParameter.Add("VALUE_CALCULATION", BExCell.ConvertResultCalculation(iResultCalculation))
    lParameter.Add("AXIS", BExCell.ConvertAxis(iCalculationAxis))

    ' Every command names the data provider and the workbook before being passed to Process.
    lParameter.Add("DATA_PROVIDER", Cells.Request.DataProvider.Name)
    lParameter.Add("WORKBOOK_NAME", Cells.Request.DataProvider.Application.Name)
    Cells.Request.DataProvider.Application.Process(lParameter)

  End Sub

  ''' <summary>
  ''' Sends SET_VALUE_PROPERTIES for this cell. A negative scaling factor or decimal count leaves
  ''' that parameter out; EMPHASIS is always sent.
  ''' </summary>
  Public Sub SetValueProperties(ByVal iEmphasis As Boolean, ByVal iScalingFactor As Integer, ByVal iDecimalPlaces As Integer)
    Dim lParameter As New BExParameter
    Dim lEmphasis As String
    Cells.Request.DataProvider.Application.ThrowServerStateNeeded()
    If iEmphasis = True Then
      lEmphasis = "X"
    Else : lEmphasis = ""
    End If

    lParameter.Add("CMD", "SET_VALUE_PROPERTIES")
    lParameter.Add("STRUCTURE_MEMBER", 1, pEltUId1)
    lParameter.Add("STRUCTURE_MEMBER", 2, pEltUId2)

    ' For example, passing the -1 read from an empty NUM_SCALE omits SCALING_FACTOR, while 0 is
    ' sent as "0".
    If Not (iScalingFactor < 0) Then
      lParameter.Add("SCALING_FACTOR", iScalingFactor.ToString())
    End If
    If Not (iDecimalPlaces < 0) Then
      lParameter.Add("DECIMAL_PLACES", iDecimalPlaces.ToString)
    End If

    lParameter.Add("EMPHASIS", lEmphasis)
    lParameter.Add("DATA_PROVIDER", Cells.Request.DataProvider.Name)
    lParameter.Add("WORKBOOK_NAME", Cells.Request.DataProvider.Application.Name)
    Cells.Request.DataProvider.Application.Process(lParameter)
  End Sub

  ''' <summary>
  ''' Sorts by this cell's values: SORT_TYPE is fixed to "W", the same code CreateFromDeSer maps to
  ''' BExSortType.Value.
  ''' </summary>
  Public Sub Sort(ByVal iDirection As BExDimension.BExSortDirection)
    Dim lParameter As New BExParameter
    Dim lSortDir As String = ""
    ' Only Ascending and Descending have codes; any other direction sends an empty SORT_DIRECTION.
    Select Case iDirection
      Case BExDimension.BExSortDirection.Ascending
        lSortDir = "A"
      Case BExDimension.BExSortDirection.Descending
        lSortDir = "D"
    End Select
    Cells.Request.DataProvider.Application.ThrowServerStateNeeded()
    lParameter.Add("CMD", "SORT")
    lParameter.Add("STRUCTURE_MEMBER", 1, pEltUId1)
    lParameter.Add("STRUCTURE_MEMBER", 2, pEltUId2)
    lParameter.Add("SORT_TYPE", "W")
    lParameter.Add("SORT_DIRECTION", lSortDir)
    lParameter.Add("DATA_PROVIDER", Cells.Request.DataProvider.Name)
    lParameter.Add("WORKBOOK_NAME", Cells.Request.DataProvider.Application.Name)
    Cells.Request.DataProvider.Application.Process(lParameter)
  End Sub

End Class
