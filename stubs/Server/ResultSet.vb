' A result the stand-in back-end server computed for a data provider, and its conversion into
' the three table forms the front end reads: the classic grid lines, the SID tables (strings
' sent once as ids through the buffer) and the mass tables of several data providers.

Namespace BackendStandIn

    ''' <summary>
    ''' One cell of the result grid, X and Y counted from 1.
    ''' </summary>
    Public Class GridCell
        Public X As Integer
        Public Y As Integer
        ''' <summary>
        ''' HK, HT (caption key/text), ACK, ACT (attribute caption), CK, CT (characteristic
        ''' value key/text), A (attribute value), S (structure member), D (data), E (error),
        ''' F (format) or EMT (empty).
        ''' </summary>
        Public CellType As String
        Public Data As String
        Public Value As Decimal
        Public ChavlExt As String
        Public Iobjnm As String
        Public IobjnmColumn As String
        Public IobjnmRow As String
        Public NodeIobjnm As String
        Public Eltuid1 As String
        Public Eltuid2 As String
        Public Kid As Integer
        Public Tlevel As Integer
        Public Drillstate As String = ""
        Public Input As Boolean
        Public Valtype As String = ""
        Public Content As String = ""
        ''' <summary>
        ''' Result row and column of a data cell (counted from 1), 0 for header cells.
        ''' </summary>
        Public Row As Integer
        Public Column As Integer
        Public Decimals As Integer
        ''' <summary>
        ''' The alert level (01-09) an active exception gives a data cell, "" for none.
        ''' </summary>
        Public AlertLevel As String = ""
    End Class

    Public Class ResultRange
        Public X1, Y1, X2, Y2 As Integer
        Public Content As String
        Public VbFormat As String
    End Class

    Public Class ResultSymbol
        Public X, Y, Position As Integer
        Public Type, Axis, NodePosit, Tlevel, TxtId, TxtIndex, IconShift, Url As String
    End Class

    Public Class ResultTextElement
        Public Type, Name, Caption, Value As String
    End Class

    ''' <summary>
    ''' The strings the server has handed out as ids, and which of them the front end still has
    ''' to receive.
    ''' </summary>
    Public Class SidBuffer
        Private pIds As New Dictionary(Of String, Integer)
        Private pNew As New List(Of KeyValuePair(Of Integer, String))

        ''' <summary>
        ''' The id of a string; 0 stands for no string.
        ''' </summary>
        Public Function Sid(ByVal iValue As String) As Integer
            If iValue Is Nothing Then Return 0
            Dim lId As Integer
            If Not pIds.TryGetValue(iValue, lId) Then
                lId = pIds.Count + 1
                pIds(iValue) = lId
                pNew.Add(New KeyValuePair(Of Integer, String)(lId, iValue))
            End If
            Return lId
        End Function

        ''' <summary>
        ''' Moves the ids the front end has not received yet into the table.
        ''' </summary>
        Public Sub TakeDelta(ByVal tDelta As RRS_NET_S_DELTATable)
            For Each lEntry As KeyValuePair(Of Integer, String) In pNew
                tDelta.Add(New RRS_NET_S_DELTA With {.Id = lEntry.Key, .Value = lEntry.Value})
            Next
            pNew.Clear()
        End Sub
    End Class

    Public Class ResultSet
        Public MaxX As Integer
        Public MaxY As Integer
        Public Editable As Boolean
        Public Cells As New List(Of GridCell)
        Public Ranges As New List(Of ResultRange)
        Public Symbols As New List(Of ResultSymbol)
        Public TextElements As New List(Of ResultTextElement)

        Private Shared Function Number(ByVal iCell As GridCell) As String
            Return iCell.Value.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Level(ByVal iCell As GridCell) As String
            Return iCell.Tlevel.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Sub FillCommon(ByVal tRanges As RRX_RANGESTable, ByVal tSymbols As RSR_XLS_SYMBOLSTable, ByVal tTextElements As RRX_TXT_SYMBOLSTable)
            For Each lRange As ResultRange In Ranges
                tRanges.Add(New RRX_RANGES With {.X1 = lRange.X1, .Y1 = lRange.Y1, .X2 = lRange.X2, .Y2 = lRange.Y2, .Content = lRange.Content, .Vbformat = lRange.VbFormat})
            Next
            For Each lSymbol As ResultSymbol In Symbols
                tSymbols.Add(New RSR_XLS_SYMBOLS With {.X = lSymbol.X, .Y = lSymbol.Y, .Position = lSymbol.Position, .Type = lSymbol.Type, .Axis = lSymbol.Axis, _
                                                      .Node_Posit = lSymbol.NodePosit, .Tlevel = lSymbol.Tlevel, .Txtid = lSymbol.TxtId, .Txtindex = lSymbol.TxtIndex, _
                                                      .Icon_Shift = lSymbol.IconShift, .Url = lSymbol.Url})
            Next
            For Each lElement As ResultTextElement In TextElements
                tTextElements.Add(New RRX_TXT_SYMBOLS With {.Sym_Type = lElement.Type, .Sym_Name = lElement.Name, .Sym_Caption = lElement.Caption, _
                                                            .Sym_Value = lElement.Value, .Sym_Value_Type = "C", .Sym_Timedep = "", .Sym_Fs = "", _
                                                            .Sym_Begin_Group = "X", .Sym_Outputlen = CStr(If(lElement.Value, "").Length)})
            Next
        End Sub

        ''' <summary>
        ''' The classic form: one grid line per cell.
        ''' </summary>
        Public Sub FillClassic(ByVal tGrid As RRX_XLS_GRIDTable, ByVal tRanges As RRX_RANGESTable, ByVal tSymbols As RSR_XLS_SYMBOLSTable, ByVal tTextElements As RRX_TXT_SYMBOLSTable)
            For Each lCell As GridCell In Cells
                Dim lLine As New RRX_XLS_GRID With {.X = lCell.X, .Y = lCell.Y, .Row = lCell.Row, .Column = lCell.Column, .Content = lCell.Content, _
                                                   .Tlevel = Level(lCell), .Drillstate = lCell.Drillstate, .Icon_Shift = "", .Datacelltype = lCell.CellType, _
                                                   .Chavl_Ext = lCell.ChavlExt, .Iobjnm = lCell.Iobjnm, .Iobjnm_Column = lCell.IobjnmColumn, .Iobjnm_Row = lCell.IobjnmRow, _
                                                   .Node_Iobjnm = lCell.NodeIobjnm, .Eltuid1 = lCell.Eltuid1, .Eltuid2 = lCell.Eltuid2, _
                                                   .Input = If(lCell.Input, "X", ""), .Valtype = lCell.Valtype}
                lLine.Data = If(lCell.CellType = "D" AndAlso lCell.Data Is Nothing, Number(lCell), lCell.Data)
                tGrid.Add(lLine)
            Next
            FillCommon(tRanges, tSymbols, tTextElements)
        End Sub

        ''' <summary>
        ''' The SID form: captions, characteristic values, data, errors and formats in their own
        ''' tables, every string as an id of the buffer.
        ''' </summary>
        Public Sub FillSid(ByVal iSids As SidBuffer, ByVal tGridCha As RSR_NET_GRID_CHA_STable, ByVal tGridChaVl As RSR_NET_GRID_CHAVL_STable, ByVal tGridData As RSR_NET_GRID_DATA_STable, ByVal tGridError As RSR_NET_GRID_ERROR_STable, ByVal tGridFormat As RSR_NET_GRID_FORMAT_STable, ByVal tRanges As RRX_RANGESTable, ByVal tSymbols As RSR_XLS_SYMBOLSTable, ByVal tTextElements As RRX_TXT_SYMBOLSTable)
            For Each lCell As GridCell In Cells
                Select Case lCell.CellType
                    Case "HK", "HT", "ACK", "ACT"
                        tGridCha.Add(New RSR_NET_GRID_CHA_S With {.X = lCell.X, .Y = lCell.Y, .Data_S = iSids.Sid(lCell.Data), .Iobjnm_S = iSids.Sid(lCell.Iobjnm), _
                                                                 .Iobjnm_Column_S = iSids.Sid(lCell.IobjnmColumn), .Iobjnm_Row_S = iSids.Sid(lCell.IobjnmRow), _
                                                                 .Attrinm_S = iSids.Sid(lCell.ChavlExt), .Content = lCell.Content, .Tlevel = Level(lCell), _
                                                                 .Drillstate = lCell.Drillstate, .Icon_Shift = "", .Datacelltype = lCell.CellType, .Valtype = lCell.Valtype})
                    Case "CK", "CT", "S", "A"
                        tGridChaVl.Add(New RSR_NET_GRID_CHAVL_S With {.X = lCell.X, .Y = lCell.Y, .Row = lCell.Column, .Column = lCell.Row, _
                                                                     .Data_S = iSids.Sid(lCell.Data), .Chavl_Ext_S = iSids.Sid(lCell.ChavlExt), _
                                                                     .Iobjnm_S = iSids.Sid(lCell.Iobjnm), .Node_Iobjnm_S = iSids.Sid(lCell.NodeIobjnm), _
                                                                     .Content = lCell.Content, .Tlevel = Level(lCell), .Drillstate = lCell.Drillstate, _
                                                                     .Icon_Shift = "", .Datacelltype = lCell.CellType, .Valtype = lCell.Valtype})
                    Case "D"
                        Dim lData As New RSR_NET_GRID_DATA_S With {.X = lCell.X, .Y = lCell.Y, .Row = lCell.Row, .Column = lCell.Column, .Kid = lCell.Kid, _
                                                                  .Content = lCell.Content, .Input = If(lCell.Input, "X", ""), .Valtype = lCell.Valtype, _
                                                                  .Num_Prec = "17", .Num_Scale = lCell.Decimals.ToString(CultureInfo.InvariantCulture)}
                        If lCell.Data IsNot Nothing Then
                            lData.Isstring = "X"
                            lData.Data = iSids.Sid(lCell.Data)
                        Else
                            lData.Isstring = ""
                            lData.Data = lCell.Value
                        End If
                        tGridData.Add(lData)
                    Case "E"
                        tGridError.Add(New RSR_NET_GRID_ERROR_S With {.X = lCell.X, .Y = lCell.Y, .Data_S = iSids.Sid(lCell.Data), .Content = lCell.Content, .Datacelltype = lCell.CellType})
                    Case Else
                        tGridFormat.Add(New RSR_NET_GRID_FORMAT_S With {.X = lCell.X, .Y = lCell.Y, .Data_S = iSids.Sid(lCell.Data), .Content = lCell.Content, .Datacelltype = lCell.CellType})
                End Select
            Next
            FillCommon(tRanges, tSymbols, tTextElements)
        End Sub

        ''' <summary>
        ''' The mass form: the SID tables of one data provider, each row marked with its number.
        ''' </summary>
        Public Sub FillMass(ByVal iSids As SidBuffer, ByVal iDpno As Short, ByVal tGridData As RSR_NET_GRID_DATA_MASSTable, ByVal tGridCha As RSR_NET_GRID_CHA_MASSTable, ByVal tGridChaVl As RSR_NET_GRID_CHAVL_MASSTable, ByVal tGridFormat As RSR_NET_GRID_FORMAT_MASSTable, ByVal tGridError As RSR_NET_GRID_ERROR_MASSTable, ByVal tRanges As RRX_RANGES_MASSTable, ByVal tSymbols As RSR_XLS_SYMBOLS_MASSTable, ByVal tTextElements As RRX_TXT_SYMBOLS_MASSTable)
            Dim lCha As New RSR_NET_GRID_CHA_STable
            Dim lChaVl As New RSR_NET_GRID_CHAVL_STable
            Dim lData As New RSR_NET_GRID_DATA_STable
            Dim lError As New RSR_NET_GRID_ERROR_STable
            Dim lFormat As New RSR_NET_GRID_FORMAT_STable
            Dim lRanges As New RRX_RANGESTable
            Dim lSymbols As New RSR_XLS_SYMBOLSTable
            Dim lTextElements As New RRX_TXT_SYMBOLSTable
            FillSid(iSids, lCha, lChaVl, lData, lError, lFormat, lRanges, lSymbols, lTextElements)
            AddNumbered(lCha, iDpno, tGridCha)
            AddNumbered(lChaVl, iDpno, tGridChaVl)
            AddNumbered(lData, iDpno, tGridData)
            AddNumbered(lError, iDpno, tGridError)
            AddNumbered(lFormat, iDpno, tGridFormat)
            AddNumbered(lRanges, iDpno, tRanges)
            AddNumbered(lSymbols, iDpno, tSymbols)
            AddNumbered(lTextElements, iDpno, tTextElements)
        End Sub

        ''' <summary>
        ''' A mass row for each row: the row's fields, and the data provider's number.
        ''' </summary>
        Private Shared Sub AddNumbered(Of TRow, TMass As {TRow, New})(ByVal iRows As List(Of TRow), ByVal iDpno As Short, ByVal tTarget As List(Of TMass))
            For Each lRow As TRow In iRows
                Dim lMass As New TMass
                For Each lField As Reflection.FieldInfo In GetType(TRow).GetFields()
                    lField.SetValue(lMass, lField.GetValue(lRow))
                Next
                GetType(TMass).GetField("Dpno").SetValue(lMass, iDpno)
                tTarget.Add(lMass)
            Next
        End Sub
    End Class

End Namespace
