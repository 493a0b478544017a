' Registers and unregisters the assembly that holds the BExApplication type for COM interop,
' during install and uninstall, and writes each outcome to the Windows Application event log and
' to Trace. It also holds the support types that use that API. BExParameter keeps name-and-index
' parameter values and serialises them to XML through a temp file guarded by a named semaphore.
' BExBuffer is a shared ID-to-value cache that backend deltas fill and a connection change clears.
' SelStructureMemberSelections and SelStructureMemberValue feed a list of members to the selector
' dialog. That selector supports plain values only.
Imports Microsoft.VisualBasic.MyServices
Imports Microsoft
Imports System
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports com.sap.bi.et.selector.api
Imports com.sap.bi.et.selector.dialog


''' <summary>
''' Setup tooling runs this installer because of the RunInstaller(True) attribute. Both Install and
''' Uninstall first let the base Installer do its work, then call their own parameterless overloads,
''' which do the COM work.
''' </summary>
<RunInstaller(True)> Public Class BExInstaller
    Inherits Installer
    ''' <summary>
    ''' Shared, but only the instance constructor assigns it. RegisterComComponents and
    ''' UnRegisterComComponents are shared, yet they need an instance to be built first, or psLog is
    ''' still Nothing when they write to it.
    ''' </summary>
    Private Shared psLog As EventLog ' Needed to register the  EventLog in Install and Uninstall
    Private components As System.ComponentModel.IContainer


    ''' <summary>
    ''' Runs on every construction. It makes sure the event source exists in the Application log
    ''' before binding psLog to it, so later WriteEntry calls have a registered source.
    ''' </summary>
    Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add initialization code after the call to InitializeComponent

        ' [START] create the event source
        If EventLog.SourceExists("BExAnalyzer") = False Then
            ' Creating a source changes machine-wide log settings. The SourceExists check lets a
            ' second construction skip that step.
            EventLog.CreateEventSource("BExAnalyzer", "Application")
        End If

        ' Initialize the EventLog object
        psLog = New EventLog("Application")
        ' The Source must be set before WriteEntry is called. Otherwise the entries have no source
        ' to write under.
        psLog.Source = "BExAnalyzer"
        ' [END] create the event source

    End Sub


    ''' <summary>
    ''' Disposes the installer.
    ''' </summary>
    ''' <param name="disposing"><b>True</b> to release the components of the installer as well.
    ''' <b>False</b> to release only the base resources.</param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are disposed only on an explicit Dispose call, not from a finalizer. The base
        ' Dispose always runs afterwards.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#Region " Installation "


    ''' <summary>
    ''' Installs the object
    ''' </summary>
    ''' <param name="stateSaver">The current state</param>
    ''' <remarks>Installs the object</remarks>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        ' The base Install runs first, so the installer's own state handling is done before the
        ' COM registration is attempted.
        Call MyBase.Install(stateSaver)
        Install()
    End Sub

    ''' <summary>
    ''' Installs the object
    ''' </summary>
    ''' <remarks>Installs the object</remarks>
    Public Overloads Sub Install()
        ' The parameterless overload can also be called directly, outside an install run, to
        ' register again.
        Call RegisterComComponents()
    End Sub

    ''' <summary>
    ''' Register the Com Interop component, the DLL and the related libraries.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub RegisterComComponents()

        Dim oRegistrationServices As RegistrationServices
        Dim oComObject As Type

        psLog.WriteEntry("Trying to Register " + Assembly.GetExecutingAssembly.Location + " (" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart.ToString + ")")
        Trace.WriteLine("Trying to Register " + Assembly.GetExecutingAssembly.Location + " (" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart.ToString + ")")

        oRegistrationServices = New RegistrationServices()

        Try


            'Register our own assembly 
            oComObject = GetType(com.sap.bi.et.analyzer.api.BExApplication)

            ' SetCodeBase writes the assembly's file location into the COM registration, so COM
            ' clients can load it from its install folder. RegisterAssembly returns False when the
            ' assembly has no types that need registering, and the Else branch logs that case as a
            ' plain entry.
            If oRegistrationServices.RegisterAssembly(Assembly.GetAssembly(oComObject), AssemblyRegistrationFlags.SetCodeBase) Then

                psLog.WriteEntry("Registration of BExAPI succeeded.")
                Trace.WriteLine("Registration of BExAPI succeeded.")

            Else

                psLog.WriteEntry("Registration of BExAPI did not succeed.")
                Trace.WriteLine("Registration of BExApi did not succed.")

            End If

        Catch ex As Exception
            ' The exception is logged as an Error entry with event ID 1 and category 0, then
            ' swallowed. A failed registration therefore never fails the installation itself.
            psLog.WriteEntry("Registration of BEXAPI did not succeed", EventLogEntryType.Error, 1, CShort(0))
            Trace.WriteLine("Registration of BEXAPI did not succeed")
            Trace.WriteLine("Exception:" + ex.ToString() + vbCr + ex.StackTrace)
        End Try

    End Sub
#End Region

