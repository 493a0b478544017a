' Stand-in for the RFC connector's generated proxies of the function groups RSR_XLS_RFC and
' RZX0 (outside assembly). Each call is handed to the stand-in back-end server of the open
' connection; a call while not logged on, or one the server fails, raises BExRfcException as a
' real connector does.

Namespace com.sap.bi.et.Communication

    Public Class RsrXlsRfcProxy

        Friend Sub New()
        End Sub

        Private Shared Function Run(Of T)(ByVal iCall As Func(Of BackendStandIn.BackendServer, T)) As T
            Dim lServer As BackendStandIn.BackendServer = CommunicationFactory.Server()
            Try
                Return iCall(lServer)
            Catch ex As BackendStandIn.BackendException
                Throw New BExRfcException(ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' The result of a data provider and its size; Nothing when the server has no result.
        ''' </summary>
        Private Shared Function Fetch(ByVal iWorkbookName As String, ByVal iDataProvider As String, ByVal tMessages As BICS_PROV_T_MESSAGE, ByRef eMaxX As Integer, ByRef eMaxY As Integer, ByRef eEditable As Integer) As BackendStandIn.ResultSet
            Dim lResult As BackendStandIn.ResultSet = Run(Function(s) s.ResultSet(iWorkbookName, iDataProvider, tMessages))
            If lResult IsNot Nothing Then
                eMaxX = lResult.MaxX
                eMaxY = lResult.MaxY
                eEditable = If(lResult.Editable, 1, 0)
            End If
            Return lResult
        End Function

        Public Sub RSR_NET_INTERFACE(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw As Byte(), ByRef tMessages As BICS_PROV_T_MESSAGE, ByRef tStatistic As RSSTA_S_EVENTINPUTTable)
            If tMessages Is Nothing Then tMessages = New BICS_PROV_T_MESSAGE
            Dim lMessages As BICS_PROV_T_MESSAGE = tMessages
            Dim lStatistic As RSSTA_S_EVENTINPUTTable = tStatistic
            Dim lRaw As Byte() = Nothing
            eOutput = Run(Function(s) s.NetInterface(iInput, lRaw, lMessages, lStatistic))
            eRaw = lRaw
            CommunicationFactory.CountBytes(If(iInput, "").Length + If(eOutput, "").Length)
        End Sub

        Public Sub Rsr_Net_Buffer(ByRef tRequest As RRS_NET_S_DELTATable, ByRef tDelta As RRS_NET_S_DELTATable, ByRef tMessages As BICS_PROV_T_MESSAGE, ByRef tStatistic As RSSTA_S_EVENTINPUTTable)
            If tDelta Is Nothing Then tDelta = New RRS_NET_S_DELTATable
            If tMessages Is Nothing Then tMessages = New BICS_PROV_T_MESSAGE
            Dim lDelta As RRS_NET_S_DELTATable = tDelta
            ' Only tDelta reaches the server in this stub; tRequest, tMessages and tStatistic are
            ' ignored, whereas a generated connector proxy passes every parameter of the function
            ' module to the back end.
            Run(Function(s) s.Buffer(lDelta))
            CommunicationFactory.CountBytes(lDelta.Count * 16)
        End Sub

        Public Sub RSR_NET_RESULTSET_GET(ByVal iWorkbookName As String, ByVal iDataProvider As String, ByRef eMaxX As Integer, ByRef eMaxY As Integer, ByRef eEditable As Integer, _
                                         ByRef tGrid As RRX_XLS_GRIDTable, ByRef tRanges As RRX_RANGESTable, ByRef tSymbols As RSR_XLS_SYMBOLSTable, ByRef tText As RRX_TEXTTable, _
                                         ByRef tTextElements As RRX_TXT_SYMBOLSTable, ByRef tMessages As BICS_PROV_T_MESSAGE, ByRef tStatistic As RSSTA_S_EVENTINPUTTable)
            If tGrid Is Nothing Then tGrid = New RRX_XLS_GRIDTable
            If tRanges Is Nothing Then tRanges = New RRX_RANGESTable
            If tSymbols Is Nothing Then tSymbols = New RSR_XLS_SYMBOLSTable
            If tText Is Nothing Then tText = New RRX_TEXTTable
            If tTextElements Is Nothing Then tTextElements = New RRX_TXT_SYMBOLSTable
            If tMessages Is Nothing Then tMessages = New BICS_PROV_T_MESSAGE
            Dim lResult As BackendStandIn.ResultSet = Fetch(iWorkbookName, iDataProvider, tMessages, eMaxX, eMaxY, eEditable)
            If lResult Is Nothing Then Return
            ' In this stub tText is never filled and stays an empty table, and tStatistic is
            ' ignored, whereas a generated connector proxy hands every table parameter to the
            ' function module and returns what the back end puts in it.
            lResult.FillClassic(tGrid, tRanges, tSymbols, tTextElements)
            CommunicationFactory.CountBytes(tGrid.Count * 64)
        End Sub

        Public Sub RSR_NET_RESULTSET_GET_S(ByVal iWorkbookName As String, ByVal iDataProvider As String, ByVal iDeltaRequested As Boolean, ByRef eMaxX As Integer, ByRef eMaxY As Integer, ByRef eEditable As Integer, _
                                           ByRef tGridCha As RSR_NET_GRID_CHA_STable, ByRef tGridChaVl As RSR_NET_GRID_CHAVL_STable, ByRef tGridData As RSR_NET_GRID_DATA_STable, _
                                           ByRef tGridError As RSR_NET_GRID_ERROR_STable, ByRef tGridFormat As RSR_NET_GRID_FORMAT_STable, ByRef tRanges As RRX_RANGESTable, _
                                           ByRef tSymbols As RSR_XLS_SYMBOLSTable, ByRef tText As RRX_TEXTTable, ByRef tTextElements As RRX_TXT_SYMBOLSTable, _
                                           ByRef tDelta As RRS_NET_S_DELTATable, ByRef tMessages As BICS_PROV_T_MESSAGE, ByRef tStatistic As RSSTA_S_EVENTINPUTTable)
            If tGridCha Is Nothing Then tGridCha = New RSR_NET_GRID_CHA_STable
            If tGridChaVl Is Nothing Then tGridChaVl = New RSR_NET_GRID_CHAVL_STable
            If tGridData Is Nothing Then tGridData = New RSR_NET_GRID_DATA_STable
            If tGridError Is Nothing Then tGridError = New RSR_NET_GRID_ERROR_STable
            If tGridFormat Is Nothing Then tGridFormat = New RSR_NET_GRID_FORMAT_STable
            If tRanges Is Nothing Then tRanges = New RRX_RANGESTable
            If tSymbols Is Nothing Then tSymbols = New RSR_XLS_SYMBOLSTable
            If tText Is Nothing Then tText = New RRX_TEXTTable
            If tTextElements Is Nothing Then tTextElements = New RRX_TXT_SYMBOLSTable
            If tMessages Is Nothing Then tMessages = New BICS_PROV_T_MESSAGE
            Dim lResult As BackendStandIn.ResultSet = Fetch(iWorkbookName, iDataProvider, tMessages, eMaxX, eMaxY, eEditable)
            If lResult Is Nothing Then Return
            Dim lSids As BackendStandIn.SidBuffer = CommunicationFactory.Server().Sids
            lResult.FillSid(lSids, tGridCha, tGridChaVl, tGridData, tGridError, tGridFormat, tRanges, tSymbols, tTextElements)
            ' In this stub tDelta is filled only when iDeltaRequested is set and the caller
            ' supplied a table, and tText and tStatistic are ignored; a generated connector proxy
            ' passes all of these to the function module.
            If iDeltaRequested AndAlso tDelta IsNot Nothing Then
                lSids.TakeDelta(tDelta)
            End If
            CommunicationFactory.CountBytes((tGridCha.Count + tGridChaVl.Count + tGridData.Count) * 32)
        End Sub

        Public Sub RSR_NET_RESULTSET_GET_MASS(ByVal iWorkbookName As String, ByRef tDataProviders As RSR_NET_S_DPTable, ByRef tGridData As RSR_NET_GRID_DATA_MASSTable, _
                                              ByRef tGridCha As RSR_NET_GRID_CHA_MASSTable, ByRef tGridChaVl As RSR_NET_GRID_CHAVL_MASSTable, ByRef tGridFormat As RSR_NET_GRID_FORMAT_MASSTable, _
                                              ByRef tGridError As RSR_NET_GRID_ERROR_MASSTable, ByRef tRanges As RRX_RANGES_MASSTable, ByRef tSymbols As RSR_XLS_SYMBOLS_MASSTable, _
                                              ByRef tText As RRX_TEXT_MASSTable, ByRef tTextElements As RRX_TXT_SYMBOLS_MASSTable, ByRef tDelta As RRS_NET_S_DELTATable, _
                                              ByRef tMessages As BICS_PROV_T_MESSAGE, ByRef tStatistic As RSSTA_S_EVENTINPUTTable)
            tGridData = New RSR_NET_GRID_DATA_MASSTable
            tGridCha = New RSR_NET_GRID_CHA_MASSTable
            tGridChaVl = New RSR_NET_GRID_CHAVL_MASSTable
            tGridFormat = New RSR_NET_GRID_FORMAT_MASSTable
            tGridError = New RSR_NET_GRID_ERROR_MASSTable
            tRanges = New RRX_RANGES_MASSTable
            tSymbols = New RSR_XLS_SYMBOLS_MASSTable
            tText = New RRX_TEXT_MASSTable
            tTextElements = New RRX_TXT_SYMBOLS_MASSTable
            If tDelta Is Nothing Then tDelta = New RRS_NET_S_DELTATable
            If tMessages Is Nothing Then tMessages = New BICS_PROV_T_MESSAGE
            Dim lServer As BackendStandIn.BackendServer = CommunicationFactory.Server()
            Dim lMessages As BICS_PROV_T_MESSAGE = tMessages
            For Each lDp As RSR_NET_S_DP In tDataProviders
                Dim lName As String = lDp.Dpname
                Dim lResult As BackendStandIn.ResultSet = Run(Function(s) s.ResultSet(iWorkbookName, lName, lMessages))
                If lResult Is Nothing Then Continue For
                lDp.Max_X = lResult.MaxX
                lDp.Max_Y = lResult.MaxY
                lDp.Editable = If(lResult.Editable, "X", "")
                lResult.FillMass(lServer.Sids, lDp.Dpno, tGridData, tGridCha, tGridChaVl, tGridFormat, tGridError, tRanges, tSymbols, tTextElements)
            Next
            ' In this stub the incoming tDataProviders rows get only their size and editable
            ' fields, and tText and tStatistic are ignored, whereas a generated connector proxy
            ' passes every table to the function module.
            lServer.Sids.TakeDelta(tDelta)
            CommunicationFactory.CountBytes((tGridCha.Count + tGridChaVl.Count + tGridData.Count) * 32)
        End Sub

    End Class

    Public Class Rzx0Proxy

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Reads the properties of one InfoObject; eError is 0 when it was found, else 1.
        ''' </summary>
        Public Sub rszxSingleInfoObjectGet(ByVal iInfoObjectName As String, ByVal iVersion As Object, ByRef tCobPro As RSZ_X_COBPROTable, ByVal tAttributes As Object, ByRef eError As Integer)
            ' iVersion and tAttributes are ignored in this stub, whereas a generated connector
            ' proxy passes both arguments on to the function module.
            tCobPro = New RSZ_X_COBPROTable
            Dim lRow As RSZ_X_COBPRO = CommunicationFactory.Server().InfoObjectProperties(iInfoObjectName)
            If lRow Is Nothing Then
                eError = 1
            Else
                tCobPro.Add(lRow)
                eError = 0
            End If
        End Sub

    End Class

End Namespace

Namespace com.sap.bi.et.Communication.RZX0

    Public Class RSZ_X_COBPRO
        Public IOBJNM As String
        Public TXTSHFL As String
        Public TXTMDFL As String
        Public TXTLGFL As String
    End Class

    Public Class RSZ_X_COBPROTable
        Inherits System.Collections.Generic.List(Of RSZ_X_COBPRO)
    End Class

End Namespace
