' Keeps the variables of one application in a sorted dictionary keyed by name and handle, and
' exchanges them with the backend through BackendCall, each request built as a BExParameter list
' of commands and numbered value slots. Most replies are XML, and their first CONTAINER element is
' deserialized into a BExDeSer_VariableContainer. Callers that want a full reload assign a new
' SortedList and BExMessages before handing that container to CreateFromDeSer, which groups
' definitions with their values and creates each variable through VariableFactory. Outgoing values
' are written by the nested VarValueSerializer, and variant requests share one APPTYPE and APPNAME
' scheme taken from the application's parent type. CheckVariables runs the local length check
' VarsFrontendCheck before contacting the backend, and ShowVariableScreen drives the open, display
' and close sequence, then copies the resulting state to data provider containers.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports com.sap.bi.et.analyzer
Imports com.sap.bi.et.selector.api
Imports System.Xml
Imports System.Xml.Serialization

Namespace variables
''' <summary>
''' Enumerating yields the BExVariable objects of pVariables in key order, which is the order every
''' request builder here uses when it walks the collection with For Each.
''' </summary>
Public Class BExVariables
    Implements IEnumerable

#Region "<Sub ... > - Features ..."
    ''' <summary>
    ''' Holds BExVariable objects in a SortedList keyed by Name &amp; "_@" &amp; Handle, so name "A"
    ''' with handle "7" is stored under "A_@7". CreateFromDeSer only adds keys it does not yet have,
    ''' which is why reloading callers replace this with a new SortedList first.
    ''' </summary>
    Private pVariables As System.Collections.IDictionary
    ''' <summary>
    ''' Set to True by CreateFromDeSer when the container flag is "X". CreateFromDeSer never sets
    ''' them back to False, so a True value survives later reloads. ShowVariableScreen also writes
    ''' them directly on data provider containers.
    ''' </summary>
    Private pVarNecessary As Boolean
    Private pVarPossible As Boolean
    Private pApplication As BExApplication
    ''' <summary>
    ''' Shared map from the VARTYP codes "1" to "5" to variable classes, filled once in the shared
    ''' constructor. It lists the same code-to-class pairs that VariableFactory picks in its Select
    ''' Case, apart from the member set case.
    ''' </summary>
    Private Shared psVarTypeMap As System.Collections.IDictionary
    ''' <summary>
    ''' Shared, so setting PresentationMode on one instance changes it for every BExVariables
    ''' instance in the process.
    ''' </summary>
    Private Shared pTextKeySetting As com.sap.bi.et.selector.api.SELTPresentation = com.sap.bi.et.selector.api.SELTPresentation.KeyAndText
    ''' <summary>
    ''' Maps a variant's technical name (Paramnm) to its long text, while pVariantsByText maps a
    ''' text back to the first technical name seen with it. LoadVariants is the only method that
    ''' rebuilds them.
    ''' </summary>
    Private pVariants As System.Collections.IDictionary
    Private pVariantsByText As System.Collections.IDictionary
    Private pMessages As BExMessages
    ''' <summary>
    ''' True when the last container had SUBMITTED = "X", or when the connected server version
    ''' string sorts below "70008/0001". It is read through Submitted, which hides it while a cancel
    ''' is recorded.
    ''' </summary>
    Private pSubmitted As Boolean
    ''' <summary>
    ''' Round-trip flags that only the properties and ShowVariableScreen read or write here;
    ''' ShowVariableScreen copies them to data provider containers, and SubmitVariables clears the
    ''' cancelled flag.
    ''' </summary>
    Private pVarScreenProcessedInRoundTrip As Boolean = False
    Private pVarScreenCancelledInRoundTrip As Boolean = False