#Region " Uninstallation "

    ''' <summary>
    ''' Uninstalls the object
    ''' </summary>
    ''' <param name="savedState">The current state</param>
    ''' <remarks>Uninstalls the object</remarks>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' As in Install, the base Uninstall runs before the COM entries are removed.
        Call MyBase.Uninstall(savedState)
        Uninstall()
    End Sub

    ''' <summary>
    ''' Uninstalls the object
    ''' </summary>
    ''' <remarks>Uninstalls the object</remarks>
    Public Overloads Sub Uninstall()
        Call UnRegisterComComponents()
    End Sub


    ''' <summary>
    ''' Unregister the Com Interop component, the DLL and the related libraries.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub UnRegisterComComponents()

        Dim oComObject As Type
        Dim oRegistrationServices As RegistrationServices

        psLog.WriteEntry("Trying to UnRegister " + Assembly.GetExecutingAssembly.Location + " (" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart.ToString + ")")
        Trace.WriteLine("Trying to UnRegister " + Assembly.GetExecutingAssembly.Location + " (" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart.ToString + ")")

        oRegistrationServices = New RegistrationServices()

        Try
            oComObject = GetType(com.sap.bi.et.analyzer.api.BExApplication)
            ' The same type as in registration is used to find the assembly, so the same registry
            ' entries are the ones removed.
            If oRegistrationServices.UnregisterAssembly(Assembly.GetAssembly(oComObject)) Then
                psLog.WriteEntry("Un-Registering of BExAPI succeeded.")
                Trace.WriteLine("Un-Registering of BExAPI succeeded.")
            Else
                psLog.WriteEntry("Un-Registering of BExAPI did not succeed.")
                Trace.WriteLine("Un-Registering of BExAPI did not succeed.")
            End If

        Catch ex As Exception
            ' Like registration, an unregister failure is logged and not rethrown. Only the
            ' message and stack trace are traced here, not the full exception text.
            psLog.WriteEntry("Un-Registering of BEXAPI did not succeed", EventLogEntryType.Error, 1, CShort(0))
            Trace.WriteLine("Un-Registering of BEXAPI did not succeed")
            Trace.WriteLine("Exception:" + ex.Message + vbCr + ex.StackTrace)
        End Try

    End Sub
#End Region


End Class


''' <summary>
''' Holds a two-level table: a parameter name maps to a Hashtable of integer index to string value.
''' One name can therefore carry several indexed values.
''' </summary>
Public Class BExParameter
    Private Const cCmdStructure As String = "RRX_S_W3QUERY"
    Private Const cFieldname As String = "ID"
    Private Const cFieldValue As String = "VALUE"
    Private Const cTableParameter As String = "PARAMETER"
    ''' <summary>
    ''' content: parameter name / (index, value)
    ''' </summary>
    ''' <remarks></remarks>
    Private pParameter As IDictionary
    ''' <summary>
    ''' Only the Friend constructor sets this. When True, ToString throws
    ''' BExParameterOutOfMemoryException if both ways of serialising fail, instead of returning an
    ''' empty string.
    ''' </summary>
    Private pWithException As Boolean = False
    Private Const cBex_FileAccess As String = "FileAccess"


    ''' <summary>
    ''' One flattened row of the parameter table. FillParamStructure builds these, and XmlSerializer
    ''' writes them in ToString.
    ''' </summary>
    <Serializable()> Public Structure BExSer_ParameterValue
        Public Name As String
        Public Index As Integer
        Public Value As String
    End Structure
    ''' <summary>
    ''' Carries no message or inner exception. The only thing it tells the caller is that
    ''' serialisation failed and the object was created with exceptions enabled.
    ''' </summary>
    <Serializable()> Public NotInheritable Class BExParameterOutOfMemoryException
        Inherits Exception
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' A missing name or a missing index both give an empty string, so callers cannot tell "absent"
    ''' from "set to empty". A value stored as Nothing comes back as Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iName As String, Optional ByVal iIndex As Integer = 0) As String
        Get
            If pParameter.Contains(iName) Then
                Dim pParameterLevel2 As IDictionary = CType(pParameter.Item(iName), Hashtable)
                If pParameterLevel2.Contains(iIndex) Then
                    Return pParameterLevel2.Item(iIndex)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' For a known name, this returns the live inner Hashtable, so changes made by the caller
    ''' change this parameter set. An unknown name gets a new, unattached empty table.
    ''' </summary>
    Public ReadOnly Property ItemList(ByVal iName As String) As IDictionary
        Get
            If pParameter.Contains(iName) Then
                Return CType(pParameter.Item(iName), Hashtable)
            Else
                Return New Hashtable
            End If
        End Get
    End Property

    ''' <summary>
    ''' Flattens every name and index into an array, one entry per stored value. The order follows
    ''' Hashtable enumeration and is not sorted by name or index.
    ''' </summary>
    Private Function FillParamStructure() As BExSer_ParameterValue()
        Dim vNewEntry As BExSer_ParameterValue
        Dim oParamRows As IDictionary
        Dim vIndex As Integer
        Dim vParamName As String
        Dim oList As New ArrayList

        For Each vParamName In pParameter.Keys
            oParamRows = ItemList(vParamName)
            For Each vIndex In oParamRows.Keys
                vNewEntry.Index = vIndex
                vNewEntry.Name = vParamName
                vNewEntry.Value = Me.Item(vParamName, vIndex)
                ' The Is test compares against Nothing. It skips values stored as Nothing, so
                ' StartsWith is not called on a null string.
                If Not vNewEntry.Value Is vbNullString Then
                    ' A value with a leading space is wrapped in double quotes. For example, " 10"
                    ' becomes the five characters "" 10"" with quote marks at both ends.
                    If vNewEntry.Value.StartsWith(" ") Then
                        vNewEntry.Value = """" & vNewEntry.Value & """"
                    End If
                End If
                ' The structure is a value type, so Add boxes a copy. Reusing vNewEntry in the
                ' next pass does not change entries already added.
                oList.Add(vNewEntry)
            Next
        Next
        ' An empty parameter set gives an empty array, and that still serialises as an empty XML
        ' array element.
        Return oList.ToArray(GetType(BExSer_ParameterValue))
    End Function

    ''' <summary>
    ''' Produces the XML text of all parameters. It first tries a round trip through a temp file,
    ''' then falls back to an in-memory StringWriter. It returns "" if both fail and exceptions are
    ''' off.
    ''' </summary>
    Public Overloads Function ToString() As String
        ' Every instance, and every process that uses this code, writes the same fixed file. The
        ' semaphore below serialises that shared use.
        Dim oXmlFile As String = BExUtil.Temp & "\BW\XML.txt"
        Dim oString As String = ""
        ' A named semaphore is system-wide. With a count of one, only one caller at a time, in any
        ' process, can hold the file. If another process already created it, this call opens that
        ' one.
        Dim oSynchronization As New Semaphore(1, 1, cBex_FileAccess)
        oSynchronization.WaitOne()

        'Construct the structure to serialize.
        Dim objToSerialize As BExSer_ParameterValue() = FillParamStructure()

        Try
            'Try to write to the file and then read from it.
            Dim xsSerializer = New Xml.Serialization.XmlSerializer(objToSerialize.GetType)
            ' The file is deleted first because FileMode.CreateNew throws when the file already
            ' exists.
            If File.Exists(oXmlFile) Then File.Delete(oXmlFile)
            Using fsOutputFile As FileStream = _
                New FileStream(oXmlFile, FileMode.CreateNew, FileAccess.ReadWrite)
                xsSerializer.Serialize(fsOutputFile, objToSerialize)
            End Using
            ' The file is read back only after the Using block has closed the stream, so all
            ' serialised bytes are on disk.
            oString = File.ReadAllText(oXmlFile)

            If Not oSynchronization Is Nothing Then
                ' The release happens only after the read-back. An exception before this point
                ' goes to the Catch, which releases instead, so the semaphore is released once
                ' either way.
                oSynchronization.Release()
            End If

        Catch ex As Exception
            ' This fallback does not touch the file, so it can follow a file or IO failure. The
            ' serializer is built again because the first one was scoped to the Try block.
            Try
                If Not oSynchronization Is Nothing Then
                    oSynchronization.Release()
                End If
                Dim xsSerializer As Xml.Serialization.XmlSerializer
                'Try to put it into the ToString variable.
                Dim sw As New StringWriter()
                xsSerializer = New Xml.Serialization.XmlSerializer(objToSerialize.GetType)
                xsSerializer.Serialize(sw, objToSerialize)
                oString = sw.GetStringBuilder().ToString()
            Catch ex2 As Exception
                Trace.WriteLine("Serialization failed: " & ex.Message)
                ' Only ex, the first exception, is traced. If exceptions are off, execution falls
                ' through and returns the empty oString.
                If pWithException Then
                    Throw New BExParameterOutOfMemoryException
                End If
            End Try
        Finally
            ' Close releases this process's handle. The count was already given back by Release in
            ' the Try or the Catch.
            oSynchronization.Close()
        End Try
        Return oString
    End Function


    ''' <summary>
    ''' Stores under index 0. That is the same index the default Item property reads when no index
    ''' is passed.
    ''' </summary>
    Public Overloads Sub Add(ByVal iName As String, ByVal iValue As String)
        Add(iName, 0, iValue)
    End Sub

    ''' <summary>
    ''' Creates the inner table on first use of a name. For an existing name and index, the old
    ''' value is removed and the new one added, so Add acts as set or replace and never throws on a
    ''' duplicate index.
    ''' </summary>
    Public Overloads Sub Add(ByVal iName As String, ByVal iIndex As Integer, ByVal iValue As String)
        Dim vNewParameter As Hashtable
        If Not pParameter.Contains(iName) Then
            vNewParameter = New Hashtable
            pParameter.Add(iName, vNewParameter)
            vNewParameter.Add(iIndex, iValue)
        Else
            vNewParameter = pParameter.Item(iName)
            ' Without this Remove, Hashtable.Add would throw ArgumentException for an index that
            ' is already present.
            If vNewParameter.Contains(iIndex) Then
                vNewParameter.Remove(iIndex)
            End If
            vNewParameter.Add(iIndex, iValue)
        End If
    End Sub

    ''' <summary>
    ''' Copies both levels into new Hashtables, so later Adds on either object do not affect the
    ''' other. Values are strings and are shared. The clone comes from the public constructor, so
    ''' its exception flag is False.
    ''' </summary>
    Public Function Clone() As BExParameter
        Clone = New BExParameter
        Dim vNewKey As Object
        Dim vNewValue As Object
        Dim vNewParameter As Hashtable
        Dim vCatchParameter As Hashtable
        Dim enu As System.Collections.IDictionaryEnumerator

        enu = pParameter.GetEnumerator
        Do While enu.MoveNext
            vNewKey = enu.Key
            vCatchParameter = CType(pParameter.Item(vNewKey), Hashtable)
            ' A fresh inner table for each name. The clone must not share the source's
            ' index-to-value table.
            vNewParameter = New Hashtable
            Dim pEnu2 As System.Collections.IDictionaryEnumerator = vCatchParameter.GetEnumerator
            Do While pEnu2.MoveNext
                vNewValue = pEnu2.Key
                vNewParameter.Add(vNewValue, vCatchParameter.Item(vNewValue))
            Loop
            ' Inner tables are filled before they are attached, so each name in the clone carries
            ' all of its indexes.
            Clone.pParameter.Add(vNewKey, vNewParameter)
        Loop
    End Function

    Public Sub New()
        pParameter = New Hashtable
    End Sub

    ''' <summary>
    ''' Chains to the public constructor so pParameter exists before the flag is set.
    ''' </summary>
    Friend Sub New(ByVal iWithException As Boolean)
        Me.New()
        pWithException = iWithException
    End Sub


    ''' <summary>
    ''' Checks whether any index under the name holds exactly this value. An unknown name gives
    ''' False without scanning.
    ''' </summary>
    Public Overloads Function Exist(ByVal iName As String, ByVal iValue As String) As Boolean
        Dim oKey As Object
        If pParameter.Contains(iName) Then
            For Each oKey In CType(pParameter.Item(iName), Hashtable).Keys
                If iValue = CStr(CType(pParameter.Item(iName), Hashtable).Item(oKey)) Then Return True

            Next
        End If
        Return False
    End Function


    ''' <summary>
    ''' True when the name was ever added, even if its inner table is empty or holds only empty
    ''' strings.
    ''' </summary>
    Public Overloads Function Exist(ByVal iName As String) As Boolean
        If pParameter.Contains(iName) Then Return True
        Return False
    End Function
End Class

''' <summary>
''' serves the buffer-Functionality of the Workbook-Listener
''' </summary>
''' <remarks></remarks>
Public Class BExBuffer
    ''' <summary>
    ''' One ID-to-value table shared by the whole process. Update and UpdateFromDP fill it, GetValue
    ''' reads it, and ClearBuffer empties it.
    ''' </summary>
    Private Shared pSV As IDictionary
    ''' <summary>
    ''' Initial Hashtable capacity only, not a limit. The table grows past it if more IDs are added.
    ''' </summary>
    Private Const cCapacity As Integer = 1000000

    ''' <summary>
    ''' The shared constructor runs once, before first use of any shared member. From then on, every
    ''' MainConnectionChanged event empties the buffer.
    ''' </summary>
    Shared Sub New()
        pSV = New Hashtable(cCapacity)
        ' The handler is shared and static, so the subscription keeps working for the life of the
        ' process unless Dispose removes it.
        AddHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, AddressOf ClearBuffer
    End Sub

    ''' <summary>
    ''' returns a value from the buffer
    ''' </summary>
    ''' <param name="iID">reference to the variable in VBA-layer</param>
    ''' <returns>the value as a string</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetValue(ByVal iID As Integer) As String
        ' Hashtable returns Nothing for an unknown ID, and that converts to Nothing as a String. A
        ' missing ID does not throw.
        Return pSV(iID)
    End Function


    ''' <summary>
    ''' notifies the buffer that a new connection is in action and clears the buffer.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub ClearBuffer(ByVal iArg As Communication.BExCommunicationEventArgs)
        ' Values from an older connection would not match the new one, so the whole table is
        ' dropped rather than updated.
        pSV.Clear()
    End Sub

    ''' <summary>
    '''   updates the content of the bufer from the backend
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub Update()
        Dim oMsgT As New com.sap.bi.et.Communication.RSR_XLS_RFC.RRS_NET_S_DELTATable
        Dim oDelta As New com.sap.bi.et.Communication.RSR_XLS_RFC.RRS_NET_S_DELTATable
        Dim oMessage As New com.sap.bi.et.Communication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE

        ' The backend call fills oDelta with new ID and value pairs. oMsgT and oMessage are passed
        ' along but not read afterwards.
        Communication.CommunicationFactory.RSR_XLS_RFC.Rsr_Net_Buffer(oMsgT, oDelta, oMessage, BExApplication.StatisticInfo)
        ' Records the byte count that the connection reports as transferred, filed under the
        ' Rsr_Net_Buffer handle and net connector type.
        BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.BytesTransferred, BExApplication.BExStatisticHandleType.NetConnector, Decimal.Zero, BExApplication.BExStatisticHandle.RSR_NET_BUFFER.ToString, 3, Communication.CommunicationFactory.SAPConnection.BytesTransferred)
        Dim oSVEntry As com.sap.bi.et.Communication.RSR_XLS_RFC.RRS_NET_S_DELTA

        For Each oSVEntry In oDelta
            ' Hashtable.Add throws ArgumentException when an ID is already buffered. Entries added
            ' before that ID stay in the table, and the rest of the delta is skipped.
            pSV.Add(oSVEntry.Id, oSVEntry.Value)
        Next
    End Sub

    ''' <summary>
    '''     updates the content of the bufer from the DP without read from the backend
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub UpdateFromDP(ByRef iTDeltaE As com.sap.bi.et.Communication.RSR_XLS_RFC.RRS_NET_S_DELTATable)
        Dim oSVEntry As com.sap.bi.et.Communication.RSR_XLS_RFC.RRS_NET_S_DELTA

        ' Same merge as Update, with the same duplicate-ID behaviour, but the delta comes from the
        ' caller instead of a backend round trip.
        For Each oSVEntry In iTDeltaE
            pSV.Add(oSVEntry.Id, oSVEntry.Value)
        Next
    End Sub


    ''' <summary>
    '''     disposes the buffer and removes the listener to the comm-layer
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub Dispose()
        ' After this, any further Update, GetValue or ClearBuffer call would find pSV set to
        ' Nothing.
        pSV = Nothing
        RemoveHandler com.sap.bi.et.Communication.CommunicationFactory.MainConnectionChanged, AddressOf ClearBuffer
    End Sub
End Class

Partial Friend Class SelStructureMemberSelections
    Implements ISelGetMetaData

    Private pMembers As System.Collections.IEnumerable
    Private pDataTable As DataTable
    Private Const cColumnWidth As Integer = 353

    ''' <summary>
    ''' Only keeps the member sequence. No table or values exist until LoadValues runs, so
    ''' BindValues must come after LoadValues.
    ''' </summary>
    Public Sub New(ByVal iMembers As System.Collections.IEnumerable)
        pMembers = iMembers
    End Sub

    ''' <summary>
    ''' Binds the grid to the table built by LoadValues. It then replaces the grid's styles with one
    ''' style showing a hidden ID column and a visible Value column.
    ''' </summary>
    Public Sub BindValues(ByVal cDataGrid As System.Windows.Forms.DataGrid, ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject) Implements ISelGetMetaData.BindValues
        cDataGrid.SetDataBinding(pDataTable, "")

        Dim oDataGridTextBoxColumn1 As DataGridTextBoxColumn
        Dim oDataGridTextBoxColumn2 As DataGridTextBoxColumn
        Dim oDataColumnCollection As DataColumnCollection

        oDataGridTextBoxColumn1 = New DataGridTextBoxColumn
        oDataGridTextBoxColumn2 = New DataGridTextBoxColumn
        oDataColumnCollection = pDataTable.Columns

        Dim oDGTableStyle As New DataGridTableStyle
        With oDGTableStyle
            ' Must equal the table name set in MakeDataTable, or the grid ignores this style and
            ' shows the default columns.
            .MappingName = "ParentTable"
        End With

        With oDataGridTextBoxColumn1
            .HeaderText = oDataColumnCollection("ID").Caption
            .MappingName = oDataColumnCollection("ID").ColumnName
            ' Width 0 keeps the ID column bound but invisible, so rows still carry the member's
            ' unique ID.
            .Width = 0
        End With
        With oDataGridTextBoxColumn2
            .HeaderText = oDataColumnCollection("Value").Caption
            .MappingName = oDataColumnCollection("Value").ColumnName
            ' The only visible column gets a fixed width of 353 pixels.
            .Width = cColumnWidth
        End With
        With oDGTableStyle.GridColumnStyles
            .Clear()
            .Add(oDataGridTextBoxColumn1)
            .Add(oDataGridTextBoxColumn2)
        End With
        With cDataGrid.TableStyles
            .Clear()
            .Add(oDGTableStyle)
        End With
    End Sub


    Public Sub ValidateHierSelections(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iHierarchy As com.sap.bi.et.selector.api.ISelHierarchy, ByRef iSelValues As com.sap.bi.et.selector.api.ISelFullSelectedValues) Implements ISelGetMetaData.ValidateHierSelections
    End Sub

    Public ReadOnly Property SupportsValidations() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsValidations
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property Favourites() As com.sap.bi.et.selector.api.ISelPersonalValues Implements ISelGetMetaData.FavouritesCOM
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returning False reports that no values were fetched here. Values come only from LoadValues.
    ''' </summary>
    Public Function FetchValues(ByVal iInfoObjectName As String) As Boolean Implements ISelGetMetaData.FetchValues
        Return False
    End Function

    Public ReadOnly Property HierNodeValues() As com.sap.bi.et.selector.api.ISelHierNodeValues Implements ISelGetMetaData.HierNodeValuesCOM
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HierSearchResults() As com.sap.bi.et.selector.api.ISelSelectionValues Implements ISelGetMetaData.HierSearchResultsCOM
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property History() As com.sap.bi.et.selector.api.ISelPersonalValues Implements ISelGetMetaData.HistoryCOM
        Get
            Return Nothing
        End Get
    End Property

    Public Sub LoadChildNodes(ByVal iInfoObject As ISelInfoObject, ByVal cParentNode As com.sap.bi.et.selector.api.ISelHierNodeValue, ByVal iSelectionConditions As com.sap.bi.et.selector.api.ISelSelectionConditions, Optional ByVal iHierarchy As ISelHierarchy = Nothing) Implements ISelGetMetaData.LoadChildNodes
    End Sub

    Public Function LoadHierarchies(ByVal iInfoObjectName As String, ByVal cHierarchies As com.sap.bi.et.selector.api.ISelHierarchies) As com.sap.bi.et.selector.api.SELTProcessResult Implements ISelGetMetaData.LoadHierarchies
        Return SELTProcessResult.SELTProcessedOK
    End Function

    Public Function LoadInfoObject(ByVal iInfoObjectName As String, ByVal cInfoObject As com.sap.bi.et.selector.api.ISelInfoObject) As com.sap.bi.et.selector.api.SELTProcessResult Implements ISelGetMetaData.LoadInfoObject
        Return SELTProcessResult.SELTProcessedOK
    End Function

    Public Sub LoadSettings(ByVal cInfoObject As ISelInfoObject) Implements ISelGetMetaData.LoadSettings
    End Sub

    ''' <summary>
    ''' Builds a new value collection and data table on every call. The selection conditions and
    ''' attributes passed in are not used, so each call reloads the full member list.
    ''' </summary>
    Public Sub LoadValues(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As com.sap.bi.et.selector.api.ISelSelectionConditions, ByVal iSelectedAttributes As com.sap.bi.et.selector.api.ISelAttributes, Optional ByVal iReturnValues As Boolean = False) Implements ISelGetMetaData.LoadValues
        ' Must be assigned before MakeDataTable, because MakeDataTable adds visible members to
        ' this collection.
        pSelectionValues = New SelStructureMemberValues
        pDataTable = MakeDataTable()
    End Sub

    Public Function MergeValues() As Boolean Implements ISelGetMetaData.MergeValues
        Return False
    End Function

    Public Sub SaveHistory(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject) Implements ISelGetMetaData.SaveHistory
    End Sub

    Public Sub SaveSettings(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject) Implements ISelGetMetaData.SaveSettings
    End Sub

    Public ReadOnly Property SearchResults() As com.sap.bi.et.selector.api.ISelSelectionValues Implements ISelGetMetaData.SearchResultsCOM
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SupportsAttributes() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsAttributes
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsFavourites() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsFavourites
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsHierNodes() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsHierNodes
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsHierSearch() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsHierSearch
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsHistory() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsHistory
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsSearch() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsSearch
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsSettings() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsSettings
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property SupportsThreading() As Boolean Implements ISelGetMetaData.SupportsThreading
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Values is the only capability this class reports as supported. The dialog can list values,
    ''' but it cannot search, use hierarchies, history, favourites or variables here.
    ''' </summary>
    Public ReadOnly Property SupportsValues() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsValues
        Get
            Return SELTSupport.SELTSupportYes
        End Get
    End Property

    Public ReadOnly Property SupportsVariables() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsVariables
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property

    Public ReadOnly Property Values() As com.sap.bi.et.selector.api.ISelSelectionValues Implements ISelGetMetaData.ValuesCOM
        Get
            ' Nothing until LoadValues has run.
            Return pSelectionValues
        End Get
    End Property

    Public Sub LoadVariables(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject) Implements ISelGetMetaData.LoadVariables
    End Sub

    Public ReadOnly Property Variables() As com.sap.bi.et.selector.api.ISelVariables Implements ISelGetMetaData.VariablesCOM
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Creates a table named ParentTable with a unique, read-only ID column as the primary key and
    ''' an editable Value column. It adds one row per member and, as a side effect, fills
    ''' pSelectionValues.
    ''' </summary>
    Private Function MakeDataTable() As DataTable


        Const cTableName As String = "ParentTable"

        Dim oDataTable As New DataTable(cTableName)
        Dim oDataColumn As DataColumn
        Dim oDataRow As DataRow
        Dim oColumnArray(0) As DataColumn   'Used to set the primary key
        Dim oMember As BExMember
        Dim oSelStructureMemberValue As SelStructureMemberValue

        ' Create new DataColumn, set DataType, ColumnName and Add to DataTable.    
        oDataColumn = New DataColumn
        oDataColumn.DataType = System.Type.GetType("System.String")
        oDataColumn.ColumnName = "ID"
        oDataColumn.ReadOnly = True
        ' Together with the primary key, this means two members with the same ElementUID make
        ' Rows.Add throw ConstraintException.
        oDataColumn.Unique = True
        ' Add the Column to the DataColumnCollection.
        oDataTable.Columns.Add(oDataColumn)

        'second column as decription text
        oDataColumn = New DataColumn
        oDataColumn.DataType = System.Type.GetType("System.String")
        oDataColumn.ColumnName = "Value"
        oDataColumn.AutoIncrement = False
        oDataColumn.Caption = "Value"
        oDataColumn.ReadOnly = False
        oDataColumn.Unique = False
        ' Add the column to the table.
        oDataTable.Columns.Add(oDataColumn)

        'Primary Key is ID
        oColumnArray(0) = oDataTable.Columns("ID")
        oDataTable.PrimaryKey = oColumnArray

        Dim objDataSet As New DataSet
        ' The table is placed in a DataSet, so it has a containing set when the grid binds to it.
        objDataSet.Tables.Add(oDataTable)

        ' Each element of pMembers is converted to BExMember. An element of another type throws
        ' InvalidCastException.
        For Each oMember In pMembers
            Dim olistentryText As String = oMember.ToString
            If Not olistentryText Is Nothing Then
                ' Line breaks would make grid rows multi-line. For example, "Net" & vbCrLf &
                ' "Sales" becomes "Net Sales".
                olistentryText = olistentryText.Replace(vbCrLf, " ")
            Else
                olistentryText = ""
            End If
            oDataRow = oDataTable.NewRow()
            ' The ID column takes the member's ElementUID. The text shown is the member's
            ' ToString, or an empty string when that is Nothing.
            oDataRow("ID") = oMember.ElementUID
            oDataRow("Value") = olistentryText
            oDataTable.Rows.Add(oDataRow)
            'construct SelStructureMemberValues
            oSelStructureMemberValue = New SelStructureMemberValue
            ' Key sets the display text, and TechName sets the internal value. The dialog shows
            ' the text and works with the ElementUID.
            oSelStructureMemberValue.Key = olistentryText
            oSelStructureMemberValue.TechName = oMember.ElementUID
            ' Members marked VeryHidden still get a grid row but are left out of the selection
            ' values the dialog offers.
            If Not oMember.Visiblity = BExMember.BExVisibility.VeryHidden Then
                pSelectionValues.Add(oSelStructureMemberValue)
            End If

        Next oMember
        Return oDataTable
    End Function


    Public Sub LoadHierSearchResults(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iSelectionConditions As com.sap.bi.et.selector.api.ISelHierSelectionConditions, ByVal iSelectedAttributes As com.sap.bi.et.selector.api.ISelAttributes, ByVal iHierarchy As com.sap.bi.et.selector.api.ISelHierarchy) Implements ISelGetMetaData.LoadHierSearchResults
    End Sub


    Public Sub LoadSearchResults(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iSelectionConditions As com.sap.bi.et.selector.api.ISelSelectionConditions, ByVal iSelectedAttributes As com.sap.bi.et.selector.api.ISelAttributes, Optional ByVal iReturnValues As Boolean = False) Implements ISelGetMetaData.LoadSearchResults
    End Sub

    Public Sub SaveFavourites(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, Optional ByVal iValueSetType As String = "F") Implements ISelGetMetaData.SaveFavourites
    End Sub

    Public Sub LoadFavourites(ByVal cInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iSelConditions As com.sap.bi.et.selector.api.SelPersFilterCondition(), Optional ByVal iValueSetType As String = "F") Implements ISelGetMetaData.LoadFavourites
    End Sub

    Public Sub LoadHistory(ByVal cInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iSelConditions As com.sap.bi.et.selector.api.SelPersFilterCondition(), Optional ByVal bFlagAllowContainsPattern As Boolean = False) Implements ISelGetMetaData.LoadHistory
    End Sub

    Public Function LoadFavouriteChildren(ByVal cInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iSelConditions As com.sap.bi.et.selector.api.SelPersFilterCondition(), ByVal iValueSetId As String) As com.sap.bi.et.selector.api.ISelPersonalValues Implements ISelGetMetaData.LoadFavouriteChildren
        Return Nothing
    End Function

    Public Sub SaveUserFavourites(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iPersonalValues As com.sap.bi.et.selector.api.ISelPersonalValues, ByVal iValueSetId As String, ByVal iValueSetText As String) Implements ISelGetMetaData.SaveUserFavourites
    End Sub

    Public Sub LoadHierNodes(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iHierachy As com.sap.bi.et.selector.api.ISelHierarchy, ByVal iSelectionConditions As com.sap.bi.et.selector.api.ISelSelectionConditions, Optional ByVal iReturnValues As Boolean = False, Optional ByVal iWithRestNodes As Boolean = False) Implements ISelGetMetaData.LoadHierNodes
    End Sub

    Public Sub DeleteFavourites(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iDeleteValues As com.sap.bi.et.selector.api.ISelPersonalValues, Optional ByVal iValueSetType As String = "F", Optional ByVal iValueSetId As String = Nothing) Implements ISelGetMetaData.DeleteFavourites
    End Sub

    Public Function CreateNewVariable() As com.sap.bi.et.selector.api.ISelVariable Implements ISelGetMetaData.CreateNewVariable
        Return Nothing
    End Function

    Public ReadOnly Property HierHistory() As com.sap.bi.et.selector.api.ISelPersonalValues Implements ISelGetMetaData.HierHistoryCOM
        Get
            Return Nothing
        End Get
    End Property

    Public Sub LoadHierHistory(ByVal cInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iHierarchy As com.sap.bi.et.selector.api.ISelHierarchy, ByVal iSelConditions As com.sap.bi.et.selector.api.SelPersFilterCondition()) Implements ISelGetMetaData.LoadHierHistory
    End Sub

    Public Sub SaveHierHistory(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iHierarchy As com.sap.bi.et.selector.api.ISelHierarchy) Implements ISelGetMetaData.SaveHierHistory
    End Sub

    Public ReadOnly Property SupportsHierHistory() As com.sap.bi.et.selector.api.SELTSupport Implements ISelGetMetaData.SupportsHierHistory
        Get
        End Get
    End Property

    Public Sub ValidateInputString(ByVal iStringValue As String, ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iHierarchy As com.sap.bi.et.selector.api.ISelHierarchy, ByRef eSelValues As com.sap.bi.et.selector.api.ISelFullSelectedValues, ByRef eErrorValues As com.sap.bi.et.selector.api.ISelFullSelectedValues, ByRef eErrorString As String) Implements ISelGetMetaData.ValidateInputString
    End Sub

    Public Sub ValidateVariableValues(ByVal iVariables As com.sap.bi.et.selector.api.ISelVariables, ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByRef eSelValues As com.sap.bi.et.selector.api.ISelFullSelectedValues) Implements ISelGetMetaData.ValidateVariableValues
    End Sub

    Public Sub GetValuesForVariables(ByVal iInfoObject As com.sap.bi.et.selector.api.ISelInfoObject, ByVal iVariables As com.sap.bi.et.selector.api.ISelVariables, ByRef eSelValues As com.sap.bi.et.selector.api.ISelFullSelectedValues) Implements ISelGetMetaData.GetValuesForVariables
    End Sub

    Public ReadOnly Property SupportsContextFreeVariableConversion() As com.sap.bi.et.selector.api.SELTSupport Implements com.sap.bi.et.selector.api.ISelGetMetaData.SupportsContextFreeVariableConversion
        Get
            Return SELTSupport.SELTSupportNo
        End Get
    End Property
End Class

''' <summary>
''' A flat, non-hierarchical selection value with only two pieces of state: the display text and the
''' technical key. The other members return fixed empty values and ignore what is set on them.
''' </summary>
Friend Class SelStructureMemberValue
    Implements com.sap.bi.et.selector.api.ISelSelectionValue

    Private pDisplayText As String
    Private pKey As String

    ''' <summary>
    ''' Reads and writes the display text, not pKey. Setting Key changes DisplayText, while TechName
    ''' controls InternalValue.
    ''' </summary>
    Friend Property Key() As String
        Get
            Return pDisplayText
        End Get
        Set(ByVal Value As String)
            pDisplayText = Value
        End Set
    End Property

    Public Function AttributeKey(ByVal iAttributeName As String) As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.AttributeKey
        Return ""
    End Function

    Public Function AttributeText(ByVal iAttributeName As String) As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.AttributeText
        Return ""
    End Function

    Public Property Children() As com.sap.bi.et.selector.api.ISelSelectionValues Implements com.sap.bi.et.selector.api.ISelSelectionValue.ChildrenCOM
        Get
            Return Nothing
        End Get
        Set(ByVal Value As com.sap.bi.et.selector.api.ISelSelectionValues)
        End Set
    End Property

    Public Property IsLeafNode() As Boolean Implements com.sap.bi.et.selector.api.ISelSelectionValue.IsLeafNode
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever was last set through Key.
    ''' </summary>
    Public ReadOnly Property DisplayText() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.DisplayText
        Get
            Return pDisplayText
        End Get
    End Property

    ''' <summary>
    ''' Returns the same pKey that TechName sets, so InternalValue, InternalValueNC and
    ''' ExternalValueNC all give the ElementUID.
    ''' </summary>
    Public ReadOnly Property InternalValue() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.InternalValue
        Get
            Return pKey
        End Get
    End Property

    Public Property LongText() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.LongText
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property MediumText() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.MediumText
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property NodeIObjName() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.NodeIObjName
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property ShortText() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.ShortText
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property TechName() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.TechName
        Get
            Return pKey
        End Get
        Set(ByVal Value As String)
            pKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same value as InternalValue, with no separate conversion.
    ''' </summary>
    Public ReadOnly Property InternalValueNC() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.InternalValueNC
        Get
            Return InternalValue
        End Get
    End Property

    ''' <summary>
    ''' Returns TechName, which is also pKey, so the external and internal values are the same
    ''' string here.
    ''' </summary>
    Public ReadOnly Property ExternalValueNC() As String Implements com.sap.bi.et.selector.api.ISelSelectionValue.ExternalValueNC
        Get
            Return TechName
        End Get
    End Property
End Class
