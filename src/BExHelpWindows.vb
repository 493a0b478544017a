' Runs the open, save and value-help dialogs of the open-save services and selector libraries on
' behalf of the BEx application. Every dialog follows the same bracket: send a dialog start event,
' switch the thread to the original culture while the dialog runs, restore the special culture in
' a Finally block, then send the end event. Open and save entry points first check that a
' connection exists and get a provider with its B4HANA flag taken from the connection. An instance
' listens to the application's ProcessCmd event. For INVOKE_SELECTOR it shows a selector for a
' dimension and writes the outcome back into the same BExParameter as DIALOG_STATE, FILTER_*,
' READ_MODE or CMD entries. Callers must call Dispose to detach that listener.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Collections
Imports System.Globalization
Imports System.Threading
Imports OpenSaveServices = com.sap.bi.et.BExOpenSaveServices

#End Region

''' <summary>
''' Instances only route ProcessCmd commands into SelectFilter and OpenWorkbook; the open, save and
''' ValueHelp entry points are Shared and need no instance.
''' </summary>
Public Class BExHelpWindows

#Region " Members "

    ''' <summary>
    ''' Source of the ProcessCmd event, and the owner of the DataProviders collection used to
    ''' resolve dimensions and session handles.
    ''' </summary>
    Private pApp As BExApplication
    Private Shared psCount As Integer

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Subscribes to the application's ProcessCmd event, so from now on the application holds a
    ''' reference to this instance until Dispose removes the handler.
    ''' </summary>
    Public Sub New(iApplication As BExApplication)
        Me.pApp = iApplication
        AddHandler Me.pApp.ProcessCmd, AddressOf Me.ProcessCmd
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns Nothing when there is no connection. Otherwise it returns the OpenObject result,
    ''' because every Catch rethrows and the Return is reached only after OpenObject succeeds.
    ''' </summary>
    Public Shared Function OpenPlanningFunction() As OpenSaveServices.OSOpenResult

        Dim os As OpenSaveServices.IOSServicesProvider
        Dim lResult As New OpenSaveServices.OSOpenResult()

        If com.sap.bi.et.Communication.CommunicationFactory.Connected = True Then


            Try
                os = OpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(OpenSaveServices.OSDataProvType.BEx)
                ' Any nonzero B4HanaMode turns the flag on, for example 2 gives True and 0 gives
                ' False.
                os.B4HANA = (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.B4HanaMode <> 0)

                BExApplication.SendProcessDialogStartEvent("OPEN_DIALOG")
                ' The dialog runs under the original culture. The Finally at the end of this Try
                ' puts the special culture back however the block exits.
                Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo
                lResult = os.OpenObject(common.BExObjects.BExObjectType.Function_Plann, Nothing, Nothing, "")
                ' The end event is sent only when OpenObject returns normally; on an exception
                ' only the culture is restored.
                BExApplication.SendProcessDialogEndEvent()

            Catch ex As OpenSaveServices.OSServerErrorException

                ' An RFC failure inside the server error is unwrapped and reported as a lost
                ' connection in its own right. Any other server error is wrapped whole.
                If ex.InnerException IsNot Nothing AndAlso
                    (TypeOf ex.InnerException Is Communication.BExRfcException OrElse
                     TypeOf ex.InnerException Is Communication.BExRfcRuntimeException) Then
                    ' An exception thrown from a Catch block is not handled by the sibling Catch
                    ' below, so this one reaches the caller as is and is not turned into
                    ' CriticalProgramError.
                    Throw New BExApplication.BExConnectionLostException(ex.InnerException, Nothing)
                Else
                    Throw New BExApplication.BExConnectionLostException(ex, Nothing)
                End If

            Catch ex As Exception
                ' Every other failure, including ones from getting the provider, reaches the
                ' caller as CriticalProgramError with the original exception as inner exception.
                Throw New Exception("CriticalProgramError", ex)
            Finally
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
            End Try
            Return lResult

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Works like OpenPlanningFunction but opens a Sequence object. Returns Nothing when there is
    ''' no connection or no object was returned.
    ''' </summary>
    Public Shared Function OpenPlanningSequence() As OpenSaveServices.OSOpenResult

        Dim os As OpenSaveServices.IOSServicesProvider = Nothing
        Dim lResult As OpenSaveServices.OSOpenResult = Nothing

        If com.sap.bi.et.Communication.CommunicationFactory.Connected = True Then

            Try
                os = OpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(OpenSaveServices.OSDataProvType.BEx)
                os.B4HANA = (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.B4HanaMode <> 0)
                BExApplication.SendProcessDialogStartEvent("OPEN_DIALOG")
                Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo
                lResult = os.OpenObject(common.BExObjects.BExObjectType.Sequence, Nothing, Nothing, "")
                ' The culture is restored here, and again in Finally when OpenObject throws.
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
                ' Here the end event follows the culture restore, whereas OpenPlanningFunction
                ' sends it while the original culture is still active.
                BExApplication.SendProcessDialogEndEvent()
            Catch ex As OpenSaveServices.OSServerErrorException

                If ex.InnerException IsNot Nothing AndAlso
                    (TypeOf ex.InnerException Is Communication.BExRfcException OrElse
                     TypeOf ex.InnerException Is Communication.BExRfcRuntimeException) Then
                    Throw New BExApplication.BExConnectionLostException(ex.InnerException, Nothing)
                Else
                    Throw New BExApplication.BExConnectionLostException(ex, Nothing)
                End If

            Catch ex As Exception
                Throw New Exception("CriticalProgramError", ex)

            Finally
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
            End Try
            Return lResult

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Opens a workbook through the open dialog, titled with the OpenWorkbook text, and returns the
    ''' result. The result is Nothing when there is no connection.
    ''' </summary>
    Public Shared Function OpenWorkbook(Optional ByVal iWindowsHandle As Integer = 0) As OpenSaveServices.OSOpenResult

        Dim os As OpenSaveServices.IOSServicesProvider
        Dim lResult As OpenSaveServices.OSOpenResult = Nothing

        If com.sap.bi.et.Communication.CommunicationFactory.Connected = True Then
            ' The start event is sent outside the Try, so it goes out even when getting the
            ' provider throws. In that case the end event is not sent.
            BExApplication.SendProcessDialogStartEvent("OPEN_DIALOG")
            Try
                os = OpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(OpenSaveServices.OSDataProvType.BEx)
                os.B4HANA = (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.B4HanaMode <> 0)

                Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo
                lResult = os.OpenObject(common.BExObjects.BExObjectType.Workbook, Nothing, Nothing, BExAPITexts.OpenWorkbook)
                BExApplication.SendProcessDialogEndEvent()

            Catch ex As OpenSaveServices.OSServerErrorException

                If ex.InnerException IsNot Nothing AndAlso
                    (TypeOf ex.InnerException Is Communication.BExRfcException OrElse
                     TypeOf ex.InnerException Is Communication.BExRfcRuntimeException) Then
                    Throw New BExApplication.BExConnectionLostException(ex.InnerException, Nothing)
                Else
                    Throw New BExApplication.BExConnectionLostException(ex, Nothing)
                End If

            Catch ex As Exception
                Throw New Exception("CriticalProgramError", ex)
            Finally
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
            End Try
        End If

        Return lResult

    End Function


    ''' <summary>
    ''' Callback that physically stores the view. It receives the technical name, the text and
    ''' whether an existing object was picked for overwrite. Its Boolean result decides whether
    ''' post-processing runs.
    ''' </summary>
    Public Delegate Function DoPhysicalViewSaving(iViewName As String, iText As String, iOverwrite As Boolean) As Boolean

    ''' <summary>
    ''' Works in two phases: the save-as dialog collects a name, then the caller's callback stores
    ''' the view and, on success, the provider post-processes the save. A fatal server message in
    ''' either phase logs off and ends the Sub quietly.
    ''' </summary>
    Public Shared Sub SaveView(iText As String, iDoSaving As DoPhysicalViewSaving)

        Dim os As OpenSaveServices.IOSServicesProvider
        Dim lSaveAsnewresult As OpenSaveServices.OSSaveAsNewResult = Nothing

        If com.sap.bi.et.Communication.CommunicationFactory.Connected = True Then
            BExApplication.SendProcessDialogStartEvent("SAVE_DIALOG")
            os = OpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(OpenSaveServices.OSDataProvType.BEx)
            os.B4HANA = (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.B4HanaMode <> 0)
            Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo
            Try
                ' The object ID is left empty and iText is the proposed text for the dialog.
                lSaveAsnewresult = os.SaveObjectAsNew(common.BExObjects.BExObjectType.View, "", iText, Nothing, "")
                BExApplication.SendProcessDialogEndEvent()
            Catch ex As OpenSaveServices.OSFatalServerMsgException
                ' After LogOff the result stays Nothing, so the callback phase below is skipped.
                Communication.CommunicationFactory.LogOff()
            Catch ex As Exception
                Throw New Exception("CriticalProgramError", ex)
            Finally
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
            End Try

            ' With no result there is nothing to store, so neither the callback nor
            ' post-processing runs.
            If Not lSaveAsnewresult Is Nothing Then

                Try
                    Dim lOverwrite As Boolean
                    ' lOverwrite holds the callback's success result, not the overwrite choice.
                    ' The overwrite choice is passed in as the third argument.
                    lOverwrite = iDoSaving(lSaveAsnewresult.ObjectInfo.ObjTechName, lSaveAsnewresult.ObjectInfo.ObjText, lSaveAsnewresult.ObjectSelectedForOverwrite)
                    If lOverwrite Then
                        ' Post-processing follows only a successful physical save, so the server
                        ' never records a view that was not stored.
                        os.PostProcessSaveAsNew(lSaveAsnewresult)
                    End If
                Catch ex As OpenSaveServices.OSFatalServerMsgException
                    Communication.CommunicationFactory.LogOff()
                Catch ex As Exception
                    Throw New Exception("CriticalProgramError", ex)
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Callback that physically stores the workbook under the given ID and text. The third argument
    ''' receives the selected folder's ID.
    ''' </summary>
    Public Delegate Function DoPhysicalWorkbookSaving(iWorkbookID As String, iText As String, iRole As String) As Boolean

    ''' <summary>
    ''' Returns the messages from post-processing after a successful save. It returns Nothing when
    ''' there is no connection, when a fatal server message caused a logoff, when the dialog gave no
    ''' result or when the callback returned False. eNewName is set only on success.
    ''' </summary>
    Public Shared Function SaveWorkbook(iText As String, iDoSaving As DoPhysicalWorkbookSaving, Optional ByRef eNewName As String = "") As common.BExMsg.BExMessages

        Dim os As OpenSaveServices.IOSServicesProvider
        Dim lSaveAsnewresult As OpenSaveServices.OSSaveAsNewResult = Nothing
        Dim lOBjID As String

        If com.sap.bi.et.Communication.CommunicationFactory.Connected = True Then
            BExApplication.SendProcessDialogStartEvent("SAVE_DIALOG")
            os = OpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(OpenSaveServices.OSDataProvType.BEx)
            os.B4HANA = (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.B4HanaMode <> 0)

            Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo

            Try
                ' A fresh 25-character GUID is proposed as the object ID for the dialog.
                lSaveAsnewresult = os.SaveObjectAsNew(common.BExObjects.BExObjectType.Workbook, common.BExGUID.GetGuid25, iText, Nothing, BExAPITexts.SaveWorkbook)
                BExApplication.SendProcessDialogEndEvent()
            Catch ex As OpenSaveServices.OSFatalServerMsgException
                Communication.CommunicationFactory.LogOff()
            Catch ex As Exception
                Throw New Exception("CriticalProgramError", ex)
            Finally
                Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
            End Try

            If Not lSaveAsnewresult Is Nothing Then

                ' Overwriting keeps the existing object's key. Otherwise a new GUID is generated
                ' here, separate from the one proposed to the dialog above.
                If lSaveAsnewresult.ObjectSelectedForOverwrite Then
                    lOBjID = lSaveAsnewresult.ObjectInfo.ObjKey
                Else
                    lOBjID = common.BExGUID.GetGuid25()
                End If

                Try

                    ' When the callback returns False, control falls through to the final Return
                    ' Nothing.
                    If iDoSaving(lOBjID, lSaveAsnewresult.ObjectInfo.ObjText, lSaveAsnewresult.SelectedFolderInfo.FolderID) Then

                        eNewName = lSaveAsnewresult.ObjectInfo.ObjText
                        ' The ID the callback saved under is written into the result before
                        ' post-processing, so both refer to the same workbook.
                        lSaveAsnewresult.ObjectInfo.ObjKey = lOBjID
                        ' Starts as Nothing; whatever PostProcessSaveAsNew leaves in it is
                        ' returned to the caller.
                        Dim lMessages As common.BExMsg.BExMessages = Nothing

                        os.PostProcessSaveAsNew(lSaveAsnewresult, lMessages)
                        Return lMessages

                    End If
                Catch ex As OpenSaveServices.OSFatalServerMsgException
                    ' After LogOff the function falls through to Return Nothing.
                    Communication.CommunicationFactory.LogOff()
                Catch ex As Exception
                    Throw New Exception("CriticalProgramError", ex)
                End Try

            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Dispatches on the first CMD value, and any command not listed is ignored. OPEN_QUERY only
    ''' writes a trace line. INVOKE_SELECTOR resolves the dimension named by IOBJNM in the data
    ''' provider named by DATA_PROVIDER, then hands the same parameter object to SelectFilter, which
    ''' writes its results into it.
    ''' </summary>
    Private Sub ProcessCmd(iParameter As BExParameter)

        Select Case iParameter("CMD", 0)
            Case "OPEN_QUERY"
                Trace.WriteLine("BExHelpWindows.ProcessCmd:01")

            Case "INVOKE_SELECTOR"

                Dim lDimension As BExDimension
                Dim lInfoObject As String
                Dim lDataProvider As String

                lInfoObject = iParameter("IOBJNM", 0)
                lDataProvider = iParameter("DATA_PROVIDER", 0)
                lDimension = pApp.DataProviders(lDataProvider).Request.Dimensions(lInfoObject)
                SelectFilter(lDimension, iParameter)

            Case "OPEN_WORKBOOK"
                ' The open result is discarded here; only the dialog's side effects remain.
                OpenWorkbook(0)
        End Select

    End Sub

    ''' <summary>
    ''' Detaches the handler added in the constructor. Without it the application keeps calling
    ''' ProcessCmd on this instance.
    ''' </summary>
    Public Sub Dispose()
        RemoveHandler Me.pApp.ProcessCmd, AddressOf ProcessCmd
    End Sub

    ''' <summary>
    ''' Shows a selector for one dimension and records the choice in iParameter. Plain
    ''' characteristics get a selector preloaded with the dimension's current filters and hierarchy,
    ''' and structures go to SetFilterForStructureMembers. Cancelling, or a characteristic without
    ''' value help, sets CMD to NOTHING. The end event is sent only when no exception escapes.
    ''' </summary>
    Private Sub SelectFilter(iDimension As BExDimension, iParameter As BExParameter)

        BExApplication.SendProcessDialogStartEvent("SELECTOR")
        Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo

        Try

            If iDimension.IsStructure = False Then

                Dim lInfoObject As String
                Dim lDataProvider As String
                Dim lFilter As BExFilter
                Dim lSelectionContextObject As com.sap.bi.et.selector.api.ISelContext
                Dim lDialog As com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog

                Try

                    ' The INFOCUBE entry, not IOBJNM, is what the selector context receives as its
                    ' third argument.
                    lInfoObject = iParameter("INFOCUBE", 0)
                    lDataProvider = iParameter("DATA_PROVIDER", 0)

                    lDialog = New Global.com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog

                    ' A hierarchy is offered when the dimension names one and either the global
                    ' flag is on or the dimension's hierarchy is active.
                    If iDimension.HierarchyName <> "" AndAlso (BExUtil.isActiveANA_SHOW_VALUES_HIER OrElse iDimension.HierarchyActive) Then

                        Dim lDate As String
                        ' A missing hierarchy date, either "00000000" or empty, falls back to the
                        ' request's SRDate. When that is empty too, today's date is used. Either
                        ' way the result is written as yyyyMMdd.
                        If iDimension.HierarchyDate = "00000000" Or iDimension.HierarchyDate = "" Then
                            If Not iDimension.Request.State.SRDate = "" Then
                                ' CDate parses under the current culture, which at this point is
                                ' the original culture set at the start of this method.
                                lDate = Format(CDate(iDimension.Request.State.SRDate), "yyyyMMdd")
                            Else
                                lDate = Format(DateTime.Today, "yyyyMMdd")
                            End If
                        Else
                            lDate = iDimension.HierarchyDate
                        End If

                        ' With ShortDatePattern set to yyyyMMdd, ParseExact with the standard
                        ' format "d" accepts exactly that eight-digit layout.
                        Dim ldateinfo As New System.Globalization.DateTimeFormatInfo
                        ldateinfo.ShortDatePattern = "yyyyMMdd"
                        Dim lDateTime As DateTime
                        ' An unparseable hierarchy date is traced and replaced by today's date.
                        ' That value has just been formatted with the same pattern, so the retry
                        ' parses.
                        Try
                            lDateTime = DateTime.ParseExact(lDate, "d", ldateinfo)
                        Catch exc As FormatException
                            System.Diagnostics.Trace.WriteLine("BEXHelpWIndows.SelectFIlter: FormatEXception (" & lDate & ")")
                            lDate = Format(DateTime.Today, "yyyyMMdd")
                            lDateTime = DateTime.ParseExact(lDate, "d", ldateinfo)
                        End Try

                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.Planning,
                                                                                                                 iDimension.InfoObject,
                                                                                                                 lInfoObject,
                                                                                                                 iDimension.HierarchyName,
                                                                                                                 iDimension.HierarchyVersion,
                                                                                                                 lDateTime,
                                                                                                                 "",
                                                                                                                 iDimension.HierarchySID)

                        ' Several hierarchy nodes may be chosen, but the exclude option is
                        ' switched off for hierarchy selection.
                        lSelectionContextObject.SelectionObject.HierMultiplicity = selector.api.SELTMultiplicity.Multiple
                        lSelectionContextObject.SelectionObject.IsHierarchyActive = True
                        lSelectionContextObject.SelectionObject.AllowExcludeOption = False

                    Else
                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.Planning, iDimension.InfoObject, lInfoObject)
                    End If

                    ' Presentations not covered by the mapping get the selector enum's default
                    ' value.
                    lSelectionContextObject.DisplayFormat = ConvertToSELTPresentation(iDimension.Presentation)
                    ' The selector reads within the session of the data provider named by
                    ' DATA_PROVIDER.
                    lSelectionContextObject.SelectionObject.SessionHandle = pApp.DataProviders(lDataProvider).Request.Handle

                    'New with BW 6.20
                    Select Case iDimension.MemberAccessMode
                        ' Maps the dimension's member access mode one to one onto the selector's
                        ' read mode.
                        Case BExDimension.BExMemberAccessMode.Attributes
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Attribute
                        Case BExDimension.BExMemberAccessMode.CharacteristiRelation
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Relation
                        Case BExDimension.BExMemberAccessMode.Dimension
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Dimension_or_Cube
                        Case BExDimension.BExMemberAccessMode.TRex
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.TRex_Search
                        Case BExDimension.BExMemberAccessMode.MasterData
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Master_Data
                        Case BExDimension.BExMemberAccessMode.Query
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Query
                        Case BExDimension.BExMemberAccessMode.Default
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Default_Read_Mode
                        ' Any access mode not listed above reads as Query.
                        Case Else
                            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Query
                    End Select

                    ' Each existing filter becomes a preselected value, so the dialog opens
                    ' showing the dimension's current restriction.
                    For Each lFilter In iDimension.Filters
                        Dim lselectedvalue As selector.api.ISelFullSelectedValue = lSelectionContextObject.Selections.CreateSelectedValue
                        lselectedvalue.ValueLowExt = lFilter.LowExt
                        lselectedvalue.ValueLowText = lFilter.LowText
                        lselectedvalue.ValueHighExt = lFilter.HighExt
                        lselectedvalue.ValueHighText = lFilter.HighText
                        lselectedvalue.ValueLowInt = lFilter.Low

                        ' Int32.Parse throws FormatException on a non-numeric flag. The outer
                        ' Catch then turns it into CriticalProgramError.
                        lselectedvalue.LowFlag = Int32.Parse(lFilter.Factor.LOWFLAG)
                        lselectedvalue.HighFlag = Int32.Parse(lFilter.Factor.HIGHFLAG)

                        lselectedvalue.ValueHighInt = lFilter.High
                        lselectedvalue.ValueOperator = lFilter.OperatorString
                        lselectedvalue.ValueSign = lFilter.SignString
                        ' Hierarchy details are attached only when the hierarchy is actually
                        ' active, which is stricter than the condition used to build the context
                        ' above.
                        If iDimension.HierarchyName <> "" AndAlso iDimension.HierarchyActive Then
                            lselectedvalue.HierName = iDimension.HierarchyName
                            lselectedvalue.HierNameFlag = selector.api.SELTLowHighFlag.Low_Selection
                            ' The hierarchy is looked up with a fixed key-date string. When no
                            ' match is found, only the name and flag set above are carried over.
                            Dim lhierarchy As BExHierarchy = iDimension.Hierarchies.Item(iDimension.HierarchyName, iDimension.HierarchyVersion, "99991231")
                            If Not lhierarchy Is Nothing Then
                                lselectedvalue.HierText = lhierarchy.Text
                                ' For time-dependent selections the date-to fields are blanked and
                                ' flagged Empty.
                                If lSelectionContextObject.SelectionObject.IsTimeDependent OrElse lSelectionContextObject.SelectionObject.IsStructureTimeDependent Then
                                    lselectedvalue.HierDateTo = ""
                                    lselectedvalue.HierDateToExt = ""
                                    lselectedvalue.HierDateToText = ""
                                    lselectedvalue.HierDateToFlag = selector.api.SELTLowHighFlag.Empty
                                End If
                            End If
                            lSelectionContextObject.SelectionObject.AllowExcludeOption = False


                        End If

                        ' For Between filters with a High value, that High value is also passed as
                        ' the node InfoObject name.
                        If lFilter.Operator = BExFilters.BExOperator.Between AndAlso lFilter.High <> "" Then
                            lselectedvalue.NodeIObjName = lFilter.High
                            ' Without a hierarchy name the hierarchy flag is cleared and exclusion
                            ' is disallowed.
                            If iDimension.HierarchyName = "" Then
                                'Attention: hierarchy is set to no hierarchy calculation ... 20040217
                                lselectedvalue.HierNameFlag = selector.api.SELTLowHighFlag.Empty
                                lSelectionContextObject.SelectionObject.AllowExcludeOption = False

                            End If
                        End If

                        ' For these range and comparison operators the Low and High values are
                        ' copied into the NC fields too. CopySelectionToParameter reads them back
                        ' for the same operators.
                        If lFilter.OperatorString = "BT" OrElse
                           lFilter.OperatorString = "NB" OrElse
                           lFilter.OperatorString = "GT" OrElse
                           lFilter.OperatorString = "GE" OrElse
                           lFilter.OperatorString = "LT" OrElse
                           lFilter.OperatorString = "LE" Then
                            lselectedvalue.ValueHighIntNC = lFilter.High
                            lselectedvalue.ValueLowIntNC = lFilter.Low
                        End If

                        lselectedvalue.InfoObjectName = iDimension.InfoObject
                        lSelectionContextObject.Selections.Add(lselectedvalue)
                        ' Reassigned on every pass, so it ends up pointing at the full collection.
                        ' When the dimension has no filters, the dialog's Selections is never set
                        ' here.
                        lDialog.Selections = lSelectionContextObject.Selections

                    Next

                    ' This is a shared setting, so it also applies to every other selector dialog
                    ' shown afterwards.
                    Selector.BExSelectorDialog.SelUIDialog.IsNonExisitngMasterDataValuesSupported = BExUtil.isActiveANA_NON_EXIST_MDVAL
                    lDialog.SelectorContext = lSelectionContextObject

                    ' Both operands of Or are evaluated. An active hierarchy opens the dialog even
                    ' when the attribute forbids value help.
                    If CType(lDialog.SelectorContext.SelectionObject, selector.api.ISelAttribute).AllowValueHelp Or
                       iDimension.HierarchyActive Then
                        ' ShowSelector returns False on cancel, which leads to CMD NOTHING below.
                        If lDialog.ShowSelector Then
                            ' When the user switched read mode in the dialog, the new mode's name
                            ' is recorded under MEMBER_ACESS.
                            If Not (lDialog.SelectorContext.SelectionObject.ReadMode = iDimension.MemberAccessMode) Then
                                iParameter.Add("MEMBER_ACESS", lDialog.SelectorContext.SelectionObject.ReadMode.ToString())
                            End If

                            ' Adds a one-letter READ_MODE code. TRex_Search and Default_Read_Mode
                            ' add no entry.
                            Select Case lDialog.SelectorContext.SelectionObject.ReadMode
                                Case selector.api.SELTReadMode.Master_Data
                                    iParameter.Add("READ_MODE", "M")
                                Case selector.api.SELTReadMode.Dimension_or_Cube
                                    iParameter.Add("READ_MODE", "D")
                                Case selector.api.SELTReadMode.Query
                                    iParameter.Add("READ_MODE", "Q")
                                Case selector.api.SELTReadMode.Relation
                                    iParameter.Add("READ_MODE", "P")
                                Case selector.api.SELTReadMode.Attribute
                                    iParameter.Add("READ_MODE", "A")
                            End Select


                            CopySelectionToParameter(lDialog, iParameter)
                            If Not lDialog.Selections Is Nothing Then
                                ' And does not short-circuit, so CheckServerEnhanceRefreshMenu is
                                ' called whenever Selections is not Nothing. The selector pause
                                ' flag is set only when all three conditions hold.
                                If lDialog.Selections.Count > 0 And BExApplication.bPauseRefresh And BExUtil.CheckServerEnhanceRefreshMenu() Then
                                    BExApplication.bPauseRefreshSelector = True
                                End If
                            End If

                        Else
                            iParameter.Add("CMD", "NOTHING")
                        End If
                    Else
                        pApp.Messages.AddRenderMessage(BExAPITexts.CannotInvokeValueHelpForThisCharacteristic, BExMessage.MessageType.Error, "BExHelpWindows - SelectFilter")
                        iParameter.Add("CMD", "NOTHING")
                    End If

                Catch ex As Exception
                    ' Every failure in the characteristic branch, including the flag parsing
                    ' above, is reported as CriticalProgramError.
                    Throw New Exception("CriticalProgramError", ex)
                End Try
            Else

                SetFilterForStructureMembers(iDimension, iParameter)
            End If

        Finally
            Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
        End Try

        ' Sent after the culture is restored, and only when no exception escaped.
        BExApplication.SendProcessDialogEndEvent()

    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Shows a single-type selector for a dimension and returns the low texts when iText is True,
    ''' otherwise the low external keys, of the chosen values. The array is empty on cancel or when
    ''' value help is not allowed. iSingleValue selects the HistoryValueHelp caller instead of
    ''' Planning.
    ''' </summary>
    Public Shared Function ValueHelp(iDimension As BExDimension, iSingleValue As Boolean, iText As Boolean, Optional iHandle As String = "") As String()

        Dim lDialog As com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog
        Dim lSelectionContextObject As com.sap.bi.et.selector.api.ISelContext
        Dim lArrayList As New ArrayList

        BExApplication.SendProcessDialogStartEvent("SELECTOR")
        Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo

        Try

            If Not iDimension.IsStructure Then

                lDialog = New Global.com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog

                If iDimension.HierarchyActive Then
                    Dim lDate As String
                    ' Only "00000000" is replaced, by a fixed far key date. An empty HierarchyDate
                    ' makes ParseExact throw FormatException, which leaves the method after the
                    ' Finally restores the culture.
                    If iDimension.HierarchyDate = "00000000" Then
                        lDate = "99991231"
                    Else
                        lDate = iDimension.HierarchyDate
                    End If

                    Dim ldateinfo As New System.Globalization.DateTimeFormatInfo
                    ldateinfo.ShortDatePattern = "yyyyMMdd"
                    Dim lDateTime As DateTime = DateTime.ParseExact(lDate, "d", ldateinfo)
                    If iSingleValue Then
                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.HistoryValueHelp,
                                                                                                                 iDimension.InfoObject, Nothing,
                                                                                                                 iDimension.HierarchyName,
                                                                                                                 iDimension.HierarchyVersion,
                                                                                                                 lDateTime,
                                                                                                                 "",
                                                                                                                 iDimension.HierarchySID)
                    Else
                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.Planning,
                                                                                                                 iDimension.InfoObject, Nothing,
                                                                                                                 iDimension.HierarchyName,
                                                                                                                 iDimension.HierarchyVersion,
                                                                                                                 lDateTime,
                                                                                                                 "",
                                                                                                                 iDimension.HierarchySID)
                    End If
                    lSelectionContextObject.SelectionObject.HierMultiplicity = selector.api.SELTMultiplicity.Multiple
                    lSelectionContextObject.SelectionObject.IsHierarchyActive = True
                    lSelectionContextObject.SelectionObject.AllowExcludeOption = False

                Else

                    If iSingleValue Then
                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.HistoryValueHelp, iDimension.InfoObject, "")
                        ' Restrictions are allowed only in the single-value case without
                        ' hierarchy.
                        lSelectionContextObject.SelectionObject.AllowRestrictions = True
                    Else
                        lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.Planning, iDimension.InfoObject, "")
                    End If

                End If
                ' Always reads master data, whatever the dimension's member access mode is.
                lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Master_Data

                lSelectionContextObject.SelectorType = selector.api.SELTSelectorType.Single

                ' An empty handle leaves the context's default session handle in place.
                If iHandle <> "" Then
                    lSelectionContextObject.SelectionObject.SessionHandle = iHandle
                End If

                ' This is a shared flag of the selector library, set from the application's
                ' setting before each dialog.
                selector.api.SELConvert.IsReadModePRequired = BExUtil.IsReadModePRequired

                lDialog.SelectorContext = lSelectionContextObject

                If CType(lDialog.SelectorContext.SelectionObject, selector.api.ISelAttribute).AllowValueHelp Then
                    If lDialog.ShowSelector Then
                        If Not lDialog.Selections Is Nothing Then
                            For Each lvalue As selector.api.ISelSelectedValue In lDialog.Selections
                                If iText Then
                                    lArrayList.Add(lvalue.ValueLowText)
                                Else
                                    lArrayList.Add(lvalue.ValueLowExt)
                                End If
                            Next
                        End If
                    End If
                End If
            Else

                ' For structures the selectable values are the dimension's own members. Exactly
                ' one value can be picked, with no ranges and no expand or collapse.
                lDialog = New Global.com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog
                lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.StructureMembers, iDimension.InfoObject)
                lSelectionContextObject.ValueSource = New SelStructureMemberSelections(iDimension.Members)

                If iSingleValue Then
                    lSelectionContextObject.SelectionObject.AllowRestrictions = True
                End If
                lSelectionContextObject.AllowExpandCollapse = False
                lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Master_Data
                lSelectionContextObject.SelectionObject.ValueMultiplicity = com.sap.bi.et.selector.api.SELTMultiplicity.Single
                lSelectionContextObject.SelectionObject.RangeMultiplicity = com.sap.bi.et.selector.api.SELTMultiplicity.None
                lSelectionContextObject.SelectorType = selector.api.SELTSelectorType.Single

                If iHandle <> "" Then
                    lSelectionContextObject.SelectionObject.SessionHandle = iHandle
                End If
                lDialog.SelectorContext = lSelectionContextObject

                If CType(lDialog.SelectorContext.SelectionObject, selector.api.ISelAttribute).AllowValueHelp Then
                    If lDialog.ShowSelector Then
                        If Not lDialog.Selections Is Nothing Then
                            For Each lvalue As selector.api.ISelSelectedValue In lDialog.Selections
                                If iText Then
                                    lArrayList.Add(lvalue.ValueLowText)
                                Else
                                    lArrayList.Add(lvalue.ValueLowExt)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' Not reached when an exception escapes; the Finally still restores the culture.
            BExApplication.SendProcessDialogEndEvent()

        Finally
            Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
        End Try
        ' The typed ToArray yields a String array. With nothing selected it is an empty array,
        ' never Nothing.
        Return CType(lArrayList.ToArray(GetType(String)), String())

    End Function

    ''' <summary>
    ''' Same dialog as the dimension overload but only for an InfoObject name, with no hierarchy and
    ''' no session handle, always reading master data.
    ''' </summary>
    Public Shared Function ValueHelp(iInfoObject As String, iSingleValue As Boolean, iText As Boolean) As String()

        Dim lDialog As com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog
        Dim lSelectionContextObject As com.sap.bi.et.selector.api.ISelContext
        Dim lArrayList As New ArrayList

        BExApplication.SendProcessDialogStartEvent("SELECTOR")
        Thread.CurrentThread.CurrentCulture = BExApiSession.OriginalCultureInfo

        Try

            lDialog = New Global.com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog

            If iSingleValue Then
                lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.HistoryValueHelp, iInfoObject, "")
            Else
                lSelectionContextObject = com.sap.bi.et.selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.Planning, iInfoObject, "")
            End If

            lSelectionContextObject.SelectionObject.ReadMode = selector.api.SELTReadMode.Master_Data
            lSelectionContextObject.SelectorType = selector.api.SELTSelectorType.Single

            lDialog.SelectorContext = lSelectionContextObject

            If CType(lDialog.SelectorContext.SelectionObject, selector.api.ISelAttribute).AllowValueHelp Then
                If lDialog.ShowSelector Then
                    If Not lDialog.Selections Is Nothing Then
                        For Each lvalue As selector.api.ISelSelectedValue In lDialog.Selections
                            If iText Then
                                lArrayList.Add(lvalue.ValueLowText)
                            Else
                                lArrayList.Add(lvalue.ValueLowExt)
                            End If
                        Next
                    End If
                End If
            End If

        Finally
            Thread.CurrentThread.CurrentCulture = BExApiSession.SpecialCultureInfo
        End Try

        ' The end event follows the Finally and is skipped when an exception escapes.
        BExApplication.SendProcessDialogEndEvent()

        Return CType(lArrayList.ToArray(GetType(String)), String())

    End Function

#End Region

#Region " Private Helper Methods "

    ''' <summary>
    ''' Writes each selected value under numbered FILTER_* keys starting at 1. For example, two
    ''' selections give FILTER_IOBJNM entries 1 and 2, each with its own low, high, operator and
    ''' sign.
    ''' </summary>
    Private Shared Sub CopySelectionToParameter(lSelector As com.sap.bi.et.selector.BExSelectorDialog.SelUIDialog,
                                               ByRef iParameter As BExParameter)

        'Take only the two single selection tables, ignore member selection! --> call olap_help screen

        'collect counter
        Dim lCounter As Integer = 0
        Dim lSelectedValue As com.sap.bi.et.selector.api.ISelFullSelectedValue

        ' With no selection collection, only CANCELED is recorded. No FILTER_* entries and no
        ' FILTER_COLLAPS are added.
        If lSelector.Selections Is Nothing Then
            iParameter.Add("DIALOG_STATE", "CANCELED")

        Else
            'if no value selected canceled is set --> for avoiding proplem with measure and G_UNDEF_ENTRY -1 ... jc20031216 if member is -1 then GT lines
            'G_undef_entry (-1) is not a value 

            If lSelector.Selections.Count = 0 Then
                iParameter.Add("DIALOG_STATE", "CANCELED")

            Else
                iParameter.Add("DIALOG_STATE", "OKAY")

            End If
            For Each lSelectedValue In lSelector.Selections

                lCounter += 1
                ' lCounter ties all entries of one selected value together under the same index.
                iParameter.Add("FILTER_IOBJNM", lCounter, lSelectedValue.InfoObjectName)
                iParameter.Add("FILTER_VALUE_LOW", lCounter, lSelectedValue.ValueLowInt)
                iParameter.Add("FILTER_VALUE_HIGH", lCounter, lSelectedValue.ValueHighInt)
                iParameter.Add("FILTER_OPERATOR", lCounter, lSelectedValue.ValueOperator)

                'Check if node is set
                If Not lSelectedValue.NodeIObjName Is Nothing AndAlso lSelectedValue.NodeIObjName <> "" Then
                    ' The node name is added only when it is present and not empty.
                    iParameter.Add("FILTER_NODE_IOBJNM", lCounter, lSelectedValue.NodeIObjName)
                End If

                iParameter.Add("FILTER_SIGN", lCounter, lSelectedValue.ValueSign)

                If lSelectedValue.ValueOperator = "BT" OrElse
                   lSelectedValue.ValueOperator = "NB" OrElse
                   lSelectedValue.ValueOperator = "GT" OrElse
                   lSelectedValue.ValueOperator = "GE" OrElse
                   lSelectedValue.ValueOperator = "LT" OrElse
                   lSelectedValue.ValueOperator = "LE" Then
                    ' For range and comparison operators, the low and high values are written
                    ' again at the same index, this time from the NC fields.
                    iParameter.Add("FILTER_VALUE_LOW", lCounter, lSelectedValue.ValueLowIntNC)
                    iParameter.Add("FILTER_VALUE_HIGH", lCounter, lSelectedValue.ValueHighIntNC)
                End If
            Next

            ' Added whenever a selection collection exists, even an empty one.
            iParameter.Add("FILTER_COLLAPS", "")

        End If

    End Sub

    ''' <summary>
    ''' Preselects every visible structure member as an EQ value keyed by its ElementUID and shows
    ''' the selector. On confirmation it replaces the dimension's member list with the chosen
    ''' members and records them in iParameter. Values go under FILTER_VALUE with indexes from 1,
    ''' while FILTER_IOBJNM and FILTER_COLLAPSE use index 0.
    ''' </summary>
    Private Sub SetFilterForStructureMembers(iDimension As BExDimension, iParameter As BExParameter)
        Dim lSelectionContextObject As selector.api.SelContext
        Dim lCount As Integer = 0
        Dim lValue As com.sap.bi.et.selector.api.ISelFullSelectedValue
        Dim lselected As BExMember
        Dim lMemberList As IList = New ArrayList
        Dim lBW20 As Boolean = False

        Try
            lSelectionContextObject = selector.api.SELContextFactory.GetDefaultContext(selector.api.SELTCaller.StructureMembers, iDimension.InfoObject)
            lSelectionContextObject.ValueSource = New SelStructureMemberSelections(iDimension.Members)
            CType(lSelectionContextObject.SelectionObject, selector.api.ISelAttribute).AllowValues = True
            lSelectionContextObject.Selections.Clear()
            For Each lselected In iDimension.Members
                ' Hidden members start unselected in the dialog.
                If lselected.Visiblity = BExMember.BExVisibility.Visible Then
                    lValue = lSelectionContextObject.Selections.CreateSelectedValue
                    lValue.ValueLowInt = lselected.ElementUID
                    lValue.ValueLowExt = lselected.ElementUID
                    Dim lExtValue As String = lselected.ToString
                    If Not lExtValue Is Nothing Then
                        ' CrLf is replaced by a space so multi-line member names show on one line.
                        lExtValue = lExtValue.Replace(ControlChars.CrLf, " ")
                    Else
                        lExtValue = ""
                    End If
                    lValue.ValueLowExtNC = lExtValue
                    lValue.ValueLowText = lExtValue
                    lValue.ValueOperator = "EQ"
                    lValue.InfoObjectName = iDimension.InfoObject
                    lSelectionContextObject.Selections.Add(lValue)
                End If
            Next

            If lBW20 Then
                lSelectionContextObject.Selections.Clear()
            End If

            Dim lShowControl As New selector.BExSelectorDialog.SelUIDialog
            lShowControl.Selections = lSelectionContextObject.Selections
            lShowControl.SelectorContext = lSelectionContextObject

            If lShowControl.ShowSelector Then

                ' A confirmed dialog without a selection collection is treated as a cancel and
                ' leaves the Sub at once.
                If lShowControl.Selections Is Nothing Then
                    iParameter.Add("CMD", "NOTHING")
                    iParameter.Add("DIALOG_STATE", "CANCELED")
                    Exit Sub
                End If

                If lShowControl.Selections.Count = 0 Then
                    iParameter.Add("DIALOG_STATE", "CANCELED")
                Else
                    iParameter.Add("DIALOG_STATE", "OKAY")
                End If

                For Each lValue In lShowControl.Selections
                    lMemberList.Add(lValue.ValueLowInt)
                Next

                ' An empty choice leaves the dimension's members unchanged.
                If lMemberList.Count > 0 Then
                    iDimension.Members.SetMembers(lMemberList)
                End If

                ' lCount is still 0 here. With three chosen members, for example, FILTER_IOBJNM
                ' and FILTER_COLLAPSE sit at index 0 and FILTER_VALUE entries at 1, 2 and 3.
                iParameter.Add("FILTER_IOBJNM", lCount, iDimension.InfoObject)
                iParameter.Add("FILTER_COLLAPSE", lCount, "")
                For Each lValue In lShowControl.Selections
                    lCount += 1
                    iParameter.Add("FILTER_VALUE", lCount, lValue.ValueLowInt)
                    iParameter.Add("FILTER_OPERATOR", lCount, lValue.ValueOperator)
                    iParameter.Add("FILTER_SIGN", lCount, lValue.ValueSign)
                Next

            Else
                ' A cancelled dialog sets only CMD NOTHING, without DIALOG_STATE.
                iParameter.Add("CMD", "NOTHING")
            End If

        Catch ex As Exception
            Throw New Exception("CriticalProgramError", ex)
        End Try


    End Sub

#End Region


#Region "OLAP_HELP"

    ''' <summary>
    ''' Maps the dimension presentation to the selector presentation.
    ''' </summary>
    Private Function ConvertToSELTPresentation(iDimensionPresentation As BExDimension.BExDimensionPresentation) As com.sap.bi.et.selector.api.SELTPresentation
        ' Any presentation not listed falls through to Return Nothing, which becomes the return
        ' type's default value.
        Select Case iDimensionPresentation
            Case BExDimension.BExDimensionPresentation.Text
                Return selector.api.SELTPresentation.Text
            Case BExDimension.BExDimensionPresentation.KeyText
                Return selector.api.SELTPresentation.KeyText
            Case BExDimension.BExDimensionPresentation.TextKey
                Return selector.api.SELTPresentation.TextKey
            Case BExDimension.BExDimensionPresentation.Key
                Return selector.api.SELTPresentation.Key
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the table in a shared field of the selector library, so it applies to every later
    ''' selector until it is replaced.
    ''' </summary>
    Public Shared Sub SetPlanningforF4(selPlanningTable As DataTable)
        com.sap.bi.et.selector.api.SelGetMetaData.lDtTable = selPlanningTable
    End Sub

#End Region

End Class