#End Region

    Private pMeltVariables As String
    Private pVarDetails As VariableDetails
    ''' <summary>
    ''' The last container given to CreateFromDeSer, returned unchanged by Serialize.
    ''' </summary>
    Private pdeSer As BExDeSer_VariableContainer

    Public ReadOnly Property Application() As BExApplication
        Get
            Return pApplication
        End Get
    End Property

    ''' <summary>
    ''' Converts the application's boolean MeltVariables setting into the "X" or empty flag string
    ''' sent as MELT_VARIABLES in most requests.
    ''' </summary>
    Public ReadOnly Property MeltVariables() As String
        Get
            If pApplication.Properties.MeltVariables Then
                Return ("X")
            Else
                Return ("")
            End If
        End Get
    End Property
    Public ReadOnly Property Messages() As BExMessages
        Get
            Return pMessages
        End Get
    End Property
    Public ReadOnly Property Neccessary() As Boolean
        Get
            Return pVarNecessary
        End Get
    End Property
    Public ReadOnly Property Possible() As Boolean
        Get
            Return pVarPossible
        End Get
    End Property
    Public Property PresentationMode() As com.sap.bi.et.selector.api.SELTPresentation
        Get
            Return pTextKeySetting
        End Get
        Set(ByVal value As com.sap.bi.et.selector.api.SELTPresentation)
            pTextKeySetting = value
        End Set
    End Property

    ''' <summary>
    ''' A recorded cancel of the variable screen overrides the stored submitted state, so callers
    ''' see False until SubmitVariables or ShowVariableScreen clears the cancel flag.
    ''' </summary>
    Public ReadOnly Property Submitted() As Boolean
        Get
            If VarScreenCancelledInRoundTrip Then
                Return False
            Else
                Return pSubmitted
            End If

        End Get
    End Property
    Public ReadOnly Property SingleVariables() As System.Collections.IDictionary
        Get
            Return pVariables
        End Get
    End Property
    Public ReadOnly Property Variants() As System.Collections.IDictionary
        Get
            Return pVariants
        End Get
    End Property
    Public ReadOnly Property VariantsByText() As System.Collections.IDictionary
        Get
            Return pVariantsByText
        End Get
    End Property

    Public Property VarScreenCancelledInRoundTrip() As Boolean
        Get
            Return pVarScreenCancelledInRoundTrip
        End Get
        Set(ByVal value As Boolean)
            pVarScreenCancelledInRoundTrip = value
        End Set
    End Property

    Public Property VarScreenProcessedInRoundTrip() As Boolean
        Get
            Return pVarScreenProcessedInRoundTrip
        End Get
        Set(ByVal value As Boolean)
            pVarScreenProcessedInRoundTrip = value
        End Set
    End Property

#Region "ENUMeration"
    Public Enum BExStateMode
        Update
        Precalculation
        Ignore
    End Enum

    ''' <summary>
    ''' Drives the APPTYPE parameter in variant requests: Query sends "01" and Workbook sends "02".
    ''' None either throws or ends the request early, depending on the method.
    ''' </summary>
    Public Enum BExParentType
        None
        Query
        Workbook
    End Enum

#End Region
#Region "TYPE"
    ''' <summary>
    ''' One entry of an exclusion list. GetVariant returns ArrayLists of these, and ChangeVariant
    ''' and SaveVariant read the same form to send EXCLUDE_VAR and EXCLUDE_DP pairs.
    ''' </summary>
    Public Structure VariableDetails
        Public VariableName As String
        Public DataProviderName As String
    End Structure

    ''' <summary>
    ''' Filled from the first hierarchy of the F4 parameters in CreateStructureForSelector, then
    ''' handed back by reference to the caller of GetF4Parameters.
    ''' </summary>
    Public Structure ActiveHierarchy
        Dim Name As String
        Dim Version As String
        Dim HierDate As String
        Dim HierDateToFlag As String
        Dim HierNameFlag As String
        Dim HierSID As Integer
        Dim VersionFlag As String
        Dim SVer As String
    End Structure
#End Region

#Region "Class"
    ''' <summary>
    ''' Records one value that failed a length check in VarFrontendCheck; VarsFrontendCheck later
    ''' turns each one into an error message.
    ''' </summary>
    Public Class ErroneousVar
        Private pVariableName As String
        Private pVariableValue As String
        Public ReadOnly Property VariableName() As String
            Get
                Return pVariableName
            End Get
        End Property

        Public ReadOnly Property VariableValue() As String
            Get
                Return pVariableValue
            End Get
        End Property
        ''' <summary>
        ''' Takes the value first and the name second; the checks pass the variable's Text as the
        ''' name.
        ''' </summary>
        Public Sub New(ByVal sVarValue As String, ByVal sVarName As String)
            pVariableValue = sVarValue
            pVariableName = sVarName
        End Sub
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Groups one definition with its plain values and object values under the name-and-handle key
    ''' while CreateFromDeSer sorts the container's flat arrays.
    ''' </summary>
    Private Class VarSerDefAndValues

        Friend nKey As String
        Friend nDef As BExDeSer_VariableDefinition
        Friend nValues As System.Collections.ArrayList
        Friend nObjectValues As System.Collections.ArrayList

    End Class
#End Region

    ''' <summary>
    ''' Creates an empty container whose variables arrive later from one of the reloading calls.
    ''' </summary>
    Friend Sub New(ByVal iApplication As BExApplication)
        Me.pVariables = New System.Collections.SortedList
        pApplication = iApplication
        pVariants = New System.Collections.Hashtable
        pVariantsByText = New System.Collections.Hashtable
        pMessages = New BExMessages
    End Sub
    ''' <summary>
    ''' Runs once per process, before the class is first used.
    ''' </summary>
    Shared Sub New()
        psVarTypeMap = New System.Collections.Hashtable
        psVarTypeMap.Add("1", GetType(BExCharacteristicValueVariable))
        psVarTypeMap.Add("2", GetType(BExHierarchyNodeVariable))
        psVarTypeMap.Add("3", GetType(BExTextVariable))
        psVarTypeMap.Add("4", GetType(BExFormulaVariable))
        psVarTypeMap.Add("5", GetType(BExHierarchyVariable))
    End Sub

    ''' <summary>
    ''' pMessages must exist before CreateFromDeSer because that method may fill it from the
    ''' container. pApplication is assigned afterwards, and the shown CreateFromDeSer does not read
    ''' it.
    ''' </summary>
    Public Sub New(ByRef iVariableContainer As BExDeSer_VariableContainer, ByVal iApplication As BExApplication)
        Me.pVariables = New System.Collections.SortedList
        Me.pMessages = New BExMessages
        Me.CreateFromDeSer(iVariableContainer)
        pApplication = iApplication
        pVariants = New System.Collections.Hashtable
        pVariantsByText = New System.Collections.Hashtable
    End Sub
    ''' <summary>
    ''' Uses the same key format as CreateFromDeSer and silently ignores a variable whose key is
    ''' already present, where SortedList.Add would throw.
    ''' </summary>
    Private Sub AddVariable(ByVal iVariable As BExVariable)
        If Not Me.pVariables.Contains(iVariable.Name & "_@" & iVariable.Handle) Then
            Me.pVariables.Add(iVariable.Name & "_@" & iVariable.Handle, iVariable)
        End If
    End Sub

    ''' <summary>
    ''' Sends CHANGE_VARIANT to give an existing variant a new text and an optional exclusion list.
    ''' The backend answer in Result is not examined.
    ''' </summary>
    Public Sub ChangeVariant(ByVal iVariantName As String, ByVal iText As String, Optional ByVal iExcludedVarValues As ArrayList = Nothing)
        Dim Result As String = ""
        Dim lMessage() As Byte = {0}
        Dim cParameters As BExParameter = New BExParameter
        cParameters.Add("CMD", "CHANGE_VARIANT")
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("WORKBOOK_NAME", Application.Name)
        cParameters.Add("TEXT", iText)
        cParameters.Add("OBJNM", iVariantName)
        cParameters.Add("OBJNM", iVariantName)
        ' Variants belong to a query or workbook parent, so a request with no parent is refused by
        ' throwing.
        Select Case Application.ParentType
            Case BExParentType.None
                Throw New Exception("Invalid State: If no parent then no variants!")
            Case BExParentType.Query
                cParameters.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                cParameters.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        cParameters.Add("APPNAME", Application.ParentName)
        ' Each entry is a VariableDetails boxed in the list, and a Nothing entry becomes an empty
        ' VariableDetails so the indexes stay contiguous. Two entries produce parameters with
        ' indexes 0 and 1, and CType throws on an entry of any other type.
        If Not iExcludedVarValues Is Nothing AndAlso iExcludedVarValues.Count > 0 Then
            Dim lDetails As VariableDetails
            For idx As Integer = 0 To iExcludedVarValues.Count - 1
                Dim lEntry As Object = iExcludedVarValues.Item(idx)
                If lEntry Is Nothing Then
                    lDetails = New VariableDetails
                Else
                    lDetails = CType(lEntry, VariableDetails)
                End If
                cParameters.Add("EXCLUDE_VAR", idx, lDetails.VariableName)
                cParameters.Add("EXCLUDE_DP", idx, lDetails.DataProviderName)
            Next
        End If
        pApplication.BackendCall(cParameters.ToString, Result, lMessage, False)
    End Sub

    ''' <summary>
    ''' Asks whether a variant exists and may be edited. It expects an XML reply whose first OUTPUT
    ''' element deserializes to BExDeSer_VariantCheckEditAuthReturnType; a reply that is not XML or
    ''' has no OUTPUT element raises an exception here.
    ''' </summary>
    Public Function CheckEditVariant(ByVal iVariantName As String) As CheckEditResult
        Dim cParameters As BExParameter
        Dim Result As String = ""
        Dim lMessage() As Byte = {0}
        Dim lDocument As New XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lreader As XmlTextReader
        Dim cCheckEditResult As New BExDeSer_VariantCheckEditAuthReturnType
        cParameters = New BExParameter
        cParameters.Add("CMD", "CHECK_EDIT_VARIANT")
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("OBJNM", iVariantName)
        pApplication.BackendCall(cParameters.ToString, Result, lMessage, False)
        lDocument.LoadXml(Result)
        xNodeList = lDocument.GetElementsByTagName("OUTPUT")
        Dim getEnableText = xNodeList.Item(0).OuterXml()
        lreader = New XmlTextReader(getEnableText, XmlNodeType.Element, Nothing)
        Dim serializer = New XmlSerializer(cCheckEditResult.GetType)
        cCheckEditResult = CType(serializer.Deserialize(lreader), BExDeSer_VariantCheckEditAuthReturnType)
        ' Only the exact flag "X" counts as true; any other text, including an empty string, gives
        ' False.
        Dim lExists As Boolean = CType(IIf(cCheckEditResult.EXISTS.Equals("X"), True, False), Boolean)
        Dim lEditAuth As Boolean = CType(IIf(cCheckEditResult.EDIT_AUTHORISATION.Equals("X"), True, False), Boolean)
        Return New CheckEditResult(lExists, lEditAuth)
    End Function

    Public Class CheckEditResult
        Private pExists As Boolean
        Private pEditAuth As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return pExists
            End Get
        End Property
        Public ReadOnly Property EditAuth() As Boolean
            Get
                Return pEditAuth
            End Get
        End Property
        Public Sub New(ByVal iExists As Boolean, ByVal iEditAuth As Boolean)
            pExists = iExists
            pEditAuth = iEditAuth
        End Sub
    End Class

    ''' <summary>
    ''' Runs the local length check first and returns False without any backend call if it fails.
    ''' Otherwise it sends VAR_CHECK with the current values and rebuilds the variables from a
    ''' returned container that has values, or takes over only its messages. It returns False when
    ''' the worst message is Abort or Error, and an empty reply or one without CONTAINER counts as
    ''' success.
    ''' </summary>
    Public Function CheckVariables(Optional ByVal iWithFrontendMessages As Boolean = True) As Boolean
        Dim Result As String = ""
        Dim lMessages(1) As Byte
        Dim lValueDict As System.Collections.Hashtable = New System.Collections.Hashtable
        Dim VARSRROCESS As Integer = 1
        Dim VARSCOUNT As Integer = 2
        Dim lLastVarId As String = ""
        Dim reVal As Boolean
        Dim lResultAsXML As New System.Xml.XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lreader As XmlTextReader
        Dim mDeser_VariableContainer As BExDeSer_VariableContainer
        Dim lSerializer As XmlSerializer
        Dim lParam As New BExParameter
        Dim lResultArray As New Collections.ArrayList
        Dim lErroneousVar As BExVariables.ErroneousVar = New BExVariables.ErroneousVar
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer

        reVal = VarsFrontendCheck(iWithFrontendMessages)
        If reVal Then
            lParam.Add("CMD", "PROCESS_VARIABLES")
            lParam.Add("SUBCMD", "VAR_CHECK")
            ' The shared bRRMQyery flag makes the values come from BExApplication.pRRMXVartable
            ' instead of the variables' own values. The flag is cleared right after, so it applies
            ' to a single check only.
            If BExApplication.bRRMQyery Then
                lVariableValueSerializer.setVarsToParameterRRMXQuery(Me, lParam, BExApplication.pRRMXVartable)
                BExApplication.bRRMQyery = False
            Else
                lVariableValueSerializer.setVarsToParameter(Me, lParam)
            End If

            lParam.Add("MELT_VARIABLES", Me.MeltVariables)
            lParam.Add("WORKBOOK_NAME", Application.Name)
            pApplication.BackendCall(lParam.ToString(), Result, lMessages, False)
            If Result <> "" Then
                lResultAsXML.LoadXml(Result)
                xNodeList = lResultAsXML.GetElementsByTagName("CONTAINER")
                If xNodeList.Count > 0 Then
                    Dim jVariableContainer As String
                    jVariableContainer = xNodeList.Item(0).OuterXml
                    lreader = New XmlTextReader(jVariableContainer, XmlNodeType.Element, Nothing)
                    lSerializer = New Xml.Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                    mDeser_VariableContainer = CType(lSerializer.Deserialize(lreader), BExDeSer_VariableContainer)
                    ' Messages from earlier calls are dropped before the reply is read, so the
                    ' worst-message test below sees only this reply.
                    Me.pMessages = New BExMessages
                    ' A container with values replaces the whole variable set. One without values
                    ' leaves the variables untouched and only takes over its messages.
                    If mDeser_VariableContainer.Values.Length > 0 Then
                        pVariables = New System.Collections.SortedList
                        Me.CreateFromDeSer(mDeser_VariableContainer)
                    Else
                        If Not mDeser_VariableContainer.Messages Is Nothing Then
                            If mDeser_VariableContainer.Messages.Length > 0 Then
                                pMessages.CreateFromDeSer(mDeser_VariableContainer.Messages)
                            End If
                        End If
                    End If

                    ' Warnings and lower message types do not fail the check.
                    If Me.pMessages.WorstMessageType = BExMessage.MessageType.Abort Or Me.pMessages.WorstMessageType = BExMessage.MessageType.Error Then
                        Return False
                    End If
                End If
            End If
        Else
            Return False
        End If
        Return True
    End Function



    ''' <summary>
    ''' Performs the same VAR_CHECK round trip as CheckVariables, but always takes its values from
    ''' BExApplication.pRRMXVartable. It skips the local length check, has no return value and
    ''' leaves the bRRMQyery flag alone; passing False does nothing.
    ''' </summary>
    Public Sub CheckVariablesRRMXQuery(ByVal RRMXQueryVar As Boolean)
        Dim Result As String = ""
        Dim lMessages(1) As Byte
        Dim lValueDict As System.Collections.Hashtable = New System.Collections.Hashtable
        Dim VARSRROCESS As Integer = 1
        Dim VARSCOUNT As Integer = 2
        Dim lLastVarId As String = ""
        Dim reVal As Boolean
        Dim lResultAsXML As New System.Xml.XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lreader As XmlTextReader
        Dim mDeser_VariableContainer As BExDeSer_VariableContainer
        Dim lSerializer As XmlSerializer
        Dim lParam As New BExParameter
        Dim lResultArray As New Collections.ArrayList
        Dim lErroneousVar As BExVariables.ErroneousVar = New BExVariables.ErroneousVar
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer

        If RRMXQueryVar Then
            lParam.Add("CMD", "PROCESS_VARIABLES")
            lParam.Add("SUBCMD", "VAR_CHECK")
            lVariableValueSerializer.setVarsToParameterRRMXQuery(Me, lParam, BExApplication.pRRMXVartable)
            lParam.Add("MELT_VARIABLES", Me.MeltVariables)
            lParam.Add("WORKBOOK_NAME", Application.Name)
            pApplication.BackendCall(lParam.ToString(), Result, lMessages, False)
            If Result <> "" Then
                lResultAsXML.LoadXml(Result)
                xNodeList = lResultAsXML.GetElementsByTagName("CONTAINER")
                If xNodeList.Count > 0 Then
                    Dim jVariableContainer As String
                    jVariableContainer = xNodeList.Item(0).OuterXml
                    lreader = New XmlTextReader(jVariableContainer, XmlNodeType.Element, Nothing)
                    lSerializer = New Xml.Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                    mDeser_VariableContainer = CType(lSerializer.Deserialize(lreader), BExDeSer_VariableContainer)
                    Me.pMessages = New BExMessages
                    If mDeser_VariableContainer.Values.Length > 0 Then
                        pVariables = New System.Collections.SortedList
                        Me.CreateFromDeSer(mDeser_VariableContainer)
                    Else
                        If Not mDeser_VariableContainer.Messages Is Nothing Then
                            If mDeser_VariableContainer.Messages.Length > 0 Then
                                pMessages.CreateFromDeSer(mDeser_VariableContainer.Messages)
                            End If
                        End If
                    End If


                End If
            End If
        Else
        End If
    End Sub

    ''' <summary>
    ''' Counts distinct name-and-handle keys, so one variable name with two handles counts twice.
    ''' </summary>
    Public Function Count() As Integer
        Return pVariables.Count
    End Function

    ''' <summary>
    ''' Rebuilds state from a deserialized container in three passes: group definitions by key,
    ''' attach values and object values to their group, then create one BExVariable per definition
    ''' in definition order. It only adds keys missing from pVariables, and messages are appended to
    ''' pMessages, so callers wanting a full replace renew both first.
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iVariableContainer As BExDeSer_VariableContainer)
        Dim cDeSer_Variabledefinition As New BExDeSer_VariableDefinition
        Dim cDeSer_VariableValues As New BExDeSer_VariableValues
        Dim cDeSer_VariableObjectValues As BExDeSer_VariableObjectValues
        Dim cDeSer_ObjectValue As BExDeSer_ObjectValue
        Dim cDeser_Value As New BExDeSer_Value
        Dim lKey As String
        Dim lVarSerDefAndValues As VarSerDefAndValues = Nothing
        Dim lVarHt As New Hashtable
        Me.pdeSer = iVariableContainer
        ' Only "X" sets these flags; any other value leaves the earlier state as it was.
        If iVariableContainer.POSSIBLE = "X" Then
            Me.pVarPossible = True
        End If
        If iVariableContainer.NECESSARY = "X" Then
            Me.pVarNecessary = True
        End If
        ' The version strings are compared as text, so a version such as "70007/0005" sorts below
        ' "70008/0001" and is treated as submitted whatever the flag says. When there is no
        ' connection object, only the SUBMITTED flag decides.
        If iVariableContainer.SUBMITTED = "X" Or _
        (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection IsNot Nothing AndAlso _
         (com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.ServerVersion < "70008/0001")) Then
            Me.pSubmitted = True
        Else
            Me.pSubmitted = False
        End If
        ' When Definitions is Nothing, this container contributes neither variables nor messages,
        ' because the message block below sits inside this test.
        If Not iVariableContainer.Definitions Is Nothing Then
            If iVariableContainer.Definitions.Length > 0 Then
                For idx As Integer = 0 To iVariableContainer.Definitions.Length - 1
                    lKey = iVariableContainer.Definitions(idx).VAR_ID.VNAM & "_@" & iVariableContainer.Definitions(idx).VAR_ID.HANDLE
                    ' A repeated definition for the same key is ignored: the first one wins, and
                    ' later values still join its group.
                    If Not lVarHt.ContainsKey(lKey) Then
                        lVarSerDefAndValues = New VarSerDefAndValues
                        lVarSerDefAndValues.nKey = lKey
                        lVarSerDefAndValues.nDef = iVariableContainer.Definitions(idx)
                        lVarSerDefAndValues.nValues = New System.Collections.ArrayList
                        lVarSerDefAndValues.nObjectValues = New System.Collections.ArrayList
                        lVarHt.Add(lKey, lVarSerDefAndValues)
                    End If
                Next
                ' Each value is filed under its variable's key. The lookup result is used
                ' directly, so every value must name a variable that has a definition in the same
                ' container.
                For Each cDeSer_VariableValues In iVariableContainer.Values
                    lKey = cDeSer_VariableValues.VAR_ID.VNAM & "_@" & cDeSer_VariableValues.VAR_ID.HANDLE
                    lVarSerDefAndValues = CType(lVarHt.Item(lKey), VarSerDefAndValues)
                    lVarSerDefAndValues.nValues.Add(cDeSer_VariableValues)
                Next
                ' Object values arrive grouped per variable and are flattened into one list per
                ' key, keeping container order.
                If Not iVariableContainer.ObjectValues Is Nothing Then
                    For Each cDeSer_VariableObjectValues In iVariableContainer.ObjectValues
                        lKey = cDeSer_VariableObjectValues.VAR_ID.VNAM & "_@" & cDeSer_VariableObjectValues.VAR_ID.HANDLE
                        lVarSerDefAndValues = CType(lVarHt.Item(lKey), VarSerDefAndValues)
                        For Each cDeSer_ObjectValue In cDeSer_VariableObjectValues.Values
                            lVarSerDefAndValues.nObjectValues.Add(cDeSer_ObjectValue)
                        Next
                    Next
                End If

                ' A variable's rank is its definition's index in the container, so the third
                ' definition gets rank 2. A key already in pVariables keeps its existing object
                ' and is not rebuilt.
                For idx As Integer = 0 To iVariableContainer.Definitions.Length - 1
                    lKey = iVariableContainer.Definitions(idx).VAR_ID.VNAM & "_@" & iVariableContainer.Definitions(idx).VAR_ID.HANDLE
                    If Not pVariables.Contains(lKey) Then
                        lVarSerDefAndValues = CType(lVarHt.Item(lKey), VarSerDefAndValues)
                        Me.VariableFactory(lVarSerDefAndValues, idx)
                    End If
                Next
            End If
            If Not iVariableContainer.Messages Is Nothing Then
                If iVariableContainer.Messages.Length > 0 Then
                    pMessages.CreateFromDeSer(iVariableContainer.Messages)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the F4 parameters field by field into the selector's own structure types. Each target
    ''' array starts empty and grows by one element with ReDim Preserve per source element, so a
    ''' source list with no items yields an empty array rather than Nothing. The first hierarchy is
    ''' also copied into cActiveHierarchy.
    ''' </summary>
    Private Function CreateStructureForSelector(ByVal iVariableF4Param As BExDeSer_VariableF4Parameters, ByRef cActiveHierarchy As ActiveHierarchy) As com.sap.bi.et.selector.api.SelVHParameters.Sel_VHParameters
        Dim lParam As New com.sap.bi.et.selector.api.SelVHParameters.Sel_VHParameters
        Dim cDeSer_Dim As BExDeSer_Dim
        Dim cDeSer_SelDr As BExDeSer_SelDr
        Dim cDeSer_NodeDr As BExDeSer_NodeDr
        Dim cDeSer_RangeSID As BExDeSer_RangeSID
        Dim cDeSer_Sids As BExDeSer_Sids
        Dim cDeSer_TablDr As BExDeSer_TablDr

        Dim lHier As New com.sap.bi.et.selector.api.SelVHParameters.Sel_Hierarchy
        Dim lDim As New com.sap.bi.et.selector.api.SelVHParameters.Sel_SelDr
        Dim lNode As New com.sap.bi.et.selector.api.SelVHParameters.Sel_NodeDr
        Dim lRange As New com.sap.bi.et.selector.api.SelVHParameters.Sel_RangeSID
        Dim lSids As New com.sap.bi.et.selector.api.SelVHParameters.Sel_Sids
        Dim lTable As New com.sap.bi.et.selector.api.SelVHParameters.Sel_TablDr
        Dim lHierCnt As Integer = 0
        Dim lDimCnt As Integer = 0
        lParam.F4_MODE = iVariableF4Param.F4_MODE
        lParam.F4_TYPE = iVariableF4Param.F4_TYPE
        lParam.INFOPROV = iVariableF4Param.INFOPROV
        lParam.IOBJNM = iVariableF4Param.IOBJNM
        lParam.KEY_DATE = iVariableF4Param.KEY_DATE
        lParam.PRSNT1 = iVariableF4Param.PRSNT1
        lParam.VAR_ID.HANDLE = iVariableF4Param.VAR_ID.HANDLE
        lParam.VAR_ID.VNAM = iVariableF4Param.VAR_ID.VNAM

        ' ReDim to upper bound -1 creates a zero-length array.
        ReDim lParam.Hierarchies(-1)
        For Each cDeSer_Dim In iVariableF4Param.Hierarchies
            ReDim Preserve lParam.Hierarchies(lHierCnt)
            lHier.DATETO = cDeSer_Dim.DATETO
            lHier.DATETOFLAG = cDeSer_Dim.DATETOFLAG
            lHier.HIENM = cDeSer_Dim.HIENM
            lHier.HIENMFLAG = cDeSer_Dim.HIENMFLAG
            lHier.HIESID = cDeSer_Dim.HIESID
            lHier.SVER = cDeSer_Dim.SVER
            lHier.VERSION = cDeSer_Dim.VERSION
            lHier.VERSIONFLAG = cDeSer_Dim.VERSIONFLAG
            ' Only the first hierarchy, at index 0, becomes the active one.
            If lHierCnt = 0 Then
                cActiveHierarchy.HierDate = cDeSer_Dim.DATETO
                cActiveHierarchy.HierDateToFlag = cDeSer_Dim.DATETOFLAG
                cActiveHierarchy.Name = cDeSer_Dim.HIENM
                cActiveHierarchy.HierNameFlag = cDeSer_Dim.HIENMFLAG
                cActiveHierarchy.HierSID = cDeSer_Dim.HIESID
                cActiveHierarchy.SVer = cDeSer_Dim.SVER
                cActiveHierarchy.Version = cDeSer_Dim.VERSION
                cActiveHierarchy.VersionFlag = cDeSer_Dim.VERSIONFLAG
            End If
            Try
                lParam.Hierarchies.SetValue(lHier, lHierCnt)
            Catch ex As Exception
                Throw New Exception("CriticlaProgramError", ex)
            End Try

            lHierCnt += 1
        Next
        ' lHierCnt is reused as the index into SelDr.
        lHierCnt = 0

        ReDim lParam.SelDr(-1)
        For Each cDeSer_SelDr In iVariableF4Param.SelDr
            ReDim Preserve lParam.SelDr(lHierCnt)
            lDim.CHANM = cDeSer_SelDr.CHANM
            lDim.CHANMID = cDeSer_SelDr.CHANMID
            lDim.CONSTSEL = cDeSer_SelDr.CONSTSEL
            lDim.CUM_USED = cDeSer_SelDr.CUM_USED
            lDim.FDIBFL = cDeSer_SelDr.FDIBFL
            lDim.FEMS = cDeSer_SelDr.FEMS
            lDim.FEMSN = cDeSer_SelDr.FEMSN
            lDim.LOCK = cDeSer_SelDr.LOCK
            lDim.NCUM_USED = cDeSer_SelDr.NCUM_USED
            lDim.SELTYP = cDeSer_SelDr.SELTYP
            lDim.SID = cDeSer_SelDr.SID
            lDim.STRUC = cDeSer_SelDr.STRUC

            lDim.NODEDR.BUFL = cDeSer_SelDr.RSDD_SX_NODEDR.BUFL
            lDim.NODEDR.EXCL = cDeSer_SelDr.RSDD_SX_NODEDR.EXCL
            lDim.NODEDR.HIESID = cDeSer_SelDr.RSDD_SX_NODEDR.HIESID
            lDim.NODEDR.HIEUNIQUE = cDeSer_SelDr.RSDD_SX_NODEDR.HIEUNIQUE
            lDim.NODEDR.MAXLEVEL = cDeSer_SelDr.RSDD_SX_NODEDR.MAXLEVEL
            lDim.NODEDR.RESOLVE = cDeSer_SelDr.RSDD_SX_NODEDR.RESOLVE
            lDim.NODEDR.RETURNL_C = cDeSer_SelDr.RSDD_SX_NODEDR.RETURNL_C
            lDim.NODEDR.SVER = cDeSer_SelDr.RSDD_SX_NODEDR.SVER

            ReDim lDim.NODEDR.NodeDrs(-1)
            ' lDimCnt is shared by the four inner loops and reset to 0 after each one, so every
            ' inner array is filled from index 0.
            For Each cDeSer_NodeDr In cDeSer_SelDr.RSDD_SX_NODEDR.NodeDrs
                ReDim Preserve lDim.NODEDR.NodeDrs(lDimCnt)

                lNode.FLAG = cDeSer_NodeDr.FLAG
                lNode.HIESID = cDeSer_NodeDr.HIESID
                lNode.NODELEVEL = cDeSer_NodeDr.NODELEVEL
                lNode.RETURNLEVEL = cDeSer_NodeDr.RETURNLEVEL
                lNode.SID = cDeSer_NodeDr.SID
                lNode.SNID = cDeSer_NodeDr.SNID
                lNode.SVER = cDeSer_NodeDr.SVER

                lDim.NODEDR.NodeDrs.SetValue(lNode, lDimCnt)
                lDimCnt += 1
            Next
            lDimCnt = 0

            lDim.RANGE.KEYFL1 = cDeSer_SelDr.RSDD_SX_RANGE.KEYFL1

            ReDim lDim.RANGE.Range(-1)
            For Each cDeSer_RangeSID In cDeSer_SelDr.RSDD_SX_RANGE.Range
                ReDim Preserve lDim.RANGE.Range(lDimCnt)
                lRange.HIGH = cDeSer_RangeSID.HIGH
                lRange.HIGHFLAG = cDeSer_RangeSID.HIGHFLAG
                lRange.KEYFL = cDeSer_RangeSID.KEYFL
                lRange.LOW = cDeSer_RangeSID.LOW
                lRange.LOWFLAG = cDeSer_RangeSID.LOWFLAG
                lRange.OPT = cDeSer_RangeSID.OPT
                lRange.SIDHIGH = cDeSer_RangeSID.SIDHIGH
                lRange.SIDLOW = cDeSer_RangeSID.SIDLOW
                lRange.SIGN = cDeSer_RangeSID.SIGN

                lDim.RANGE.Range.SetValue(lRange, lDimCnt)
                lDimCnt += 1
            Next
            lDimCnt = 0

            ReDim lDim.EqSids(-1)
            For Each cDeSer_Sids In cDeSer_SelDr.EqSids
                ReDim Preserve lDim.EqSids(lDimCnt)
                lSids.RSSID = cDeSer_Sids.RSSID
                lDim.EqSids.SetValue(lSids, lDimCnt)
                lDimCnt += 1
            Next
            lDimCnt = 0

            ReDim lDim.TableDr(-1)
            For Each cDeSer_TablDr In cDeSer_SelDr.TableDr
                ReDim Preserve lDim.TableDr(lDimCnt)
                lTable.KEYFL = cDeSer_TablDr.KEYFL
                lTable.TABFIELD = cDeSer_TablDr.TABFIELD
                lTable.TABLNM = cDeSer_TablDr.TABLNM

                lDim.TableDr.SetValue(lTable, lDimCnt)
                lDimCnt += 1
            Next
            lDimCnt = 0

            ' The filled selection, with its node, range, SID and table arrays, is stored at the
            ' outer index.
            lParam.SelDr.SetValue(lDim, lHierCnt)
            lHierCnt += 1
        Next
        Return lParam
    End Function

    ''' <summary>
    ''' Sends DELETE_VARIANT for the technical name. The reply is ignored, and the local variant
    ''' maps keep the old entry until LoadVariants runs again.
    ''' </summary>
    Public Sub DeleteVariant(ByVal iVariantName As String)
        Dim Result As String = ""
        Dim lMessages(0) As Byte
        Dim cParameters As BExParameter = New BExParameter
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("CMD", "DELETE_VARIANT")
        cParameters.Add("OBJNM", iVariantName)
        cParameters.Add("WORKBOOK_NAME", Application.Name)
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

        pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)
    End Sub

    ''' <summary>
    ''' Releases only the message collection; the variables are not touched.
    ''' </summary>
    Public Sub Dispose()
        pMessages.onDispose()
    End Sub
    ''' <summary>
    ''' Builds a VAR_DEL_VAR request for every variable whose Name equals iVarId, then reloads the
    ''' whole set from the returned container and returns this same instance. The fixed-width id is
    ''' the name padded with spaces to 30 characters followed by the handle, so a 4-character name
    ''' gets 26 spaces. REQUEST_NO carries the handle of the last match, or an empty string when
    ''' nothing matched.
    ''' </summary>
    Public Function DeletePersonalizeVariable(ByVal iVarId As String) As BExVariables
        Dim Result As String = ""
        Dim lMessages(1) As Byte
        Dim cVariable As BExVariable
        Dim lValueDict As System.Collections.Hashtable = New System.Collections.Hashtable
        Dim total_cnt As Integer = 1
        Dim fieldValue As String, lvarid As String = ""
        Dim VARSCOUNT As Integer = 2
        Dim lCount As Integer
        Dim lLastVarId As String = ""
        Dim lResultAsXML As New System.Xml.XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lreader As XmlTextReader
        Dim mDeser_VariableContainer As BExDeSer_VariableContainer
        Dim lSerializer As XmlSerializer
        Dim cDeser_Value As BExValue
        Dim lParam As New BExParameter
        lParam.Add("CMD", "PROCESS_VARIABLES")
        lParam.Add("SUBCMD", "VAR_DEL_VAR")

        For Each cVariable In Me
            fieldValue = cVariable.Name

            If fieldValue = iVarId Then
                lCount = Len(fieldValue)
                lvarid = cVariable.Handle

                lLastVarId = fieldValue
                fieldValue = fieldValue & Space(30 - lCount) & cVariable.Handle
                lParam.Add("PERS_VAR_NAME", fieldValue)

                ' lValueDict counts values per name, so VAR_LINES runs 1, 2, 3 within one variable
                ' while the slot index VARSCOUNT climbs 2, 4, 6 across all values. Two values of
                ' one match therefore send VAR_ID at slots 2 and 4 with VAR_LINES "1" and "2".
                For Each cDeser_Value In cVariable.VariableValues
                    If lValueDict.ContainsKey(lLastVarId) Then
                        total_cnt = CType(lValueDict.Item(lLastVarId), Integer)
                        lValueDict.Remove(lLastVarId)
                        total_cnt += 1
                        lValueDict.Add(lLastVarId, total_cnt)
                    Else
                        total_cnt = 1
                        lValueDict.Add(lLastVarId, total_cnt)
                    End If

                    lParam.Add("VAR_ID", VARSCOUNT, fieldValue)
                    lParam.Add("VAR_LINES", VARSCOUNT, total_cnt.ToString)

                    ' The value fields sent depend on the selection kind. Single values send the
                    ' external low value plus an optional node object name from HighInt, value
                    ' sets and multiple values send LowInt, select options send low, high,
                    ' operator and sign, and intervals send low and high.
                    If cVariable.ParameterSelection = BExVariable.VariableParameterSelection.SingleValue Then
                        lParam.Add("VAR_VALUE_EXT", VARSCOUNT, cDeser_Value.GetValue.VarLowExt)
                        If cDeser_Value.GetValue.HighInt <> "" Then
                            lParam.Add("VAR_NODE_IOBJNM", VARSCOUNT, cDeser_Value.GetValue.HighInt)
                        End If
                    ElseIf cVariable.ParameterSelection = BExVariable.VariableParameterSelection.ValueSet Then
                        lParam.Add("VAR_VALUE_EXT", VARSCOUNT, cDeser_Value.GetValue.LowInt)
                    ElseIf cVariable.ParameterSelection = BExVariable.VariableParameterSelection.SelectOption Then
                        lParam.Add("VAR_VALUE_LOW_EXT", VARSCOUNT, cDeser_Value.GetValue.VarLowExt)
                        lParam.Add("VAR_VALUE_HIGH_EXT", VARSCOUNT, cDeser_Value.GetValue.VarHighExt)
                        lParam.Add("VAR_OPERATOR", VARSCOUNT, cDeser_Value.GetValue.Operator)
                        lParam.Add("VAR_SIGN", VARSCOUNT, cDeser_Value.GetValue.Sign)
                    ElseIf cVariable.ParameterSelection = BExVariable.VariableParameterSelection.MultipleValue Then
                        lParam.Add("VAR_VALUE_EXT", VARSCOUNT, cDeser_Value.GetValue.LowInt)
                        ' The node object name is added only for hierarchy node variables that
                        ' have a HighInt.
                        If cDeser_Value.GetValue.HighInt <> "" And cVariable.VarType = BExVariable.VariableType.HierarchyNode Then
                            lParam.Add("VAR_NODE_IOBJNM", VARSCOUNT, cDeser_Value.GetValue.HighInt)
                        End If
                    ElseIf cVariable.ParameterSelection = BExVariable.VariableParameterSelection.Interval Then
                        lParam.Add("VAR_VALUE_LOW_EXT", VARSCOUNT, cDeser_Value.GetValue.VarLowExt)
                        lParam.Add("VAR_VALUE_HIGH_EXT", VARSCOUNT, cDeser_Value.GetValue.VarHighExt)
                    End If
                    VARSCOUNT += 2
                Next
            End If

        Next
        lParam.Add("REQUEST_NO", lvarid)
        lParam.Add("WORKBOOK_NAME", Application.Name)
        lParam.Add("MELT_VARIABLES", Me.MeltVariables)
        pApplication.BackendCall(lParam.ToString(), Result, lMessages, False)

        If Result <> "" Then
            lResultAsXML.LoadXml(Result)
            xNodeList = lResultAsXML.GetElementsByTagName("CONTAINER")
            If xNodeList.Count > 0 Then
                Dim jVariableContainer As String
                jVariableContainer = xNodeList.Item(0).OuterXml
                lreader = New XmlTextReader(jVariableContainer, XmlNodeType.Element, Nothing)
                lSerializer = New Xml.Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                mDeser_VariableContainer = CType(lSerializer.Deserialize(lreader), BExDeSer_VariableContainer)
                ' Whenever the reply has a CONTAINER, it replaces both variables and messages,
                ' even if it holds no values; CheckVariables behaves differently in that case.
                pVariables = New System.Collections.SortedList
                pMessages = New BExMessages
                Me.CreateFromDeSer(mDeser_VariableContainer)
            End If
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Returns the default variant's technical name. It returns an empty string when variants are
    ''' not possible, when there is no parent, or when the reply is empty or has no OUTPUT element.
    ''' </summary>
    Public Function getDefaultVariant() As String
        Dim Result As String = ""
        Dim lMessages(0) As Byte

        Dim lReader As XmlTextReader
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim lSerializer As XmlSerializer
        Dim cReturnParams As BExDeSer_GetDefaultVariantReturnType = Nothing
        Dim cycleParams As String

        If Me.Application.areVariantsPossible = False Then
            Return ""
        End If

        Dim cParameters = New BExParameter
        cParameters.Add("CMD", "GET_DEFAULT_VARIANT")
        cParameters.Add("APPLICATION", "VARIANTS")
        Select Case Application.ParentType
            Case BExParentType.None
                Return ""
            Case BExParentType.Query
                cParameters.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                cParameters.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        cParameters.Add("APPNAME", Application.ParentName)

        cycleParams = cParameters.ToString()

        pApplication.BackendCall(cycleParams, Result, lMessages, False)

        If Result = "" Then
            Return ""
        End If

        lDocument.LoadXml(Result)
        xNodeList = lDocument.GetElementsByTagName("OUTPUT")
        If xNodeList.Count > 0 Then
            Dim getEnableText = xNodeList.Item(0).OuterXml()
            lReader = New XmlTextReader(getEnableText, XmlNodeType.Element, Nothing)
            lSerializer = New Xml.Serialization.XmlSerializer(cReturnParams.GetType)
            cReturnParams = CType(lSerializer.Deserialize(lReader), BExDeSer_GetDefaultVariantReturnType)
            Return cReturnParams.PARAMNM
        End If

        Return "" ' if no default variant, return empty string
    End Function


    ''' <summary>
    ''' Sends SET_DEFAULT_VARIANT. Without variant support or without a parent it returns quietly
    ''' instead of throwing, and the reply is ignored.
    ''' </summary>
    Public Sub setDefaultVariant(ByVal iVariantName As String)
        Dim cParameters As BExParameter
        Dim cycleParams As String
        Dim Result As String = ""
        Dim lMessages(0) As Byte

        If Me.Application.areVariantsPossible = False Then
            Exit Sub
        End If

        cParameters = New BExParameter
        cParameters.Add("CMD", "SET_DEFAULT_VARIANT")
        cParameters.Add("APPLICATION", "VARIANTS")
        Select Case Application.ParentType
            Case BExParentType.None
                Exit Sub
            Case BExParentType.Query
                cParameters.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                cParameters.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        cParameters.Add("APPNAME", Application.ParentName)
        cParameters.Add("OBJNM", iVariantName)

        cycleParams = cParameters.ToString()

        pApplication.BackendCall(cycleParams, Result, lMessages, False)

    End Sub

    ''' <summary>
    ''' Returns the variables a saved variant covers as VariableDetails entries, reading VNAM and
    ''' DATA_PROV from each child of the first grandchild of the reply's document element. A reply
    ''' that cannot be parsed, including an empty one, gives Nothing.
    ''' </summary>
    Public Function GetVariant(ByVal iVariantKey As String) As System.Collections.ArrayList
        Dim Result As String = ""
        Dim lMessages(0) As Byte
        Dim jVarArray As New System.Collections.ArrayList

        Dim cParameters As BExParameter = New BExParameter
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("CMD", "GET_VARIANT")
        cParameters.Add("OBJNM", iVariantKey)
        cParameters.Add("WORKBOOK_NAME", Application.Name)

        pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)
        Dim lDocument As New XmlDocument
        Try
            lDocument.LoadXml(Result)
        Catch ex As Exception
            Return Nothing
        End Try

        For Each pCurEvent As XmlElement In lDocument.DocumentElement.ChildNodes(0).ChildNodes(0).ChildNodes
            ' pVarDetails is a field used as scratch space. Because VariableDetails is a
            ' structure, adding it to the ArrayList boxes a copy, so each list entry keeps its own
            ' names.
            pVarDetails.VariableName = pCurEvent.SelectSingleNode("VNAM").InnerText
            pVarDetails.DataProviderName = pCurEvent.SelectSingleNode("DATA_PROV").InnerText
            jVarArray.Add(pVarDetails)
        Next
        Return jVarArray
    End Function

    ''' <summary>
    ''' The SortedList's values come out sorted by key, so the order follows the name-and-handle
    ''' strings, not the rank.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return pVariables.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Fetches the value-help parameters for the variable whose VarKey equals iVarKey and converts
    ''' them to the selector's SelVHParameters. It returns Nothing when no variable matches or the
    ''' reply lacks F4_PARAMETERS, and cActiveHierarchy receives the first hierarchy of the reply.
    ''' </summary>
    Public Function GetF4Parameters(ByVal iVarKey As String, ByRef cActiveHierarchy As ActiveHierarchy, Optional ByVal iDoSetVarValues As Boolean = True) As com.sap.bi.et.selector.api.SelVHParameters

        Dim lParam As BExParameter
        Dim cVariable As BExVariable
        Dim fieldValue, lvarid As String
        Dim lCount As Integer

        Dim Result As String = ""
        Dim lMessages(1) As Byte
        Dim lResultAsXML As New System.Xml.XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lReader As XmlTextReader
        Dim lSerializer As XmlSerializer
        Dim cF4ParamTemp As New BExDeSer_VariableF4Parameters
        Dim lVariableF4Param As com.sap.bi.et.selector.api.SelVHParameters = Nothing
        lParam = New BExParameter
        Dim lF4ParamTemp As com.sap.bi.et.selector.api.SelVHParameters.Sel_VHParameters
        Dim sversion As String = com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.ServerVersion
        ' Keeps the text before the first "/", so "70008/0001" becomes "70008", which is then
        ' compared as a string.
        sversion = sversion.Substring(0, sversion.IndexOf("/"))
        ' On these servers, SetValues pushes the current frontend values before the request, so
        ' the backend answers for the values just entered. Passing iDoSetVarValues = False skips
        ' this step.
        If iDoSetVarValues AndAlso sversion >= "70008" Then
            Me.SetValues()
        End If
        ' Every matching variable triggers a call, and Result holds the reply of the last one.
        For Each cVariable In Me
            If cVariable.VarKey = iVarKey Then
                lCount = Len(cVariable.Name)
                lvarid = cVariable.Handle
                fieldValue = cVariable.Name & Space(30 - lCount) & cVariable.Handle
                lParam.Add("CMD", "PROCESS_VARIABLES")
                lParam.Add("SUBCMD", "VAR_GET_F4_PARAMETERS")
                lParam.Add("VAR_ID", 0, fieldValue)
                lParam.Add("REQUEST_NO", lvarid)
                lParam.Add("WORKBOOK_NAME", Application.Name)
                lParam.Add("MELT_VARIABLES", Me.MeltVariables)
                pApplication.BackendCall(lParam.ToString(), Result, lMessages, False)
            End If
        Next

        If Result <> "" Then
            lResultAsXML.LoadXml(Result)
            xNodeList = lResultAsXML.GetElementsByTagName("F4_PARAMETERS")
            If xNodeList.Count > 0 Then
                Dim variablef4Parameters As String
                variablef4Parameters = xNodeList.Item(0).OuterXml
                lReader = New XmlTextReader(variablef4Parameters, XmlNodeType.Element, Nothing)
                lSerializer = New Xml.Serialization.XmlSerializer(GetType(BExDeSer_VariableF4Parameters))
                cF4ParamTemp = CType(lSerializer.Deserialize(lReader), BExDeSer_VariableF4Parameters)

                lF4ParamTemp = CreateStructureForSelector(cF4ParamTemp, cActiveHierarchy)
                lVariableF4Param = New com.sap.bi.et.selector.api.SelVHParameters(lF4ParamTemp)
            End If

        End If
        Return lVariableF4Param
    End Function

    ''' <summary>
    ''' Returns True for an empty collection. The loop visits every entry without stopping early,
    ''' and any NotPersonalized variable makes the result False.
    ''' </summary>
    Friend Function IsEveryVariablePersonalized() As Boolean
        Dim mVariable As BExVariable
        Dim lIsEveryVariablePersonalized As Boolean = True
        Dim idx As Integer
        For idx = Me.SingleVariables.Count - 1 To 0 Step -1
            mVariable = CType(CType(Me.SingleVariables, SortedList).GetByIndex(idx), BExVariable)
            If mVariable.Personalized = BExVariable.VariablePersonalization.NotPersonalized Then
                lIsEveryVariablePersonalized = False
            End If
        Next
        Return lIsEveryVariablePersonalized
    End Function

    ''' <summary>
    ''' SortedList returns Nothing for an absent key, so an unknown VarID normally yields Nothing.
    ''' Exceptions raised by the lookup are rethrown with the VarID text added.
    ''' </summary>
    Public Function Item(ByVal iVarID As BExDeSer_VarId) As BExVariable
        Try
            Item = CType(pVariables.Item(iVarID.VNAM & "_@" & iVarID.HANDLE), BExVariable)
        Catch ex As Exception
            Throw New Exception("Invalid VarID: " & iVarID.ToString(), ex)
        End Try
    End Function

    ''' <summary>
    ''' Clears both variant maps first, so they end up empty when variants are not possible, when
    ''' there is no parent, or when the reply is empty. Otherwise it fills them from the VARIANTS
    ''' catalog in the reply.
    ''' </summary>
    Public Sub LoadVariants()
        Dim lReader As XmlTextReader
        Dim Result As String = ""
        Dim lMessages(0) As Byte
        Dim cCatalog As New VariantCatalog
        Dim cVariant As New [Variant]
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim cVariantsAsXML As String
        Dim lSerializer As XmlSerializer

        pVariants = New System.Collections.Hashtable
        pVariantsByText = New System.Collections.Hashtable
        If Me.Application.areVariantsPossible = False Then
            Exit Sub
        End If

        Dim cParameters = New BExParameter
        cParameters.Add("CMD", "GET_VARIANT_CATALOG")
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)
        Select Case Application.ParentType
            Case BExParentType.None
                Exit Sub
            Case BExParentType.Query
                cParameters.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                cParameters.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        cParameters.Add("APPNAME", Application.ParentName)


        pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)

        If Result = "" Then
            Exit Sub
        End If

        lDocument.LoadXml(Result)
        xNodeList = lDocument.GetElementsByTagName("VARIANTS")
        If xNodeList.Count > 0 Then
            ' if we have variants in the workbook load them
            cVariantsAsXML = xNodeList.Item(0).OuterXml
            lReader = New XmlTextReader(cVariantsAsXML, XmlNodeType.Element, Nothing)
            lSerializer = New Serialization.XmlSerializer(cCatalog.GetType)
            cCatalog = CType(lSerializer.Deserialize(lReader), VariantCatalog)
            If Not cCatalog.Variants Is Nothing Then
                If cCatalog.Variants.Length > 0 Then
                    For Each cVariant In cCatalog.Variants
                        ' Hashtable.Add throws on a repeated technical name. A repeated text keeps
                        ' only its first technical name, so two variants both titled "Q1" map "Q1"
                        ' to the first one.
                        pVariants.Add(cVariant.Paramnm, cVariant.TxtLg)
                        If Not pVariantsByText.Contains(cVariant.TxtLg) Then
                            pVariantsByText.Add(cVariant.TxtLg, cVariant.Paramnm)
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each variable whose Name is in lVariableNames, sends a separate VAR_PERS_VAR request
    ''' carrying that variable's current values. Only the reply to the last request is parsed, and
    ''' it rebuilds both variables and messages. Returns this same instance.
    ''' </summary>
    Public Function PersonalizeVariable(ByVal lVariableNames As System.Collections.ArrayList) As BExVariables
        Dim Result As String = ""
        Dim lMessages(1) As Byte
        Dim cVariable As BExVariable
        Dim fieldValue As String
        Dim lResultAsXML As New System.Xml.XmlDocument
        Dim xNodeList As XmlNodeList
        Dim lreader As XmlTextReader
        Dim mDeser_VariableContainer As BExDeSer_VariableContainer
        Dim lSerializer As XmlSerializer
        Dim lParam As New BExParameter
        Dim lResultArray As New Collections.ArrayList
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer

        For Each cVariable In Me
            fieldValue = cVariable.Name

            If lVariableNames.Contains(fieldValue) Then
                ' Each variable gets a fresh parameter list, and setVarToParameter also resets its
                ' slot numbering to 2, so every request is numbered independently.
                lParam = New BExParameter
                lParam.Add("CMD", "PROCESS_VARIABLES")
                lParam.Add("SUBCMD", "VAR_PERS_VAR")
                lParam.Add("PERS_VAR_NAME", cVariable.VarKey)

                lVariableValueSerializer.setVarToParameter(cVariable, lParam)

                lParam.Add("WORKBOOK_NAME", Application.Name)
                lParam.Add("MELT_VARIABLES", Me.MeltVariables)


                Try
                    pApplication.BackendCall(lParam.ToString(), Result, lMessages, False)
                Catch ex As BExApplication.BExConnectionLostException
                    Trace.WriteLine("Backend error during personalization - " & ex.StackTrace)
                    Throw ex
                End Try

            End If
        Next


        If Not Result = "" Then
            lResultAsXML.LoadXml(Result)
            xNodeList = lResultAsXML.GetElementsByTagName("CONTAINER")

            If xNodeList.Count > 0 Then
                Dim jVariableContainer As String
                jVariableContainer = xNodeList.Item(0).OuterXml
                lreader = New XmlTextReader(jVariableContainer, XmlNodeType.Element, Nothing)
                lSerializer = New Xml.Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                mDeser_VariableContainer = CType(lSerializer.Deserialize(lreader), BExDeSer_VariableContainer)
                pVariables = New System.Collections.SortedList
                pMessages = New BExMessages
                Me.CreateFromDeSer(mDeser_VariableContainer)
            End If
        End If
        Return Me
    End Function


    ''' <summary>
    ''' Empties the value lists locally only; the backend sees the change only when values are next
    ''' sent.
    ''' </summary>
    Public Sub RemoveValues()
        For Each var As BExVariable In Me
            var.VariableValues.RemoveAll
        Next
    End Sub

    ''' <summary>
    ''' Saves the current variable values as a variant with the given long text, sending OBJNM only
    ''' when iVariantKey is not empty. It returns PARAMNM from the reply's OUTPUT element, or
    ''' Nothing when the reply is empty or has no OUTPUT element, and throws when there is no
    ''' parent.
    ''' </summary>
    Public Function SaveVariant(ByVal iLongText As String, Optional ByVal iVariantKey As String = "", Optional ByVal iExcludedVarValues As ArrayList = Nothing) As String
        Dim Result As String = ""
        Dim lMessages(0) As Byte
        Dim lReader As XmlTextReader
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim lSerializer As XmlSerializer
        Dim cReturnParams As BExDeSer_VariantSaveReturnType = Nothing
        Dim cycleParams As String
        Dim lParam As New BExParameter
        lParam.Add("CMD", "SAVE_VARIANT")
        lParam.Add("APPLICATION", "VARIANTS")
        Select Case Application.ParentType
            Case BExParentType.None
                Throw New Exception("Invalid State: If no parent then no variants!")
            Case BExParentType.Query
                lParam.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                lParam.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        lParam.Add("TEXT", iLongText)

        If Not iVariantKey = "" Then
            lParam.Add("OBJNM", iVariantKey)
        End If

        lParam.Add("WORKBOOK_NAME", Application.Name)
        lParam.Add("APPNAME", Application.ParentName)
        lParam.Add("MELT_VARIABLES", Me.MeltVariables)
        If Not iExcludedVarValues Is Nothing AndAlso iExcludedVarValues.Count > 0 Then
            Dim lDetails As VariableDetails
            For idx As Integer = 0 To iExcludedVarValues.Count - 1
                Dim lEntry As Object = iExcludedVarValues.Item(idx)
                If lEntry Is Nothing Then
                    lDetails = New VariableDetails
                Else
                    lDetails = CType(lEntry, VariableDetails)
                End If
                lParam.Add("EXCLUDE_VAR", idx, lDetails.VariableName)
                lParam.Add("EXCLUDE_DP", idx, lDetails.DataProviderName)
            Next
        End If
        cycleParams = lParam.ToString()

        pApplication.BackendCall(cycleParams, Result, lMessages, False)

        If Result <> "" Then
            lDocument.LoadXml(Result)
            xNodeList = lDocument.GetElementsByTagName("OUTPUT")
            If xNodeList.Count > 0 Then
                Dim getEnableText = xNodeList.Item(0).OuterXml()
                lReader = New XmlTextReader(getEnableText, XmlNodeType.Element, Nothing)
                lSerializer = New Xml.Serialization.XmlSerializer(cReturnParams.GetType)
                cReturnParams = CType(lSerializer.Deserialize(lReader), BExDeSer_VariantSaveReturnType)
                Return cReturnParams.PARAMNM
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the container last passed to CreateFromDeSer, not a rebuild of the current objects,
    ''' so local edits made since then are not in it.
    ''' </summary>
    Public Function Serialize() As BExDeSer_VariableContainer
        Return Me.pdeSer
    End Function

    ''' <summary>
    ''' Pushes the current values with SET_VALUE. Any exception from the call is swallowed and the
    ''' reply is not read, so GetF4Parameters carries on even if this step fails.
    ''' </summary>
    Private Sub SetValues()
        Dim cParameters As New BExParameter
        Dim lVarKeyArray As New System.Collections.ArrayList
        Dim Result As String = ""
        Dim lMessage(1) As Byte
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer

        cParameters.Add("CMD", "PROCESS_VARIABLES")
        cParameters.Add("SUBCMD", "SET_VALUE")
        cParameters.Add("WORKBOOK_NAME", Application.Name)
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

        lVariableValueSerializer.setVarsToParameter(Me, cParameters)

        Try
            pApplication.BackendCall(cParameters.ToString, Result, lMessage, False)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same SET_VALUE request with values taken from BExApplication.pRRMXVartable.
    ''' Returns the raw reply, or Nothing when the call throws.
    ''' </summary>
    Private Function SetValuesRRMXQuery() As String
        Dim cParameters As New BExParameter
        Dim lVarKeyArray As New System.Collections.ArrayList
        Dim Result As String = ""
        Dim lMessage(1) As Byte
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer

        cParameters.Add("CMD", "PROCESS_VARIABLES")
        cParameters.Add("SUBCMD", "SET_VALUE")
        cParameters.Add("WORKBOOK_NAME", Application.Name)
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

        lVariableValueSerializer.setVarsToParameterRRMXQuery(Me, cParameters, BExApplication.pRRMXVartable)

        Try
            Me.pApplication.BackendCall(cParameters.ToString, Result, lMessage, False)
            Return Result
        Catch ex As System.Exception
        End Try
    End Function

    ''' <summary>
    ''' Sends SET_VARIANT with the text and technical name, and iStartVariant sets START_VARIANT to
    ''' "X". The reply is ignored and the local variables are not reloaded.
    ''' </summary>
    Public Function SetVariant(ByVal iLongText As String, ByVal iTechName As String, ByVal iStartVariant As Boolean) As BExVariables
        Dim Result As String = ""
        Dim lMessages(0) As Byte

        Dim cParameters = New BExParameter
        cParameters.Add("CMD", "SET_VARIANT")
        cParameters.Add("APPLICATION", "VARIANTS")
        Select Case Application.ParentType
            Case BExParentType.None
                Throw New Exception("Invalid State: If no parent then no variants!")
            Case BExParentType.Query
                cParameters.Add("APPTYPE", "01")
            Case BExParentType.Workbook
                cParameters.Add("APPTYPE", "02")
            Case Else
                Throw New Exception("Invalid State: invalid parent type")
        End Select
        cParameters.Add("TEXT", iLongText)
        cParameters.Add("OBJNM", iTechName)
        cParameters.Add("WORKBOOK_NAME", Application.Name)

        If iStartVariant Then
            cParameters.Add("START_VARIANT", "X")
        Else
            cParameters.Add("START_VARIANT", "")
        End If

        cParameters.Add("APPNAME", Application.ParentName)
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

        pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)
        Return Me
    End Function

    ''' <summary>
    ''' Applies the named variant's values on the backend. When the reply carries a CONTAINER, its
    ''' content replaces variables and messages; this instance is returned either way.
    ''' </summary>
    Public Function SetVariantValues(ByVal iVariantName As String) As BExVariables
        Dim lReader As XmlTextReader
        Dim cCatalog As BExDeSer_VariableContainer
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim lSerializer As XmlSerializer
        Dim cVariantValuesAsXML As String
        Dim Result As String = ""
        Dim lMessages(0) As Byte

        Dim cParameters = New BExParameter
        cParameters.Add("APPLICATION", "VARIANTS")
        cParameters.Add("CMD", "SET_VARIANT_VALUES")
        cParameters.Add("OBJNM", iVariantName)

        cParameters.Add("WORKBOOK_NAME", Application.Name)
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

        pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)

        If Result <> "" Then
            lDocument.LoadXml(Result)
            xNodeList = lDocument.GetElementsByTagName("CONTAINER")
            If xNodeList.Count > 0 Then
                cVariantValuesAsXML = xNodeList.Item(0).OuterXml
                lReader = New XmlTextReader(cVariantValuesAsXML, XmlNodeType.Element, Nothing)
                lSerializer = New Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                cCatalog = CType(lSerializer.Deserialize(lReader), BExDeSer_VariableContainer)
                pVariables = New System.Collections.SortedList
                pMessages = New BExMessages
                Me.CreateFromDeSer(cCatalog)
            End If
        End If
        Return Me

    End Function
    ''' <summary>
    ''' Runs the variable screen round trip. Under the single-provider feature, VARIABLE_SCREEN_OPEN
    ''' first lists the data providers; VARIABLE_SCREEN then fetches the container, which replaces
    ''' variables and messages. If there are variables and iDoNotShow is False, the display object
    ''' shows them and its answer becomes the result. Finally VARIABLE_SCREEN_CLOSE reports any
    ''' cancel, and the flags are copied to each given data provider.
    ''' </summary>
    Friend Function ShowVariableScreen(Optional ByVal iDoNotShow As Boolean = False, Optional ByVal iDataProviders As System.Collections.ArrayList = Nothing) As Boolean
        Dim lDisplay As IBExDisplay
        Dim lRetVal As Boolean = True
        Dim lResultString As String = ""
        Dim lReader As XmlTextReader
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim lSerializer As XmlSerializer
        Dim cVariableContainer As BExDeSer_VariableContainer
        Dim lVariableContainerAsXML As String
        Dim lResponseMessage() As Byte = {0, 0}
        Dim lCount As Integer = 0
        Dim lDataProvName As String = ""
        ' The start event is raised only when the screen is to be shown.
        If iDoNotShow = False Then
            BExApplication.SendProcessDialogStartEvent("VARIABLE_SCREEN")
        End If
        lDisplay = Me.pApplication.DisplayObject

        ' Both the feature switch and the application property must be set for the open and close
        ' calls to be made.
        If (BExUtil.isActiveANA_SINGLEDPREFR_NEW AndAlso Application.Properties.SupportSingleDataProviderRefresh) Then
            Dim lParam As New BExParameter
            lParam.Add("CMD", "PROCESS_VARIABLES")
            lParam.Add("SUBCMD", "VARIABLE_SCREEN_OPEN")
            lParam.Add("MELT_VARIABLES", MeltVariables)
            lParam.Add("WORKBOOK_NAME", Application.Name)
            lParam.Add("VARIABLE_SCREEN_CANCEL", "")
            ' Data providers are numbered 0, 1, 2 in list order under PROCESS_DATA_PROVIDER.
            If Not iDataProviders Is Nothing AndAlso iDataProviders.Count > 0 Then
                lCount = 0
                For Each dataprovider As BExDataProvider In iDataProviders
                    lParam.Add("PROCESS_DATA_PROVIDER", lCount, dataprovider.Name)

                    lCount += 1
                Next
            End If
            ' The reply to VARIABLE_SCREEN_OPEN is not read; the next call overwrites
            ' lResultString.
            pApplication.BackendCall(lParam.ToString, lResultString, lResponseMessage, False)
        End If

        'VariableScreen OPEN request
        Dim cParameters = New BExParameter
        cParameters.Add("CMD", "PROCESS_VARIABLES")
        cParameters.Add("SUBCMD", "VARIABLE_SCREEN")
        cParameters.Add("MELT_VARIABLES", Me.MeltVariables)
        cParameters.Add("WORKBOOK_NAME", Application.Name)
        pApplication.BackendCall(cParameters.ToString, lResultString, lResponseMessage, False)

        ' The server state is marked as changed right after the request, before the reply is
        ' checked.
        pApplication.SetServerStateChanged()

        If lResultString = "" Then
            lRetVal = False
        End If
        If lRetVal Then
            lDocument.LoadXml(lResultString)
            xNodeList = lDocument.GetElementsByTagName("CONTAINER")
            If xNodeList.Count > 0 Then
                lVariableContainerAsXML = xNodeList.Item(0).OuterXml
                lReader = New XmlTextReader(lVariableContainerAsXML, XmlNodeType.Element, Nothing)
                lSerializer = New Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                cVariableContainer = CType(lSerializer.Deserialize(lReader), BExDeSer_VariableContainer)
                Me.pVariables = New System.Collections.SortedList
                Me.pMessages = New BExMessages
                Me.CreateFromDeSer(cVariableContainer)
                ' An Abort or Error message in the reply makes the method return False and skips
                ' the display.
                If Me.pMessages.WorstMessageType = BExMessage.MessageType.Abort Or Me.pMessages.WorstMessageType = BExMessage.MessageType.Error Then
                    'If there is an error during VariableScreen open request
                    lRetVal = False
                End If
            End If
        End If

        If lRetVal Then
            If Me.SingleVariables.Count > 0 Then
                ' When every variable is personalized, ShowPersVariables is set. That flag also
                ' widens which variables VarsFrontendCheck and setVarsToParameter include.
                If Me.IsEveryVariablePersonalized Then
                    pApplication.Properties.ShowPersVariables = True
                End If
                If iDoNotShow = False Then
                    lRetVal = lDisplay.ShowVariableScreen(Me)
                    BExApplication.SendProcessDialogEndEvent()
                End If
            Else
                ' With no variables, nothing is displayed and the result is True. The end event is
                ' sent in this case even when iDoNotShow is True.
                lRetVal = True
                BExApplication.SendProcessDialogEndEvent()
            End If
        ElseIf iDoNotShow = False Then
            BExApplication.SendProcessDialogEndEvent()
        End If

        If (BExUtil.isActiveANA_SINGLEDPREFR_NEW AndAlso pApplication.Properties.SupportSingleDataProviderRefresh) Then
            Dim lParam As New BExParameter
            lParam.Add("CMD", "PROCESS_VARIABLES")
            lParam.Add("SUBCMD", "VARIABLE_SCREEN_CLOSE")
            lParam.Add("MELT_VARIABLES", MeltVariables)
            lParam.Add("WORKBOOK_NAME", Application.Name)
            ' The cancel flag set during the display is reported to the backend here.
            If VarScreenCancelledInRoundTrip Then
                lParam.Add("VARIABLE_SCREEN_CANCEL", "X")
            Else
                lParam.Add("VARIABLE_SCREEN_CANCEL", "")
            End If
            pApplication.BackendCall(lParam.ToString, lResultString, lResponseMessage, False)
            If Not iDataProviders Is Nothing AndAlso iDataProviders.Count > 0 Then
                For Each dataprovider As BExDataProvider In iDataProviders
                    ' Each data provider's container takes over this container's submitted,
                    ' possible and necessary state plus the application container's round-trip
                    ' flags. The application's cancel flag is then cleared, but only when data
                    ' providers were given.
                    dataprovider.VariableContainer.pSubmitted = Submitted
                    dataprovider.VariableContainer.pVarPossible = Possible
                    dataprovider.VariableContainer.pVarNecessary = Neccessary
                    dataprovider.VariableContainer.VarScreenProcessedInRoundTrip = pApplication.VariableContainer.VarScreenProcessedInRoundTrip
                    dataprovider.VariableContainer.VarScreenCancelledInRoundTrip = pApplication.VariableContainer.VarScreenCancelledInRoundTrip
                Next
                pApplication.VariableContainer.VarScreenCancelledInRoundTrip = False
            End If
        End If
        Return lRetVal
    End Function


    ''' <summary>
    ''' Sends VAR_SUBMIT with the current values unless iWithFrontendValues is False, and with
    ''' DO_SERIALIZATION "X" unless iDoVarScreenSerialisation is False. A returned container with
    ''' values replaces the variables and marks the server state as changed, while one without
    ''' values only supplies messages. The cancel flag is cleared after a call that did not throw.
    ''' </summary>
    Public Sub SubmitVariables(Optional ByVal iWithFrontendValues As Boolean = True, Optional ByVal iDoVarScreenSerialisation As Boolean = True)
        Dim Result As String = ""
        Dim lMessages(1) As Byte

        Dim cParameters = New BExParameter
        Dim lVarKeyArray As New System.Collections.ArrayList
        Dim lReader As XmlTextReader
        Dim xNodeList As XmlNodeList
        Dim lDocument As New XmlDocument
        Dim lSerializer As XmlSerializer
        Dim cVariableContainerAsXML As String
        Dim cVariableContainer As BExDeSer_VariableContainer
        Dim lVariableValueSerializer As BExVariables.VarValueSerializer = New BExVariables.VarValueSerializer
        Try
            cParameters.Add("CMD", "PROCESS_VARIABLES")
            cParameters.Add("SUBCMD", "VAR_SUBMIT")

            If iWithFrontendValues Then
                lVariableValueSerializer.setVarsToParameter(Me, cParameters)
            End If
            Dim sSerial As String = ""
            If iDoVarScreenSerialisation Then
                sSerial = "X"
            End If
            cParameters.Add("DO_SERIALIZATION", sSerial)
            cParameters.Add("WORKBOOK_NAME", Application.Name)
            cParameters.Add("MELT_VARIABLES", Me.MeltVariables)

            pApplication.BackendCall(cParameters.ToString, Result, lMessages, False)

            If Result <> "" Then
                lDocument.LoadXml(Result)
                xNodeList = lDocument.GetElementsByTagName("CONTAINER")
                If xNodeList.Count > 0 Then
                    cVariableContainerAsXML = xNodeList.Item(0).OuterXml
                    lReader = New XmlTextReader(cVariableContainerAsXML, XmlNodeType.Element, Nothing)
                    lSerializer = New Serialization.XmlSerializer(GetType(BExDeSer_VariableContainer))
                    cVariableContainer = CType(lSerializer.Deserialize(lReader), BExDeSer_VariableContainer)
                    pMessages = New BExMessages
                    If cVariableContainer.Values.Length > 0 Then
                        pVariables = New System.Collections.SortedList
                        CreateFromDeSer(cVariableContainer)
                        Application.SetServerStateChanged()
                    Else
                        If Not cVariableContainer.Messages Is Nothing Then
                            If cVariableContainer.Messages.Length > 0 Then
                                pMessages.CreateFromDeSer(cVariableContainer.Messages)
                            End If
                        End If
                    End If
                End If
            End If

            VarScreenCancelledInRoundTrip = False
        Catch ex As BExApplication.BExConnectionLostException
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the class from VARTYP: "1" becomes a member set variable when VPARSEL is "T" and a
    ''' characteristic value variable otherwise, "2" to "5" map to their own classes, and any other
    ''' code falls back to a characteristic value variable. The new object is filled, ranked and
    ''' added under the group key. SortedList.Add throws on an existing key, which CreateFromDeSer
    ''' avoids by checking first.
    ''' </summary>
    Private Function VariableFactory(ByRef iVarAndValues As VarSerDefAndValues, ByVal iRank As Integer) As BExVariable
        Dim lVariable As BExVariable

        Select Case iVarAndValues.nDef.VARTYP
            Case "1"
                If iVarAndValues.nDef.VPARSEL.Equals("T") Then
                    lVariable = New BExMemberSetVariable
                Else
                    lVariable = New BExCharacteristicValueVariable
                End If
            Case "2"
                lVariable = New BExHierarchyNodeVariable
            Case "3"
                lVariable = New BExTextVariable
            Case "4"
                lVariable = New BExFormulaVariable
            Case "5"
                lVariable = New BExHierarchyVariable
            Case Else
                lVariable = New BExCharacteristicValueVariable
        End Select
        lVariable.CreateInternal(iVarAndValues.nDef, iVarAndValues.nValues, iVarAndValues.nObjectValues)
        lVariable.SetRank(iRank)
        pVariables.Add(iVarAndValues.nKey, lVariable)
        Return lVariable
    End Function


    ''' <summary>
    ''' Checks each entered value's length, after trimming and removing one pair of surrounding
    ''' braces, against the variable's OutputLength, or against 30 for value sets. Each failure adds
    ''' an ErroneousVar to cErrVarList, and the result is False when any value failed. For example,
    ''' "{ABCD}" becomes "ABCD", whose length of 4 fails when OutputLength is 3.
    ''' </summary>
    Public Function VarFrontendCheck(ByRef iVariable As BExVariable, ByRef cErrVarList As System.Collections.ArrayList) As Boolean
        Dim jVariableValues As BExValue
        Dim VarValue As String = Nothing
        Dim VarValueHigh As String = Nothing
        Dim err As Boolean = False
        Dim cErroneousVar As BExVariables.ErroneousVar = New BExVariables.ErroneousVar
        For Each jVariableValues In iVariable.VariableValues
            VarValueHigh = Nothing
            VarValue = jVariableValues.GetValue().VarLowExt
            ' An empty low value ends the loop at once and returns the outcome of the values
            ' checked so far; later values are not examined.
            If VarValue Is Nothing Or VarValue = "" Then
                Return Not err
            Else
                ' Only a value that both starts with "{" and ends with "}" loses its braces, so
                ' "{AB" is checked as written.
                If VarValue.Substring(0, 1) = "{" And VarValue.Substring(VarValue.Length - 1) = "}" Then
                    VarValue = VarValue.Substring(1, VarValue.Length - 2)
                End If
            End If
            If Not (jVariableValues.GetValue().VarHighExt Is Nothing Or jVariableValues.GetValue().VarHighExt = "") Then
                VarValueHigh = jVariableValues.GetValue().VarHighExt
                If VarValueHigh.Substring(0, 1) = "{" And VarValueHigh.Substring(VarValueHigh.Length - 1) = "}" Then
                    VarValueHigh = VarValueHigh.Substring(1, VarValueHigh.Length - 2)
                End If
            End If

            If iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SingleValue Then

                If Trim(VarValue).Length > CInt(iVariable.OutputLength) Then
                    err = True
                    cErrVarList.Add(New BExVariables.ErroneousVar(VarValue.ToString, iVariable.Text))
                End If

            ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.ValueSet Then
                ' Value sets are measured against a fixed 30 characters, and the reported value is
                ' LowInt rather than the external text.
                If Trim(VarValue).Length > 30 Then
                    err = True
                    cErrVarList.Add(New BExVariables.ErroneousVar(jVariableValues.GetValue().LowInt.ToString, iVariable.Text))
                End If
            ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SelectOption Then
                If Trim(VarValue).Length > CInt(iVariable.OutputLength) Then
                    err = True
                    cErrVarList.Add(New BExVariables.ErroneousVar(VarValue.ToString, iVariable.Text))
                End If
                If Not (VarValueHigh Is Nothing Or VarValueHigh = "") Then
                    If Trim(VarValueHigh).Length > CInt(iVariable.OutputLength) Then
                        err = True
                        cErrVarList.Add(New BExVariables.ErroneousVar(VarValueHigh.ToString, iVariable.Text))
                    End If
                End If
            ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.MultipleValue Then
                If Trim(VarValue).Length > CInt(iVariable.OutputLength) Then
                    err = True
                    cErrVarList.Add(New BExVariables.ErroneousVar(VarValue.ToString, iVariable.Text))
                End If
            ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.Interval Then
                If Trim(VarValue).Length > CInt(iVariable.OutputLength) Then
                    err = True
                    cErrVarList.Add(New BExVariables.ErroneousVar(VarValue.ToString, iVariable.Text))
                End If
                If Not (VarValueHigh Is Nothing Or VarValueHigh = "") Then
                    If Trim(VarValueHigh).Length > CInt(iVariable.OutputLength) Then
                        err = True
                        cErrVarList.Add(New BExVariables.ErroneousVar(VarValueHigh.ToString, iVariable.Text))
                    End If
                End If
            End If
        Next
        Return Not err
    End Function

    ''' <summary>
    ''' Returns True at once when BExUtil.isActiveANA_SKIP_FEND_CHK is set. Otherwise it checks
    ''' every variable that is not personalized, or all of them when ShowPersVariables is set, and
    ''' returns False if any check failed. With iWithMessages, each failed value becomes an Error
    ''' message, placed either in the application's messages or in a fresh pMessages that replaces
    ''' this container's previous messages.
    ''' </summary>
    Public Function VarsFrontendCheck(Optional ByVal iWithMessages As Boolean = True) As Boolean
        Dim cVariable As BExVariable
        Dim lOverallError As Boolean = False
        Dim lErrorStatus As Boolean
        Dim ljErroneousVar As BExVariables.ErroneousVar = New BExVariables.ErroneousVar
        Dim cErrVarList As New System.Collections.ArrayList
        If BExUtil.isActiveANA_SKIP_FEND_CHK Then Return True
        For Each cVariable In Me
            If cVariable.Personalized = BExVariable.VariablePersonalization.NotPersonalized Or pApplication.Properties.ShowPersVariables Then
                lErrorStatus = VarFrontendCheck(cVariable, cErrVarList)
                If lErrorStatus = False Then
                    lOverallError = True
                End If
            End If
        Next

        If iWithMessages Then
            Dim zMessages As BExMessages
            ' With this switch on, messages go to the application's collection and pMessages is
            ' left as it was.
            If (BExUtil.isActive700_ANA_01_VAR_MESS) Then
                zMessages = pApplication.Messages
            Else
                pMessages = New BExMessages
                zMessages = pMessages
            End If
            For Each ljErroneousVar In cErrVarList
                zMessages.AddNetMessage(BExAPITexts.VarValueNotValid(ljErroneousVar.VariableValue, ljErroneousVar.VariableName),
                                                         BExMessage.MessageType.Error, "BExVariables : Check ", "XXX", "RSR_EXCEL_RUNTIME",
                                                         False, ljErroneousVar.VariableValue, ljErroneousVar.VariableName, "", "")
            Next
        End If

        Return Not lOverallError

    End Function

    ''' <summary>
    ''' Writes variable values into a BExParameter as numbered slots. pId is the slot index,
    ''' starting at 2 and rising by 2 per value; pIndex is the value's line number within its
    ''' variable, counted per variable name in pVarIdCol. The public entry points reset all three
    ''' before writing, so the slots restart at 2 for each request.
    ''' </summary>
    Private Class VarValueSerializer

        Private pVarIdCol As System.Collections.Hashtable
        Private pId As Integer
        Private pIndex As Integer

        Public Sub New()

        End Sub

        Private Sub _setVarToParameter(ByRef iVariable As BExVariable, ByRef cParameter As BExParameter)
            Dim lVarKey As String
            Dim lHandle As String = ""
            Dim cDeser_Value As BExValue
            For Each cDeser_Value In iVariable.VariableValues
                lVarKey = iVariable.Name
                ' For example, variable A with two values and variable B with one produce VAR_ID
                ' slots 2, 4 and 6 with VAR_LINES "1", "2" and "1".
                If Me.pVarIdCol.ContainsKey(lVarKey) Then
                    pIndex = CType(Me.pVarIdCol.Item(lVarKey), Integer)
                    pVarIdCol.Remove(lVarKey)
                    pIndex += 1
                    pVarIdCol.Add(lVarKey, pIndex)
                Else
                    pIndex = 1
                    pVarIdCol.Add(lVarKey, pIndex)
                End If

                lVarKey = iVariable.VarKey

                cParameter.Add("VAR_ID", pId, lVarKey)
                cParameter.Add("VAR_LINES", pId, pIndex.ToString)
                ' Under the manual hierarchy input switch, an edited variable is flagged as manual
                ' input: every edited variable when node resolution is also on, otherwise only
                ' hierarchy node variables.
                If BExUtil.isActiveANA_MAN_HIER_INPUT AndAlso iVariable.IsDirty Then
                    If BExUtil.isActiveANA_NODE_VAR_RESOLVE Then
                        cParameter.Add("MANUAL_INPUT", pId, "X")
                    Else
                        If iVariable.VarType = BExVariable.VariableType.HierarchyNode Then
                            cParameter.Add("MANUAL_INPUT", pId, "X")
                        End If
                    End If
                End If

                ' Replace removes every brace in the value, not only the outer pair, so "{A}{B}"
                ' is sent as "AB".
                If iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SingleValue Then
                    ' Braces are removed, so none is passed in the variable submit.
                    cParameter.Add("VAR_VALUE_EXT", pId, cDeser_Value.GetValue.VarLowExt.Replace("{", "").Replace("}", ""))

                    If cDeser_Value.GetValue.HighInt <> "" Then
                        cParameter.Add("VAR_NODE_IOBJNM", pId, cDeser_Value.GetValue.HighInt)
                    End If
                ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.ValueSet Then
                    If cDeser_Value.GetValue.VarLowExt IsNot Nothing Then
                        ' A value set whose low value is a single blank sends no value field at
                        ' all, although VAR_ID and VAR_LINES were already written for that slot. A
                        ' Nothing low value is sent as an empty string.
                        If Not cDeser_Value.GetValue.VarLowExt.Equals(" ") Then  'value set with blank case  ???
                            cParameter.Add("VAR_VALUE_EXT", pId, cDeser_Value.GetValue.VarLowExt.Replace("{", "").Replace("}", ""))
                        End If
                    Else
                        cParameter.Add("VAR_VALUE_EXT", pId, "")
                    End If
                ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SelectOption Then
                    ' Braces are removed, so none is passed in the variable submit.
                    cParameter.Add("VAR_VALUE_LOW_EXT", pId, cDeser_Value.GetValue.VarLowExt.Replace("{", "").Replace("}", ""))
                    ' A Nothing high value is passed to Add as it is; only a value that is present
                    ' has its braces removed.
                    If cDeser_Value.GetValue.VarHighExt Is Nothing Then
                        cParameter.Add("VAR_VALUE_HIGH_EXT", pId, cDeser_Value.GetValue.VarHighExt)
                    Else
                        cParameter.Add("VAR_VALUE_HIGH_EXT", pId, cDeser_Value.GetValue.VarHighExt.Replace("{", "").Replace("}", ""))
                    End If
                    cParameter.Add("VAR_OPERATOR", pId, cDeser_Value.GetValue.Operator)
                    cParameter.Add("VAR_SIGN", pId, cDeser_Value.GetValue.Sign)
                ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.MultipleValue Then
                    ' Braces are removed, so none is passed in the variable submit.
                    cParameter.Add("VAR_VALUE_EXT", pId, cDeser_Value.GetValue.VarLowExt.Replace("{", "").Replace("}", ""))
                    If cDeser_Value.GetValue.HighInt <> "" Then
                        cParameter.Add("VAR_NODE_IOBJNM", pId, cDeser_Value.GetValue.HighInt)
                    End If
                ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.Interval Then
                    ' Braces are removed, so none is passed in the variable submit.
                    cParameter.Add("VAR_VALUE_LOW_EXT", pId, cDeser_Value.GetValue.VarLowExt.Replace("{", "").Replace("}", ""))
                    If cDeser_Value.GetValue.VarHighExt Is Nothing Then
                        cParameter.Add("VAR_VALUE_HIGH_EXT", pId, cDeser_Value.GetValue.VarHighExt)
                    Else
                        cParameter.Add("VAR_VALUE_HIGH_EXT", pId, cDeser_Value.GetValue.VarHighExt.Replace("{", "").Replace("}", ""))
                    End If
                End If

                pId += 2
            Next
            ' When both switches are on, the resolve flag is added at index 0 after each processed
            ' variable, independent of the slot numbering.
            If BExUtil.isActiveANA_MAN_HIER_INPUT AndAlso BExUtil.isActiveANA_NODE_VAR_RESOLVE Then
                cParameter.Add("ANA_NODE_VAR_RESOLVE", 0, "X")

            End If
        End Sub

        ''' <summary>
        ''' Works like _setVarToParameter, but the value fields come from rows of iQueryVariable
        ''' whose VNAM equals the variable's Text. The variable's own value list still drives the
        ''' loop, so one slot is written per own value and every matching row writes into that same
        ''' slot. A variable with no own values sends nothing from the table.
        ''' </summary>
        Private Sub _setVarToParameterRRMXQuery(ByRef iVariable As BExVariable, ByRef cParameter As BExParameter, ByRef iQueryVariable As DataTable)
            Dim lVarKey As String
            Dim lHandle As String = ""
            Dim cDeser_Value As BExValue
            For Each cDeser_Value In iVariable.VariableValues
                lVarKey = iVariable.Name
                If Me.pVarIdCol.ContainsKey(lVarKey) Then
                    pIndex = CType(Me.pVarIdCol.Item(lVarKey), Integer)
                    pVarIdCol.Remove(lVarKey)
                    pIndex += 1
                    pVarIdCol.Add(lVarKey, pIndex)
                Else
                    pIndex = 1
                    pVarIdCol.Add(lVarKey, pIndex)
                End If

                lVarKey = iVariable.VarKey

                cParameter.Add("VAR_ID", pId, lVarKey)
                cParameter.Add("VAR_LINES", pId, pIndex.ToString)
                If BExUtil.isActiveANA_MAN_HIER_INPUT AndAlso iVariable.IsDirty Then
                    If BExUtil.isActiveANA_NODE_VAR_RESOLVE Then
                        cParameter.Add("MANUAL_INPUT", pId, "X")
                    Else
                        If iVariable.VarType = BExVariable.VariableType.HierarchyNode Then
                            cParameter.Add("MANUAL_INPUT", pId, "X")
                        End If
                    End If
                End If


                For Each values As DataRow In iQueryVariable.Rows
                    If iVariable.Text = CType(values("VNAM"), String) Then
                        If iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SingleValue Then
                            cParameter.Add("VAR_VALUE_EXT", pId, CType(values("LOW"), String))

                            If CType(values("HIGH"), String) <> "" Then
                                cParameter.Add("VAR_NODE_IOBJNM", pId, CType(values("HIGH"), String))
                            End If
                        ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.ValueSet Then
                            If CType(values("LOW_EXT"), String) <> "" Then
                                cParameter.Add("VAR_VALUE_EXT", pId, CType(values("LOW_EXT"), String))

                            Else
                                cParameter.Add("VAR_VALUE_EXT", pId, "")
                            End If
                        ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.SelectOption Then
                            cParameter.Add("VAR_VALUE_LOW_EXT", pId, CType(values("LOW_EXT"), String))

                            cParameter.Add("VAR_VALUE_HIGH_EXT", pId, CType(values("HIGH_EXT"), String))
                            cParameter.Add("VAR_OPERATOR", pId, CType(values("OPT"), String))
                            cParameter.Add("VAR_SIGN", pId, CType(values("SIGN"), String))
                        ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.MultipleValue Then
                            ' Multiple-value selections send the variable's own low value instead
                            ' of a table column, while the node object name still comes from the
                            ' row's HIGH column.
                            cParameter.Add("VAR_VALUE_EXT", pId, cDeser_Value.GetValue.VarLowExt)

                            If CType(values("HIGH"), String) <> "" Then
                                cParameter.Add("VAR_NODE_IOBJNM", pId, CType(values("HIGH"), String))
                            End If
                        ElseIf iVariable.ParameterSelection = BExVariable.VariableParameterSelection.Interval Then
                            cParameter.Add("VAR_VALUE_LOW_EXT", pId, CType(values("LOW_EXT"), String))

                            cParameter.Add("VAR_VALUE_HIGH_EXT", pId, CType(values("HIGH_EXT"), String))

                        End If
                    End If

                Next

                pId += 2
            Next
            If BExUtil.isActiveANA_MAN_HIER_INPUT AndAlso BExUtil.isActiveANA_NODE_VAR_RESOLVE Then
                cParameter.Add("ANA_NODE_VAR_RESOLVE", 0, "X")

            End If
        End Sub


        ''' <summary>
        ''' Serializes one variable with the numbering reset; single-variable requests such as
        ''' personalization use it.
        ''' </summary>
        Friend Sub setVarToParameter(ByRef iVariable As BExVariable, ByRef cParameter As BExParameter)
            Me.pVarIdCol = New System.Collections.Hashtable
            pId = 2
            pIndex = 1
            _setVarToParameter(iVariable, cParameter)
        End Sub
        ''' <summary>
        ''' Serializes the whole collection in key order with one continuous slot numbering,
        ''' skipping personalized variables unless ShowPersVariables is set.
        ''' </summary>
        Friend Sub setVarsToParameter(ByRef iVariables As BExVariables, ByRef cParameter As BExParameter)
            Me.pVarIdCol = New System.Collections.Hashtable
            pId = 2
            pIndex = 1
            Dim cVariable As BExVariable
            For Each cVariable In iVariables
                If cVariable.Personalized = BExVariable.VariablePersonalization.NotPersonalized Or iVariables.Application.Properties.ShowPersVariables Then
                    _setVarToParameter(cVariable, cParameter)
                End If
            Next
        End Sub


        ''' <summary>
        ''' Applies the same filter and numbering as setVarsToParameter, but takes the values from
        ''' the given DataTable.
        ''' </summary>
        Friend Sub setVarsToParameterRRMXQuery(ByRef iVariables As BExVariables, ByRef cParameter As BExParameter, ByRef iQueryVariable As DataTable)
            Me.pVarIdCol = New System.Collections.Hashtable
            pId = 2
            pIndex = 1
            Dim cVariable As BExVariable
            For Each cVariable In iVariables
                If cVariable.Personalized = BExVariable.VariablePersonalization.NotPersonalized Or iVariables.Application.Properties.ShowPersVariables Then
                    _setVarToParameterRRMXQuery(cVariable, cParameter, iQueryVariable)
                End If
            Next
        End Sub
    End Class
End Class
End Namespace
