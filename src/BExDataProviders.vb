' Keeps the application's data providers in a hashtable keyed by provider name, with each
' provider's Position holding its zero-based creation order. The application's ProcessCmd event
' drives creation, replacement and removal of providers, and removal shifts later positions down
' so they stay contiguous. The position-ordered listing and Serialize depend on positions being
' exactly 0 to Count-1. RetrieveResultSets fetches results for all or selected providers in one
' remote call and splits the flat result tables by provider number into one result object per
' provider. The parameterless Remove tears everything down and detaches from the application, so
' the instance must not be used afterwards.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC
''' <summary>
''' ComClass exposes the class to COM under the three identifiers declared below, so changing any of
''' them changes the COM identity that clients bind to.
''' </summary>
<ComClass(BExDataProviders.ClassId, BExDataProviders.InterfaceId, BExDataProviders.EventsId)> _
Public Class BExDataProviders
    Implements System.Collections.IEnumerable
    Public Const ClassId As String = "981D9C09-19A7-48C9-8C9D-AB47459527B7"
    Public Const InterfaceId As String = "B03B1C5C-EA8A-4031-AA87-A0ADF9226DAC"
    Public Const EventsId As String = "0562328F-FAF1-4657-B3CC-E1936D4AC220"

    ' Member
    Private pDic As System.Collections.IDictionary
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on ProcessCmd subscribes automatically when this
    ''' field is assigned in the constructor.
    ''' </summary>
    Private WithEvents pApp As BExApplication

    ' Properties 
    ' Item
    Default Public ReadOnly Property Item(ByVal iName As String) As BExDataProvider
        Get
            ' Hashtable.Contains throws ArgumentNullException for a null key, so the null check
            ' must come first.
            If iName Is Nothing Then Return Nothing
            ' Unknown names yield Nothing rather than an exception, and callers such as
            ' RetrieveResultSets rely on that to skip providers that are gone.
            If Not pDic.Contains(iName) Then Return Nothing
            Return DirectCast(pDic.Item(iName), BExDataProvider)
        End Get
    End Property

    ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    ' Konstruktor
    Friend Sub New(ByVal iApplication As BExApplication)
        ' A Hashtable does not keep insertion order, so the order of providers is carried only by
        ' their Position values.
        pDic = New System.Collections.Hashtable()
        pApp = iApplication
    End Sub

    ''' <summary>
    ''' Handler for a provider's own Remove event; it drops the entry under the provider's current
    ''' Name and leaves the Position of the remaining providers unchanged.
    ''' </summary>
    Private Sub DeleteDP(ByVal iDataProvider As BExDataProvider)

        pDic.Remove(iDataProvider.Name)

    End Sub

    ' gibt Objekt zurück, das als Parameter von
    ' For each verwendet wird
    Function GetEnumerator() As System.Collections.IEnumerator
        ' Enumerates in hashtable order, not by Position; use GetDataProvidersSortedByPosition
        ' when order matters.
        Return pDic.Values.GetEnumerator
    End Function

    ' notwendig wegen Anforderung des Interfaces
    ' IEnumerable
    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Explicit IEnumerable implementation that just delegates, so For Each over the collection
        ' sees the same values as the public GetEnumerator.
        Return GetEnumerator()
    End Function

    ' Delegate Command
    Friend Sub ProcessCmd(ByVal iParameter As BExParameter) Handles pApp.ProcessCmd
        ' Reads the first value of the CMD parameter; commands other than the two below are
        ' ignored.
        Select Case iParameter("CMD", 0)
            Case "SET_DATA_PROVIDER" : SetDataProvider(iParameter)
            Case "REMOVE_DATA_PROVIDER" : Remove(iParameter("DATA_PROVIDER", 0))
        End Select

    End Sub

    Public Sub Remove(ByVal iDataProviderName As String)
        ' Looked up through the application's DataProviders collection; a name that is not found
        ' makes the whole call do nothing.
        Dim wDataProvider As BExDataProvider = pApp.DataProviders.Item(iDataProviderName)
        If Not wDataProvider Is Nothing Then
            ' The position is captured before deletion so the remaining providers can be shifted
            ' relative to it.
            Dim wPos As Integer = wDataProvider.Position
            wDataProvider.Delete()
            ' Hashtable.Remove does nothing for a missing key, so this is harmless if the entry
            ' has already gone during Delete.
            pDic.Remove(iDataProviderName)
            ' Closes the gap left by the removed provider: with positions 0, 1, 2, 3 and position
            ' 1 removed, 2 becomes 1 and 3 becomes 2, giving 0, 1, 2. Only Position values change
            ' here, so the hashtable itself is not modified during enumeration.
            For Each wObj As BExDataProvider In pDic.Values
                If wObj.Position > wPos Then
                    wObj.Position -= 1
                End If
            Next wObj
        End If
    End Sub
    ''' <summary>
    ''' Full teardown of the collection, ending with the link to the application being cut.
    ''' </summary>
    Friend Sub Remove()
        Dim wDataProvider As BExDataProvider
        ' Iterates over a snapshot in an ArrayList so the loop survives entries being removed from
        ' pDic while each provider is deleted.
        For Each wDataProvider In New ArrayList(pDic.Values)
            wDataProvider.Delete()
        Next wDataProvider
        ' From here on Item, Count and the other members would throw NullReferenceException, so
        ' nothing may use this instance after teardown.
        pDic = Nothing
        ' Unsubscribes before the reference is dropped so further application commands no longer
        ' reach this collection.
        RemoveHandler pApp.ProcessCmd, AddressOf Me.ProcessCmd
        pApp = Nothing
    End Sub
    Friend Sub SetDataProvider(ByVal iParameter As BExParameter, _
           Optional ByVal Bool_CopySheet As Boolean = False)
        Dim w As String = iParameter("DATA_PROVIDER", 0)
        ' Any existing provider with the same name is removed first, which also shifts positions
        ' down so the new provider can take the last slot.
        Remove(w)
        Dim wDP As BExDataProvider
        ' With both INFOCUBE and QUERY empty the provider is built from the parameters alone;
        ' otherwise both values are passed explicitly.
        If iParameter("INFOCUBE", 0) = "" And iParameter("QUERY", 0) = "" Then
            wDP = New BExDataProvider(pApp, iParameter, Bool_CopySheet)
        Else
            wDP = New BExDataProvider(pApp, iParameter, iParameter("INFOCUBE", 0), iParameter("QUERY", 0), Bool_CopySheet)
        End If
        
        ' Assigned before Add, so Count equals the next free index: with providers at 0, 1 and 2
        ' the new one gets 3.
        wDP.Position = pDic.Count
        ' Add DataProvider to collection
        pDic.Add(iParameter("DATA_PROVIDER", 0), wDP)
        ' Lets the provider remove itself from the dictionary through its Remove event.
        AddHandler wDP.Remove, AddressOf DeleteDP
        ' The provider named in COPY_DP must exist whenever this provider has a non-empty View,
        ' because its ViewText is read without a null check.
        If iParameter("COPY_DP", 0) <> "" And wDP.View <> "" Then
            wDP.ViewText = Me.Item(iParameter("COPY_DP", 0)).ViewText
        End If
    End Sub

    ''' <summary>
    ''' Builds the list by placing each provider at the array index equal to its Position, so
    ''' positions must be unique and lie in 0 to Count-1.
    ''' </summary>
    Public Function GetDataProvidersSortedByPosition() As List(Of BExDataProvider)
        Dim list As New List(Of BExDataProvider)
        ' With Count 0 the bound is -1, which gives an empty array and an empty list.
        Dim dataProviders(Count - 1) As BExDataProvider
        For Each dp As BExDataProvider In pDic.Values
            ' Example: providers A, B and C with positions 2, 0 and 1 produce [B, C, A]; a
            ' repeated position overwrites a slot and leaves another as Nothing, and an
            ' out-of-range one throws.
            dataProviders.SetValue(dp, dp.Position)
        Next
        list.AddRange(dataProviders)
        Return list
    End Function

    ''' <summary>
    ''' Returns the serialized providers in position order, either all of them or only those in the
    ''' optional filter list.
    ''' </summary>
    Friend Function Serialize(ByVal iWithResult As Boolean, ByVal iServerInit As Boolean, Optional ByVal iDataProviders As ArrayList = Nothing) As BExDeSer_DataProvider()
        Dim ret() As BExDeSer_DataProvider
        ' The array is sized to the filter count when a non-empty filter is given, otherwise to
        ' the whole collection.
        If iDataProviders Is Nothing OrElse iDataProviders.Count <= 0 Then
            ret = CType(Array.CreateInstance(GetType(BExDeSer_DataProvider), Count), BExDeSer_DataProvider())
        Else
            ret = CType(Array.CreateInstance(GetType(BExDeSer_DataProvider), iDataProviders.Count), BExDeSer_DataProvider())
        End If
        Dim i As Integer
        For Each wDataProvider As BExDataProvider In Me.GetDataProvidersSortedByPosition()
            ' Filter membership uses ArrayList.Contains on provider objects; filter entries that
            ' match no provider leave trailing slots of the array as Nothing.
            If Not iDataProviders Is Nothing AndAlso _
               iDataProviders.Count > 0 AndAlso _
               Not iDataProviders.Contains(wDataProvider) Then
                Continue For
            End If
            ret(i) = wDataProvider.Serialize(iWithResult, iServerInit)
            i += 1
        Next
        Return ret
    End Function

    Friend Sub CreateFromDeSer(ByVal iDataProviders() As BExDeSer_DataProvider)
        If iDataProviders Is Nothing Then Return
        For i As Integer = 0 To iDataProviders.Length - 1
            ' Positions are rebuilt from the array index (stored as a string in this field), so
            ' input order defines order, and they restart at 0, so this keeps positions consistent
            ' only when the collection starts empty.
            iDataProviders(i).Position = CStr(i)
            ' Hashtable.Add throws ArgumentException if two entries share a NAME or the name is
            ' already present.
            pDic.Add(iDataProviders(i).NAME, New BExDataProvider(iDataProviders(i), pApp))
            ' The provider is fetched back by name after adding so its Remove event can be wired
            ' to DeleteDP.
            AddHandler Item(iDataProviders(i).NAME).Remove, AddressOf DeleteDP
        Next i
    End Sub

    ''' <summary>
    ''' Without a filter, or with an empty one, results are fetched for every provider; otherwise
    ''' only for providers in the list.
    ''' </summary>
    Friend Sub RetrieveResultSets(Optional ByVal iDataProviders As ArrayList = Nothing)
        Dim wDP As BExDataProvider
        Dim rfc_vt_dp As New RSR_NET_S_DPTable
        Dim rfc_dp As RSR_NET_S_DP
        ' Provider numbers start at 1 and follow hashtable enumeration order, not Position; they
        ' are the keys used later to split the returned tables.
        Dim i As Int16 = 1
        For Each wDP In Me
            If Not iDataProviders Is Nothing AndAlso _
               iDataProviders.Count > 0 AndAlso _
               Not iDataProviders.Contains(wDP) Then
                Continue For
            End If
            rfc_dp = New RSR_NET_S_DP
            rfc_dp.Dpno = i
            rfc_dp.Dpname = wDP.Name
            rfc_vt_dp.Add(rfc_dp)
            ' Adding an Int16 literal keeps the sum Int16, which Option Strict needs since Int16 +
            ' Integer would widen to Integer.
            i += CType(1, Int16)
        Next wDP

        ' Without synchronization the request table is built but nothing is fetched and no
        ' provider receives results.
        If Not pApp.Synchronize Then
            Return
        End If

        ' The mass result object only serves as a holder for the flat tables the remote call
        ' fills, each row tagged with its provider number.
        Dim t As New BExDeSer_ResultABAPMass
        Dim TableDelta As New RRS_NET_S_DELTATable
        Dim Messages As New BICS_PROV_T_MESSAGE

        Try
            ' One call returns the results of all requested providers at once, filling the tables
            ' of t, the delta table and the message table.
            Call CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET_MASS(pApp.Name, _
                                                rfc_vt_dp, _
                                                t.GridData, _
                                                t.GridCHA, _
                                                t.GridCHAVL, _
                                                t.GridFormat, _
                                                t.GridError, _
                                                t.Ranges, _
                                                t.Symbols, _
                                                t.Text, _
                                                t.TextElements, _
                                                TableDelta, _
                                                Messages, _
                                                BExApplication.StatisticInfo)
            ' Records the bytes of this round trip in the application's statistics after a
            ' successful call.
            BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.BytesTransferred, _
                                             BExApplication.BExStatisticHandleType.NetConnector, _
                                             0, _
                                             BExApplication.BExStatisticHandle.RSR_NET_RESULTSET_GET_S.ToString(), _
                                             2, _
                                             CommunicationFactory.SAPConnection.BytesTransferred)
        Catch ex As BExRfcException
            ' Remote-call failures surface as a lost connection, carrying whatever messages the
            ' call returned.
            Throw New BExApplication.BExConnectionLostException(ex, Messages)
        Catch ex As OutOfMemoryException
            ' Memory exhaustion is traced and then reported as a lost connection with a single
            ' client-out-of-memory message that replaces any messages already collected.
            Trace.WriteLine("BExDataProviders.RetrieveResultSets: " & ex.Message)
            Trace.WriteLine(ex.StackTrace)
            Trace.Flush()
            Dim msg As New BICS_PROV_MESSAGE
            msg.Msgid = "RSR_EXCEL_RUNTIME_DE"
            msg.Msgno = "009"
            msg.Text = BExAPITexts.ClientOutOfMemory
            msg.Msgty = "A"
            Messages = New BICS_PROV_T_MESSAGE
            Messages.Add(msg)
            Throw New BExApplication.BExConnectionLostException(New BExRfcException(BExAPITexts.ClientOutOfMemory), Messages)
        Catch ex As Exception
            ' Every other failure is wrapped as a critical program error with the original as
            ' inner exception.
            Throw New Exception("CriticalProgramError", ex)
        End Try

        ' The delta table is applied to the buffer before any provider receives its result.
        BExBuffer.UpdateFromDP(TableDelta)

        ' Each flat table is read through an enumerator primed with its first row; a row variable
        ' left as Nothing means that table is empty or has been read to the end.
        Dim tmpGridData As RSR_NET_GRID_DATA_MASS = Nothing
        Dim tmpGridDataEnum As System.Collections.IEnumerator = t.GridData.GetEnumerator()
        If tmpGridDataEnum.MoveNext() Then
            tmpGridData = DirectCast(tmpGridDataEnum.Current, RSR_NET_GRID_DATA_MASS)
        End If

        Dim tmpGridCha As RSR_NET_GRID_CHA_MASS = Nothing
        Dim tmpGridChaEnum As System.Collections.IEnumerator = t.GridCHA.GetEnumerator()
        If tmpGridChaEnum.MoveNext() Then
            tmpGridCha = DirectCast(tmpGridChaEnum.Current, RSR_NET_GRID_CHA_MASS)
        End If

        Dim tmpGridChavl As RSR_NET_GRID_CHAVL_MASS = Nothing
        Dim tmpGridChavlEnum As System.Collections.IEnumerator = t.GridCHAVL.GetEnumerator()
        If tmpGridChavlEnum.MoveNext() Then
            tmpGridChavl = DirectCast(tmpGridChavlEnum.Current, RSR_NET_GRID_CHAVL_MASS)
        End If

        Dim tmpGridFormat As RSR_NET_GRID_FORMAT_MASS = Nothing
        Dim tmpGridFormatEnum As System.Collections.IEnumerator = t.GridFormat.GetEnumerator()
        If tmpGridFormatEnum.MoveNext() Then
            tmpGridFormat = DirectCast(tmpGridFormatEnum.Current, RSR_NET_GRID_FORMAT_MASS)
        End If

        Dim tmpGridError As RSR_NET_GRID_ERROR_MASS = Nothing
        Dim tmpGridErrorEnum As System.Collections.IEnumerator = t.GridError.GetEnumerator()
        If tmpGridErrorEnum.MoveNext() Then
            tmpGridError = DirectCast(tmpGridErrorEnum.Current, RSR_NET_GRID_ERROR_MASS)
        End If

        Dim tmpRanges As RRX_RANGES_MASS = Nothing
        Dim tmpRangesEnum As System.Collections.IEnumerator = t.Ranges.GetEnumerator()
        If tmpRangesEnum.MoveNext() Then
            tmpRanges = DirectCast(tmpRangesEnum.Current, RRX_RANGES_MASS)
        End If

        Dim tmpText As RRX_TEXT_MASS = Nothing
        Dim tmpTextEnum As System.Collections.IEnumerator = t.Text.GetEnumerator()
        If tmpTextEnum.MoveNext() Then
            tmpText = DirectCast(tmpTextEnum.Current, RRX_TEXT_MASS)
        End If

        Dim tmpSymbols As RSR_XLS_SYMBOLS_MASS = Nothing
        Dim tmpSymbolsEnum As System.Collections.IEnumerator = t.Symbols.GetEnumerator()
        If tmpSymbolsEnum.MoveNext() Then
            tmpSymbols = DirectCast(tmpSymbolsEnum.Current, RSR_XLS_SYMBOLS_MASS)
        End If

        Dim tmpTextSymbols As RRX_TXT_SYMBOLS_MASS = Nothing
        Dim tmpTextSymbolsEnum As System.Collections.IEnumerator = t.TextElements.GetEnumerator()
        If tmpTextSymbolsEnum.MoveNext() Then
            tmpTextSymbols = DirectCast(tmpTextSymbolsEnum.Current, RRX_TXT_SYMBOLS_MASS)
        End If

        ' Walks the providers in request order and takes rows from each flat table like a merge,
        ' so every table must list its rows grouped by provider number in that same order.
        ' Example: requested numbers 1 and 2 with grid rows numbered 1, 1, 2 give the first
        ' provider two rows and the second one.
        For Each s As RSR_NET_S_DP In rfc_vt_dp
            Dim r As New BExDeSer_ResultABAPS
            r.MaxX = s.Max_X
            r.MaxY = s.Max_Y
            ' The Editable flag arrives as "X" or another value and is stored as 1 or 0.
            If s.Editable = "X" Then
                r.Editable = 1
            Else
                r.Editable = 0
            End If

            'GridData
            r.Griddata = New RSR_NET_GRID_DATA_STable()
            If Not tmpGridData Is Nothing Then
                ' Rows are taken only while they carry this provider's number; the first row of
                ' the next provider stays current and is consumed on the next pass of the outer
                ' loop.
                Do While tmpGridData.Dpno = s.Dpno
                    Dim rfc_s As New RSR_NET_GRID_DATA_S()
                    rfc_s.X = tmpGridData.X
                    rfc_s.Y = tmpGridData.Y
                    rfc_s.Data = tmpGridData.Data
                    rfc_s.Content = tmpGridData.Content
                    rfc_s.Kid = tmpGridData.Kid
                    rfc_s.Num_Prec = tmpGridData.Num_Prec
                    rfc_s.Num_Scale = tmpGridData.Num_Scale
                    rfc_s.Row = tmpGridData.Row
                    rfc_s.Column = tmpGridData.Column
                    rfc_s.Input = tmpGridData.Input
                    rfc_s.Isstring = tmpGridData.Isstring
                    rfc_s.Valtype = tmpGridData.Valtype
                    r.Griddata.Add(rfc_s)
                    ' Advances to the next row; once the table is exhausted the row is set to
                    ' Nothing so later providers skip this table entirely.
                    If tmpGridDataEnum.MoveNext() Then
                        tmpGridData = DirectCast(tmpGridDataEnum.Current, RSR_NET_GRID_DATA_MASS)
                    Else
                        tmpGridData = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'GridCha
            r.GridCHA = New RSR_NET_GRID_CHA_STable()
            ' Characteristic rows are split with the same merge pattern as the grid data.
            If Not tmpGridCha Is Nothing Then
                Do While tmpGridCha.Dpno = s.Dpno
                    Dim rfc_s As New RSR_NET_GRID_CHA_S()
                    rfc_s.X = tmpGridCha.X
                    rfc_s.Y = tmpGridCha.Y
                    rfc_s.Data_S = tmpGridCha.Data_S
                    rfc_s.Content = tmpGridCha.Content
                    rfc_s.Tlevel = tmpGridCha.Tlevel
                    rfc_s.Drillstate = tmpGridCha.Drillstate
                    rfc_s.Icon_Shift = tmpGridCha.Icon_Shift
                    rfc_s.Datacelltype = tmpGridCha.Datacelltype
                    rfc_s.Iobjnm_S = tmpGridCha.Iobjnm_S
                    rfc_s.Iobjnm_Column_S = tmpGridCha.Iobjnm_Column_S
                    rfc_s.Iobjnm_Row_S = tmpGridCha.Iobjnm_Row_S
                    rfc_s.Attrinm_S = tmpGridCha.Attrinm_S
                    rfc_s.Valtype = tmpGridCha.Valtype
                    r.GridCHA.Add(rfc_s)
                    If tmpGridChaEnum.MoveNext() Then
                        tmpGridCha = DirectCast(tmpGridChaEnum.Current, RSR_NET_GRID_CHA_MASS)
                    Else
                        tmpGridCha = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'GridChaVL
            r.GridCHAVL = New RSR_NET_GRID_CHAVL_STable()
            ' Characteristic value rows follow the same pattern, a provider without rows getting
            ' an empty table.
            If Not tmpGridChavl Is Nothing Then
                Do While tmpGridChavl.Dpno = s.Dpno
                    Dim rfc_s As New RSR_NET_GRID_CHAVL_S()
                    rfc_s.X = tmpGridChavl.X
                    rfc_s.Y = tmpGridChavl.Y
                    rfc_s.Data_S = tmpGridChavl.Data_S
                    rfc_s.Content = tmpGridChavl.Content
                    rfc_s.Tlevel = tmpGridChavl.Tlevel
                    rfc_s.Drillstate = tmpGridChavl.Drillstate
                    rfc_s.Icon_Shift = tmpGridChavl.Icon_Shift
                    rfc_s.Datacelltype = tmpGridChavl.Datacelltype
                    rfc_s.Chavl_Ext_S = tmpGridChavl.Chavl_Ext_S
                    rfc_s.Iobjnm_S = tmpGridChavl.Iobjnm_S
                    rfc_s.Node_Iobjnm_S = tmpGridChavl.Node_Iobjnm_S
                    rfc_s.Valtype = tmpGridChavl.Valtype
                    rfc_s.Row = tmpGridChavl.Row
                    rfc_s.Column = tmpGridChavl.Column
                    r.GridCHAVL.Add(rfc_s)
                    If tmpGridChavlEnum.MoveNext() Then
                        tmpGridChavl = DirectCast(tmpGridChavlEnum.Current, RSR_NET_GRID_CHAVL_MASS)
                    Else
                        tmpGridChavl = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'GridFormat
            r.GridFormat = New RSR_NET_GRID_FORMAT_STable()
            ' Format rows are split by provider number in the same way.
            If Not tmpGridFormat Is Nothing Then
                Do While tmpGridFormat.Dpno = s.Dpno
                    Dim rfc_s As New RSR_NET_GRID_FORMAT_S()
                    rfc_s.X = tmpGridFormat.X
                    rfc_s.Y = tmpGridFormat.Y
                    rfc_s.Data_S = tmpGridFormat.Data_S
                    rfc_s.Content = tmpGridFormat.Content
                    rfc_s.Datacelltype = tmpGridFormat.Datacelltype
                    r.GridFormat.Add(rfc_s)
                    If tmpGridFormatEnum.MoveNext() Then
                        tmpGridFormat = DirectCast(tmpGridFormatEnum.Current, RSR_NET_GRID_FORMAT_MASS)
                    Else
                        tmpGridFormat = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'GridError
            r.GridError = New RSR_NET_GRID_ERROR_STable()
            ' Error cell rows are split by provider number in the same way.
            If Not tmpGridError Is Nothing Then
                Do While tmpGridError.Dpno = s.Dpno
                    Dim rfc_s As New RSR_NET_GRID_ERROR_S()
                    rfc_s.X = tmpGridError.X
                    rfc_s.Y = tmpGridError.Y
                    rfc_s.Data_S = tmpGridError.Data_S
                    rfc_s.Content = tmpGridError.Content
                    rfc_s.Datacelltype = tmpGridError.Datacelltype
                    r.GridError.Add(rfc_s)
                    If tmpGridErrorEnum.MoveNext() Then
                        tmpGridError = DirectCast(tmpGridErrorEnum.Current, RSR_NET_GRID_ERROR_MASS)
                    Else
                        tmpGridError = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'Ranges
            r.Ranges = New RRX_RANGESTable()
            ' Range rows carry two corner coordinates each and are split by provider number in the
            ' same way.
            If Not tmpRanges Is Nothing Then
                Do While tmpRanges.Dpno = s.Dpno
                    Dim rfc_s As New RRX_RANGES()
                    rfc_s.X1 = tmpRanges.X1
                    rfc_s.Y1 = tmpRanges.Y1
                    rfc_s.X2 = tmpRanges.X2
                    rfc_s.Y2 = tmpRanges.Y2
                    rfc_s.Content = tmpRanges.Content
                    rfc_s.Vbformat = tmpRanges.Vbformat
                    r.Ranges.Add(rfc_s)
                    If tmpRangesEnum.MoveNext() Then
                        tmpRanges = DirectCast(tmpRangesEnum.Current, RRX_RANGES_MASS)
                    Else
                        tmpRanges = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'Text
            r.Text = New RRX_TEXTTable()
            ' Text rows are split by provider number in the same way.
            If Not tmpText Is Nothing Then
                Do While tmpText.Dpno = s.Dpno
                    Dim rfc_s As New RRX_TEXT()
                    rfc_s.Txtid = tmpText.Txtid
                    rfc_s.Fs = tmpText.Fs
                    rfc_s.Txt = tmpText.Txt
                    r.Text.Add(rfc_s)
                    If tmpTextEnum.MoveNext() Then
                        tmpText = DirectCast(tmpTextEnum.Current, RRX_TEXT_MASS)
                    Else
                        tmpText = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'Symbols
            r.Symbols = New RSR_XLS_SYMBOLSTable()
            ' Symbol rows are split by provider number in the same way.
            If Not tmpSymbols Is Nothing Then
                Do While tmpSymbols.Dpno = s.Dpno
                    Dim rfc_s As New RSR_XLS_SYMBOLS()
                    rfc_s.X = tmpSymbols.X
                    rfc_s.Y = tmpSymbols.Y
                    rfc_s.Type = tmpSymbols.Type
                    rfc_s.Axis = tmpSymbols.Axis
                    rfc_s.Node_Posit = tmpSymbols.Node_Posit
                    rfc_s.Tlevel = tmpSymbols.Tlevel
                    rfc_s.Txtid = tmpSymbols.Txtid
                    rfc_s.Txtindex = tmpSymbols.Txtindex
                    rfc_s.Icon_Shift = tmpSymbols.Icon_Shift
                    rfc_s.Position = tmpSymbols.Position
                    rfc_s.Url = tmpSymbols.Url
                    r.Symbols.Add(rfc_s)
                    If tmpSymbolsEnum.MoveNext() Then
                        tmpSymbols = DirectCast(tmpSymbolsEnum.Current, RSR_XLS_SYMBOLS_MASS)
                    Else
                        tmpSymbols = Nothing
                        Exit Do
                    End If
                Loop
            End If

            'TextElements
            r.TextElements = New RRX_TXT_SYMBOLSTable()
            ' Text element rows are split by provider number in the same way, this being the last
            ' table.
            If Not tmpTextSymbols Is Nothing Then
                Do While tmpTextSymbols.Dpno = s.Dpno
                    Dim rfc_s As New RRX_TXT_SYMBOLS()
                    rfc_s.Sym_Type = tmpTextSymbols.Sym_Type
                    rfc_s.Sym_Timedep = tmpTextSymbols.Sym_Timedep
                    rfc_s.Sym_Name = tmpTextSymbols.Sym_Name
                    rfc_s.Sym_Fs = tmpTextSymbols.Sym_Fs
                    rfc_s.Sym_Begin_Group = tmpTextSymbols.Sym_Begin_Group
                    rfc_s.Sym_Caption = tmpTextSymbols.Sym_Caption
                    rfc_s.Sym_Value_Type = tmpTextSymbols.Sym_Value_Type
                    rfc_s.Sym_Value = tmpTextSymbols.Sym_Value
                    rfc_s.Sym_Outputlen = tmpTextSymbols.Sym_Outputlen
                    r.TextElements.Add(rfc_s)
                    If tmpTextSymbolsEnum.MoveNext() Then
                        tmpTextSymbols = DirectCast(tmpTextSymbolsEnum.Current, RRX_TXT_SYMBOLS_MASS)
                    Else
                        tmpTextSymbols = Nothing
                        Exit Do
                    End If
                Loop
            End If


            ' Looked up by name; if no provider has that name any more its assembled result is
            ' dropped.
            wDP = Me.Item(s.Dpname)
            If Not wDP Is Nothing Then
                ' The provider receives only its own slice of the returned tables.
                wDP.RetrieveResultSetMass(r)
            End If
        Next
    End Sub

End Class
