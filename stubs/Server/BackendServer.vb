' The stand-in back-end server (skeleton; see the back-end issue).
Imports com.sap.bi.et.Communication.RSR_XLS_RFC

Namespace BackendStandIn

    Public Class BackendException
        Inherits Exception
        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    Public Class BackendServer
        Public Shared Function Open(ByVal iDataFile As String, ByVal iUser As String, ByVal iPassword As String, ByVal iLanguage As String) As BackendServer
            Return New BackendServer()
        End Function
        Public Sub Close()
        End Sub
        Public ReadOnly Property ServerVersion() As String
            Get
                Return "70015/0001"
            End Get
        End Property
        Public Function CustomProperty(ByVal iName As String) As String
            Return Nothing
        End Function
        Public Function TextPoolEntry(ByVal iGroup As String, ByVal iKey As String) As String
            Return Nothing
        End Function
        Public Function MessageLongText(ByVal iMsgId As String, ByVal iMsgNo As String) As String
            Return Nothing
        End Function
        Public Function NetInterface(ByVal iInput As String, ByRef eRaw As Byte(), ByVal tMessages As BICS_PROV_T_MESSAGE, ByVal tStatistic As RSSTA_S_EVENTINPUTTable) As String
            Throw New NotImplementedException()
        End Function
        Public Function Buffer(ByVal tRequest As RRS_NET_S_DELTATable, ByVal tDelta As RRS_NET_S_DELTATable) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function ResultSet(ByVal iWorkbook As String, ByVal iDataProvider As String, ByVal tMessages As BICS_PROV_T_MESSAGE) As ResultSet
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Sids() As SidBuffer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function InfoObjectProperties(ByVal iName As String) As com.sap.bi.et.Communication.RZX0.RSZ_X_COBPRO
            Return Nothing
        End Function
    End Class

    Public Class SidBuffer
        Public Sub TakeDelta(ByVal tDelta As RRS_NET_S_DELTATable)
        End Sub
    End Class

    Public Class ResultSet
        Public MaxX As Integer
        Public MaxY As Integer
        Public Editable As Boolean
        Public Sub FillClassic(ByVal tGrid As RRX_XLS_GRIDTable, ByVal tRanges As RRX_RANGESTable, ByVal tSymbols As RSR_XLS_SYMBOLSTable, ByVal tText As RRX_TEXTTable, ByVal tTextElements As RRX_TXT_SYMBOLSTable)
        End Sub
        Public Sub FillSid(ByVal iSids As SidBuffer, ByVal iDpno As Short, ByVal tGridCha As RSR_NET_GRID_CHA_STable, ByVal tGridChaVl As RSR_NET_GRID_CHAVL_STable, ByVal tGridData As RSR_NET_GRID_DATA_STable, ByVal tGridError As RSR_NET_GRID_ERROR_STable, ByVal tGridFormat As RSR_NET_GRID_FORMAT_STable, ByVal tRanges As RRX_RANGESTable, ByVal tSymbols As RSR_XLS_SYMBOLSTable, ByVal tText As RRX_TEXTTable, ByVal tTextElements As RRX_TXT_SYMBOLSTable)
        End Sub
        Public Sub FillMass(ByVal iSids As SidBuffer, ByVal iDpno As Short, ByVal tGridData As RSR_NET_GRID_DATA_MASSTable, ByVal tGridCha As RSR_NET_GRID_CHA_MASSTable, ByVal tGridChaVl As RSR_NET_GRID_CHAVL_MASSTable, ByVal tGridFormat As RSR_NET_GRID_FORMAT_MASSTable, ByVal tGridError As RSR_NET_GRID_ERROR_MASSTable, ByVal tRanges As RRX_RANGES_MASSTable, ByVal tSymbols As RSR_XLS_SYMBOLS_MASSTable, ByVal tText As RRX_TEXT_MASSTable, ByVal tTextElements As RRX_TXT_SYMBOLS_MASSTable)
        End Sub
    End Class
End Namespace
