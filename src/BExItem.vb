' Defines the abstract base for items that draw data from a data provider. A derived class
' supplies the creation, rendering, deletion and disposal hooks, while the base keeps the item's
' name, main data provider, parameter set and a name-keyed table of target data providers.
' BExItems builds an item by reflection and calls CreateInternal, which connects the item to the
' application and to the shared Rendered event; later SET_PROPERTIES commands flow through
' SetAttributes. GetAttributes turns the state into name/value properties, which Serialize and
' Copy reuse, and Delete or Dispose detach the events and clear the references.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml.XPath

Imports com.sap.bi.et.analyzer.commondatacontainer

''' <summary>
''' Derived classes need a public parameterless constructor, since BExItems creates them through
''' Activator.CreateInstance.
''' </summary>
Public MustInherit Class BExItem
    Implements IDisposable

#Region " Constants "

    ''' <summary>
    ''' Thrown by a derived item during creation; BExItems.CreateItem turns it into a warning
    ''' message and leaves the item out of the collection.
    ''' </summary>
    Public Class CreationFailed
        Inherits System.Exception

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

#End Region

#Region " Declaration "

    ''' <summary>
    ''' Thrown by a derived item's hooks to ask for its own removal. Render and RenderClearOldRange
    ''' answer by deleting the item from the application's collection, while Delete, Dispose and the
    ''' collection's Serialize swallow it outside debug builds.
    ''' </summary>
    Public Class DeleteMe
        Inherits System.Exception

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

#End Region

#Region " Events "

    ''' <summary>
    ''' Instance event, raised only through RaiseRemove.
    ''' </summary>
    Public Event Remove As RemoveEventHandler
    ''' <summary>
    ''' Shared across all items: every item set up by CreateInternal subscribes, so one item's
    ''' RaiseRendered reaches all live items, and Dispose must unsubscribe or the shared event keeps
    ''' the item reachable.
    ''' </summary>
    Public Shared Event Rendered As RenderedEventHandler

#End Region

#Region " Delegates "

    Public Delegate Sub RemoveEventHandler(ByVal iItem As BExItem)
    Public Delegate Sub RenderedEventHandler(ByVal iItem As BExItem)

#End Region

#Region " Members "

    ''' <summary>
    ''' Set once by CreateInternal; the ProcessCmd and AdditionalDataFetch handlers below are bound
    ''' to it through Handles.
    ''' </summary>
    Private WithEvents pApplication As BExApplication
    Private pDataChanged As Boolean = False
    ''' <summary>
    ''' Being WithEvents, assigning this field moves the Handles-bound provider handlers to the new
    ''' object, and setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents pDataProvider As BExDataProvider
    ''' <summary>
    ''' Taken from the collection count at creation and used only to tag the rendering statistics.
    ''' </summary>
    Private pHandleId As Int32
    Private pName As String = Nothing
    Private pParameter As BExParameter = Nothing
    ''' <summary>
    ''' Keyed by data provider name; Nothing until CreateInternal creates it and again after
    ''' Dispose.
    ''' </summary>
    Private pTargetDataProviders As IDictionary = Nothing

#End Region

#Region " Properties "

    Public ReadOnly Property Application() As BExApplication
        Get
            Return pApplication
        End Get
    End Property

    Public ReadOnly Property DataProvider() As BExDataProvider
        Get
            Return pDataProvider
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' Linear search by provider name over TargetDataProviders, so it can trigger that property's
    ''' fallback; an unknown name yields Nothing.
    ''' </summary>
    Default Public Overloads ReadOnly Property TargetDataProvider(ByVal iName As String) As BExDataProvider
        Get
            For Each lDataProvider As BExDataProvider In Me.TargetDataProviders
                If lDataProvider.Name = iName Then
                    Return lDataProvider
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' When no target is registered, the item's own DataProvider is added first, so the collection
    ''' falls back to it; it stays empty only if DataProvider is Nothing.
    ''' </summary>
    Public ReadOnly Property TargetDataProviders() As ICollection
        Get
            If pTargetDataProviders.Count = 0 Then
                SetTargetDataProvider(DataProvider)
            End If
            Return pTargetDataProviders.Values
        End Get
    End Property

    Public ReadOnly Property Handle() As Integer
        Get
            Return Me.pHandleId
        End Get
    End Property

    ''' <summary>
    ''' The parameter set last passed to SetAttributes; Nothing before that and after Dispose.
    ''' </summary>
    Protected ReadOnly Property Attributes() As BExParameter
        Get
            Return pParameter
        End Get
    End Property

#End Region

#Region " Abstract Methods "

    ''' <summary>
    ''' Called by Delete before Dispose; a DeleteMe thrown here is swallowed outside debug builds.
    ''' </summary>
    Protected MustOverride Sub OnDelete()

    Protected MustOverride Sub OnDispose()

    ''' <summary>
    ''' Called by Render inside its timing and exception handling; an override may throw DeleteMe to
    ''' have the item deleted.
    ''' </summary>
    Protected MustOverride Sub OnRender(Optional ByVal iForceRendering As Boolean = False)

    Protected MustOverride Sub OnRenderClearOldRange()

#End Region

#Region " Contructors "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Private Methods "

    Private Sub SetApplication(ByVal iApplication As BExApplication)
        pApplication = iApplication
    End Sub

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Builds a new item from this one's attributes. ITEM_NAME is replaced by the target name, and
    ''' any other property whose name is a key of iParameters takes that entry's ToString value at
    ''' every index; keys matching no property are ignored. For example, iParameters holding
    ''' DATA_PROVIDER = DP_2 points the copy at DP_2. The array overload then gets a last chance to
    ''' edit the values before the collection creates the item.
    ''' </summary>
    Protected Overridable Function Copy(ByVal iTargetItemName As String, ByVal iParameters As IDictionary) As BExItem

        Dim lItemProps() As BExDeSer_ItemProp = Me.GetAttributes

        ' Code um eine Kopie des Items zu erstellen. Dazu wird eine Kopie der 
        ' Parameter angefertigt und die einzelnen Werte neu gesetzt und dann diese als Parameter an die
        ' Methode für das Anlegen des Items übergeben.

        Dim lNewProps(lItemProps.Length - 1) As BExDeSer_ItemProp

        ' Kopie der Daten anfertigen
        lItemProps.CopyTo(lNewProps, 0)

        ' Den Itemnamen und zusätzliche Parameter setzen
        For i As Integer = 0 To lItemProps.Length - 1
            If lItemProps(i).Name = "ITEM_NAME" Then
                lNewProps(i).Value = iTargetItemName
            Else
                If iParameters.Contains(lItemProps(i).Name) Then
                    lNewProps(i).Value = iParameters(lItemProps(i).Name).ToString
                End If
            End If
        Next

        ' Vor der Erstellung noch zusätzliche Änderungen über das Array vornehmen
        Copy(lNewProps)

        ' Erstellen der Kopie
        Dim lName As String = Application.Items.CreateItem(BExItems.GetParameter(lNewProps))

        ' CreateItem returns the key it stored the item under, so this lookup finds the copy even
        ' when the requested name was already taken.
        Dim lNewBExItem As BExItem = Application.Items(lName)

        ' Datenprovider entfernen.
        If Not Me.DataProvider Is Nothing Then
            ' The copy inherits the target list, which may hold this item's main provider through
            ' the TargetDataProviders fallback; that provider is dropped from the copy's list.
            lNewBExItem.RemoveTargetDataProvider(Me.DataProvider)
        End If
        Return lNewBExItem
    End Function

    ''' <summary>
    ''' Hook for derived classes to adjust the property array before the copy is created; the base
    ''' does nothing.
    ''' </summary>
    Protected Overridable Sub Copy(ByRef ctAttr() As BExDeSer_ItemProp)

    End Sub

    ''' <summary>
    ''' Called at the end of CreateInternal with the creation parameters, once the application, data
    ''' provider, target table and Rendered subscription are in place.
    ''' </summary>
    Protected Overridable Sub Create(ByVal iParameter As BExParameter)

    End Sub

    ''' <summary>
    ''' Emits ITEM_NAME, RENDER_ASSEMBLY, RENDER_CLASS, DATA_PROVIDER when a main provider exists,
    ''' and one TARGET_DATA_PROVIDER per target with Index counting up from 1. The target table is
    ''' read directly, so the TargetDataProviders fallback is not triggered, and the numbering
    ''' follows the table's enumeration order.
    ''' </summary>
    Protected Overridable Function GetAttributes() As BExDeSer_ItemProp()
        Dim prop As BExDeSer_ItemProp
        Dim attr As New ArrayList
        Dim index As Int32

        prop = New BExDeSer_ItemProp()

        prop.Name = "ITEM_NAME"
        prop.Value = Me.Name
        attr.Add(prop)

        prop.Name = "RENDER_ASSEMBLY"
        ' RENDER_CLASS is what CreateItem uses to find the type again; the type is looked up in
        ' the application's executing assembly rather than the one named here.
        prop.Value = Me.GetType.Assembly.FullName
        attr.Add(prop)

        prop.Name = "RENDER_CLASS"
        prop.Value = Me.GetType.FullName
        attr.Add(prop)

        If Not Me.DataProvider Is Nothing Then
            prop.Name = "DATA_PROVIDER"
            prop.Value = Me.DataProvider.Name
            attr.Add(prop)
        End If

        index = 1
        If Not Me.pTargetDataProviders Is Nothing Then
            Dim lDataProvider As BExDataProvider
            For Each lDataProvider In Me.pTargetDataProviders.Values
                prop.Name = "TARGET_DATA_PROVIDER"
                prop.Index = index
                prop.Value = lDataProvider.Name
                attr.Add(prop)
                index = index + 1
            Next
        End If

        Return attr.ToArray(GetType(BExDeSer_ItemProp))
    End Function

    Protected Overridable Sub OnNewLines(ByRef cOk As Boolean, ByVal iParameter As BExParameter)

    End Sub

    '----------------------------------------------------------------------------------------------
    '-- OnCollectProperties
    '--
    '-- Purpose   : Collect properties from DataProvider query. Applications that contain items
    '--             (e.g. charts) can implement this function in their item class and add some 
    '--             useful chart properties to the passed parameter.
    '--
    '-- Arguments : iParameter - Parameter object to add additional properties
    '--
    '-- Returns   : None
    '----------------------------------------------------------------------------------------------
    Protected Overridable Sub OnCollectProperties(ByRef iParameter As BExParameter, ByVal iDataProvider As BExDataProvider)
    End Sub

    '----------------------------------------------------------------------------------------------
    '-- OnNewResultSet
    '--
    '-- Purpose   : Allows to fetch additional data after refreshing the results of a DataProvider
    '--            query. The only possible way to fetch the additional data is to call the
    '--            Application.FetchAdditionalData method by the BExApplication class - the first
    '--            parameter of this function call should allways be true, as it would lead to
    '--            endless loops otherwise
    '--
    '-- Arguments : None
    '--
    '-- Returns   : None
    '----------------------------------------------------------------------------------------------
    Protected Overridable Sub OnNewResultSet()

    End Sub

    '----------------------------------------------------------------------------------------------
    '-- OnRendered
    '--
    '-- Purpose   : Allows custom items to adapt their view if any other BExItem got it's data.
    '--             This might be usefull if two items use the same DataProvider and one Item
    '--             shows data (e.g. a bar chart may display data in a horizontal or vertical
    '--             direction). So you could use this hook to sync the display style of both
    '--             items.
    '-- 
    '-- Arguments : iItem - Item that sends the rendered event (can never be the same item as the
    '--                   current item is - no need to check
    '--
    '-- Returns   : None
    '----------------------------------------------------------------------------------------------
    Protected Overridable Sub OnRendered(ByVal iItem As BExItem)
    End Sub

    ''' <summary>
    ''' Applies a SET_PROPERTIES parameter set: name and main provider are reread, and the target
    ''' table is rebuilt from the indexed TARGET_DATA_PROVIDER entries, keeping only names the
    ''' application resolves. A Remove handler is added only for providers not already in the old
    ''' table, so providers kept across calls are not subscribed twice. A name listed twice makes
    ''' Hashtable.Add throw.
    ''' </summary>
    Protected Overridable Sub SetAttributes(ByVal iParameter As BExParameter)
        Dim lDictReferences As IDictionary 'References on additional DataProviders

        ' Die Idee, dass man hier die Attribute zuerst löscht und dann wieder 
        ' setzt greift eindeutig zu kurz und zusätzlich werden benötigte Objekte 
        ' (Die Elemente in pTargetDataProviders) nicht gefunden und müssen wieder 
        ' nachträglich angelegt werden.

        pParameter = iParameter
        Me.pName = iParameter("ITEM_NAME", 0)

        ' VB compares Nothing as equal to an empty string, so a missing ITEM_NAME also throws
        ' here.
        If Name = "" Then
            Throw New Exception("Invalid Item Name")
        End If

        SetDataProvider(iParameter("DATA_PROVIDER", 0))

        ' before we can change our target data providers list we must
        ' save the old one and create a new one
        lDictReferences = New Hashtable()

        ' The keys of this list are the indexes, used to read each provider name in turn.
        Dim lTargetDataProviders As IDictionary = iParameter.ItemList("TARGET_DATA_PROVIDER")

        If Not lTargetDataProviders Is Nothing Then
            Dim lDataProvider As BExDataProvider = Nothing
            Dim lDataProviderName As String = Nothing
            For Each i As Int32 In lTargetDataProviders.Keys
                lDataProviderName = iParameter("TARGET_DATA_PROVIDER", i)
                lDataProvider = Application.DataProviders(lDataProviderName)
                If Not lDataProvider Is Nothing Then
                    lDictReferences.Add(lDataProvider.Name, lDataProvider)
                End If
                If Not lDataProvider Is Nothing Then
                    If Not pTargetDataProviders.Contains(lDataProvider.Name) Then
                        AddHandler lDataProvider.Remove, New BExDataProvider.RemoveEventHandler(AddressOf RemoveTargetDataProvider)
                    End If
                End If
            Next
        End If
        pTargetDataProviders = lDictReferences
    End Sub

    ''' <summary>
    ''' Resolves the name through the application; when that yields Nothing, the first provider in
    ''' the application's collection is taken instead, and the field stays Nothing only if there is
    ''' none. Requires pApplication to be set.
    ''' </summary>
    Protected Overridable Sub SetDataProvider(ByVal iDataProvider As String)
        pDataProvider = pApplication.DataProviders(iDataProvider)

        If pDataProvider Is Nothing Then
            For Each di As BExDataProvider In pApplication.DataProviders
                pDataProvider = di
                Exit For
            Next
        End If
    End Sub

    Protected Sub RaiseRemove()
        RaiseEvent Remove(Me)
    End Sub
    Protected Sub RaiseRendered()
        RaiseEvent Rendered(Me)
    End Sub
    ''' <summary>
    ''' Handler for the shared Rendered event; comparing names keeps an item from reacting to its
    ''' own RaiseRendered.
    ''' </summary>
    Private Sub InvokeOnRendered(ByVal iItem As BExItem)
        If iItem.Name <> Me.Name Then
            OnRendered(iItem)
        End If
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub pApplication_AdditionalDataFetch() Handles pApplication.AdditionalDataFetch
        OnNewResultSet()
    End Sub

    ''' <summary>
    ''' Every item receives every command; only a SET_PROPERTIES command naming this item is acted
    ''' on, and the rest are left to the collection.
    ''' </summary>
    Private Sub pApplication_ProcessCmd(ByVal iParameter As BExParameter) Handles pApplication.ProcessCmd
        If iParameter("ITEM_NAME", 0) = Me.Name Then
            Select Case iParameter("CMD", 0)
                Case "SET_PROPERTIES"
                    SetAttributes(iParameter)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Forwards provider events to overridable hooks; ByRef lets the hook change cOk for the
    ''' provider.
    ''' </summary>
    Private Sub pDataProvider_CollectNewLines(ByRef cOk As Boolean, ByVal iParameter As BExParameter) Handles pDataProvider.CollectNewLines
        OnNewLines(cOk, iParameter)
    End Sub

    Private Sub pDataProvider_CollectProperties(ByRef iParameter As BExParameter, ByVal iDataProvider As BExDataProvider) Handles pDataProvider.CollectProperties
        OnCollectProperties(iParameter, iDataProvider)
    End Sub

    Private Sub pDataProvider_DataChanged() Handles pDataProvider.DataChanged
    End Sub

    ''' <summary>
    ''' Clearing the WithEvents field also detaches the provider's Handles-bound handlers from this
    ''' item.
    ''' </summary>
    Private Sub pDataProvider_Remove(ByVal iDataProvider As BExDataProvider) Handles pDataProvider.Remove
        pDataProvider = Nothing
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The Static flag is per instance and turns a re-entrant call, for example from OnDelete
    ''' leading back to the collection, into a no-op; it is reset afterwards. OnDelete runs before
    ''' Dispose so derived code still has its references.
    ''' </summary>
    Public Sub Delete()
        Static lDeleteFlag As Boolean

        If lDeleteFlag Then
            Exit Sub
        End If
        lDeleteFlag = True
#If Not libDebug Then                
        Try
#End If
        OnDelete()
#If Not libDebug Then
        Catch e As DeleteMe
        End Try
#End If

#If Not libDebug Then
        Try
#End If
        Dispose()
#If Not libDebug Then
        Catch e As DeleteMe
        End Try
#End If

        lDeleteFlag = False
    End Sub

    ''' <summary>
    ''' Runs the derived cleanup first while the fields are still set, then detaches the handlers
    ''' from the application, the provider and the shared Rendered event, and clears the references.
    ''' Afterwards RemoveTargetDataProvider is a no-op.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
#If Not libDebug Then
        Try
#End If
        OnDispose()
#If Not libDebug Then
        Catch e As DeleteMe
        End Try
#End If
        If pApplication IsNot Nothing Then
            RemoveHandler pApplication.AdditionalDataFetch, New BExApplication.AdditionalDataFetchEventHandler(AddressOf Me.pApplication_AdditionalDataFetch)
            RemoveHandler pApplication.ProcessCmd, New BExApplication.ProcessCmdEventHandler(AddressOf Me.pApplication_ProcessCmd)
        End If
        If pDataProvider IsNot Nothing Then
            RemoveHandler pDataProvider.CollectNewLines, New BExDataProvider.CollectNewLinesEventHandler(AddressOf Me.pDataProvider_CollectNewLines)
            RemoveHandler pDataProvider.Remove, New BExDataProvider.RemoveEventHandler(AddressOf Me.pDataProvider_Remove)
        End If
        ' Without this the shared event would keep the item alive and keep calling it after
        ' disposal.
        RemoveHandler BExItem.Rendered, New BExItem.RenderedEventHandler(AddressOf InvokeOnRendered)
        Me.pApplication = Nothing
        Me.pDataChanged = False
        Me.pDataProvider = Nothing
        Me.pParameter = Nothing
        Me.pTargetDataProviders = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public Overridable Sub PropertiesDialog(Optional ByVal iForceShow As Boolean = False)
    End Sub

    ''' <summary>
    ''' Also the handler for each target provider's Remove event; it does nothing once Dispose has
    ''' cleared the table or when the name is absent.
    ''' </summary>
    Public Sub RemoveTargetDataProvider(ByVal iDataProvider As BExDataProvider)
        If pTargetDataProviders Is Nothing Then
            Exit Sub
        End If
        If pTargetDataProviders.Contains(iDataProvider.Name) Then
            pTargetDataProviders.Remove(iDataProvider.Name)
        End If
    End Sub

    ''' <summary>
    ''' Wraps OnRender with timing and error handling: DeleteMe removes the item from the
    ''' collection, a COM error is traced and reported as a render message, and in both cases the
    ''' timing is still recorded. Any other exception, including ones from those handlers, is
    ''' rethrown wrapped as CriticalProgramError outside debug builds.
    ''' </summary>
    Public Sub Render()
#If Not libDebug Then
        Try
#End If

            ' statistic time measurement
            Dim lStartTime As Decimal = Convert.ToDecimal(Date.Now.Ticks)

#If Not libDebug Then
            Try
#End If

                ' render the bex item
                OnRender()

#If Not libDebug Then
            Catch e As DeleteMe
                Application.Items.Delete(Name)
            Catch lEx As System.Runtime.InteropServices.COMException
                Trace.WriteLine("BExItem.Render: " + Name + " -- " + lEx.StackTrace)
                Application.Messages.AddRenderMessage(Name + ": " + lEx.Message, BExMessage.MessageType.Error, "ITEM")
            End Try
#End If

            ' statistic time measurement
            lStartTime = Convert.ToDecimal(Date.Now.Ticks) - lStartTime
            ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds: 25,000,000
            ' ticks become 2.5.
            lStartTime = lStartTime / 10000000
            Call BExApplication.AddStatisticInfo1(BExApplication.BExStatisticEventID.ItemRendering, BExApplication.BExStatisticHandleType.Item, lStartTime, Name, pHandleId)

#If Not libDebug Then
        Catch ex As Exception
            Throw New Exception("CriticalProgramError", ex)
        End Try
#End If
    End Sub

    ''' <summary>
    ''' Same DeleteMe and COM handling as Render, without timing and without wrapping other
    ''' exceptions.
    ''' </summary>
    Public Sub RenderClearOldRange()
#If Not libDebug Then
        Try
#End If
            OnRenderClearOldRange()
#If Not libDebug Then
        Catch e As DeleteMe
            Application.Items.Delete(Name)
        Catch lEx As System.Runtime.InteropServices.COMException
            Trace.WriteLine("BExItem.Render: " + Name + " -- " + lEx.StackTrace)
            Application.Messages.AddRenderMessage(Name + ": " + lEx.Message, BExMessage.MessageType.Error, "ITEM")
        End Try
#End If
    End Sub

    ''' <summary>
    ''' Copies GetAttributes but leaves out entries whose Value is Nothing, so the stored item holds
    ''' only set values.
    ''' </summary>
    Public Function Serialize() As BExDeSer_Item
        Dim lBExDeSer_Item As BExDeSer_Item
        Dim lArrayList As New ArrayList

        lBExDeSer_Item.Name = Me.Name

        For Each oItemProp As BExDeSer_ItemProp In Me.GetAttributes()
            If oItemProp.Value IsNot Nothing Then
                lArrayList.Add(oItemProp)
            End If
        Next
        lBExDeSer_Item.Properties = lArrayList.ToArray(GetType(BExDeSer_ItemProp))

        Return lBExDeSer_Item
    End Function

    ''' <summary>
    ''' Ignores Nothing and names already present; a new provider also gets its Remove event
    ''' connected to RemoveTargetDataProvider, so it drops out of the table when removed. Requires
    ''' the table created by CreateInternal.
    ''' </summary>
    Public Sub SetTargetDataProvider(ByVal iDataProvider As BExDataProvider)
        If iDataProvider Is Nothing Then
            Exit Sub
        End If
        If Not pTargetDataProviders.Contains(iDataProvider.Name) Then
            pTargetDataProviders.Add(iDataProvider.Name, iDataProvider)
            AddHandler iDataProvider.Remove, New BExDataProvider.RemoveEventHandler(AddressOf RemoveTargetDataProvider)
        End If
    End Sub

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Order matters: the application is set before SetDataProvider, which resolves the name
    ''' through it, and the target table exists before Create runs, so derived code may add targets
    ''' there.
    ''' </summary>
    Friend Sub CreateInternal(ByVal iParameter As BExParameter, ByVal iApplication As BExApplication)
        Me.pName = iParameter("ITEM_NAME", 0)

        If Name = "" Then
            Throw New Exception("Invalid Item Name")
        End If

        SetApplication(iApplication)
        SetDataProvider(iParameter("DATA_PROVIDER", 0))

        pTargetDataProviders = New Hashtable()
        pDataChanged = False

        ' Counts the items already in the collection, since CreateItem adds this one only
        ' afterwards: with two items present the handle is 3.
        pHandleId = Application.Items.Count + 1

        ' add event handler for events of other items
        AddHandler BExItem.Rendered, New BExItem.RenderedEventHandler(AddressOf InvokeOnRendered)

        ' Derived setup runs last, with all base state in place.
        Create(iParameter)

        If Name Is Nothing Then
            Throw New Exception("Invalid Item Name")
        End If
    End Sub

#End Region

End Class
