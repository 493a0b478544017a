' Holds process-wide state for the API classes and supplies their user-facing texts. BExApiSession
' is a set of Shared properties, each a plain get/set over one Shared field: the original culture,
' a special culture and the UI factory. Nothing here assigns them, so they stay Nothing until host
' code sets them, and every reader in the process sees the last value written. BExAPITexts is a
' holder of Shared read-only properties. Each one calls BExTextPool.BWTextReport with a text
' report name, a text key, literal English wording and any values to insert. No text is cached, so
' each property read makes a fresh call.
Imports com.sap.bi.et.Communication

''' <summary>
''' all objects from Namespace BExApi are Interfaced to BExAnalyzer
''' they access it over this Class
''' </summary>
''' <remarks>
''' with a Workbook based on Excel Mobile we run intto situations, in which
''' the Default Thread is NOT enter able by events (hitting event, timer)
''' Therefore we support other Threads to hook into the DefaultThread Globally
''' first Impl. is that the Culture is set to OriginalCulture
''' </remarks>
Public Class BExApiSession
    ''' <summary>
    ''' Shared by every instance and thread and reached only through OriginalCultureInfo. There is
    ''' no locking, so concurrent setters race and the last write wins.
    ''' </summary>
    Private Shared psOriginalCultureInfo As Globalization.CultureInfo
    ''' <summary>
    ''' Backing field for SpecialCultureInfo; it is Nothing until some caller assigns it.
    ''' </summary>
    Private Shared psSpecialCultureInfo As Globalization.CultureInfo
    ''' <summary>
    ''' Backing field for UiFactory; it is Nothing until assigned, so code that shows texts through
    ''' it depends on the host having set it first.
    ''' </summary>
    Private Shared psUiFactory As IBExUiFactory

    ''' <summary>
    ''' Plain accessor with no validation: assigning Nothing is accepted and clears the stored
    ''' culture for every caller.
    ''' </summary>
    Public Shared Property OriginalCultureInfo() As Globalization.CultureInfo
        Get
            Return psOriginalCultureInfo
        End Get
        Set(ByVal Value As Globalization.CultureInfo)
            psOriginalCultureInfo = Value
        End Set
    End Property

    'special culture info for SAP conversion exits
    Public Shared Property SpecialCultureInfo() As Globalization.CultureInfo
        Get
            Return psSpecialCultureInfo
        End Get
        Set(ByVal Value As Globalization.CultureInfo)
            psSpecialCultureInfo = Value
        End Set
    End Property

    ' UI-Factory to be used when a text must be shown
    Public Shared Property UiFactory() As IBExUiFactory
        Get
            Return psUiFactory
        End Get
        Set(ByVal Value As IBExUiFactory)
            ' Only the reference held here is replaced; factory references that callers read
            ' earlier are left as they are.
            psUiFactory = Value
        End Set
    End Property

End Class

''' <summary>
''' class to fill text to the main fulle lbl
''' </summary>
Friend Class BExAPITexts

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, and every member is Shared,
    ''' so it is only used as BExAPITexts.Name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each property passes three things to BExTextPool.BWTextReport and returns that call's result
    ''' unchanged: the report name, the key inside that report and the English wording. Keys are
    ''' strings rather than numbers and may contain letters, as WorkbookCorrupted and
    ''' OfflineModeFailedClientOutOfMemory show.
    ''' </summary>
    Friend Shared ReadOnly Property CannotInvokeValueHelpForThisCharacteristic() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "156", "Cannot Invoke Value Help For This Characteristic")
        End Get
    End Property
    Friend Shared ReadOnly Property Advanced() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "900", "Advanced")
        End Get
    End Property

    ''' <summary>
    ''' The square brackets are required because Default is a reserved word in Visual Basic.
    ''' </summary>
    Friend Shared ReadOnly Property [Default]() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "315", "Default text")
        End Get
    End Property

    Friend Shared ReadOnly Property Hierarchy() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "254", "Hierarchy")
        End Get
    End Property

    Friend Shared ReadOnly Property Key() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "310", "Key")
        End Get
    End Property

    Friend Shared ReadOnly Property KeyAndText() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "311", "Key and text")
        End Get
    End Property

    Friend Shared ReadOnly Property LongText() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "253", "Long text")
        End Get
    End Property

    Friend Shared ReadOnly Property MiddleText() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "252", "Middle text")
        End Get
    End Property

    Friend Shared ReadOnly Property None() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "314", "None")
        End Get
    End Property

    Friend Shared ReadOnly Property OpenException() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "219", "Open exception")
        End Get
    End Property

    Friend Shared ReadOnly Property OpenQuery() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "328", "Open query")
        End Get
    End Property

    Friend Shared ReadOnly Property OpenView() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "221", "Open view")
        End Get
    End Property

    Friend Shared ReadOnly Property OpenWorkbook() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "329", "Open Workbook")
        End Get
    End Property

    Friend Shared ReadOnly Property PleaseRefreshBeforeNavigating() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "327", "Please refresh before navigating")
        End Get
    End Property

    Friend Shared ReadOnly Property SaveWorkbook() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "330", "Save workbook")
        End Get
    End Property

    Friend Shared ReadOnly Property Selection() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "316", "Selection")
        End Get
    End Property

    Friend Shared ReadOnly Property Simple() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "901", "Simple")
        End Get
    End Property

    Friend Shared ReadOnly Property ShortText() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "251", "Short text")
        End Get
    End Property

    Friend Shared ReadOnly Property Text() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "312", "Text")
        End Get
    End Property

    Friend Shared ReadOnly Property TextAndKey() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "313", "Text and Key")
        End Get
    End Property

    Friend Shared ReadOnly Property TheBackendCutTheConnection() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "326", "The backend cut the connection")
        End Get
    End Property


    Friend Shared ReadOnly Property BusinessExplorer() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "687", "Business Explorer")
        End Get
    End Property

    ''' <summary>
    ''' This sentence and the two that follow are separate properties, so a caller that wants one
    ''' combined message has to join them itself.
    ''' </summary>
    Friend Shared ReadOnly Property ACriticalProgramErrorOccured() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "706", "A critical program error occured.")
        End Get
    End Property

    Friend Shared ReadOnly Property TheProgramHasToClose() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "707", "The program has to close.")
        End Get
    End Property

    Friend Shared ReadOnly Property PleaseReferToTheTraceForFurtherInformation() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "708", "Please refer to the trace for further information")
        End Get
    End Property


    ''' <summary>
    ''' This text takes a parameter. The provider name is concatenated into the English wording and
    ''' is also passed as an extra argument, so the call receives the name twice.
    ''' </summary>
    Friend Shared ReadOnly Property DataProviderNotOnline(ByVal iDataProviderName As String) As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "708", "The DataProvider " + iDataProviderName + " is not online.", iDataProviderName)
        End Get
    End Property

    Friend Shared ReadOnly Property Keyfigure() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "793", "Keyfigure")
        End Get
    End Property

    Friend Shared ReadOnly Property TransferPlanValuesToBuffer() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "853", "Do you want the Plan Values be Transferred To the Server?")
        End Get
    End Property
    Friend Shared ReadOnly Property NoHierarchy() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "902", "(no Hierarchy)")
        End Get
    End Property

    Friend Shared ReadOnly Property ClientOutOfMemory() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "903", "Client out of Memory")
        End Get
    End Property

    Friend Shared ReadOnly Property jSharpNotInstalledButWorkbookIsCompressed() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "962", "Workbook could not be loaded, since it was compressed.")
        End Get
    End Property


    Friend Shared ReadOnly Property WorkbookCorrupted() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "A02", "Workbook is corrupted.")
        End Get
    End Property

    Friend Shared ReadOnly Property OfflineModeFailedClientOutOfMemory() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "B05", "Offline mode failed, client out of memory")
        End Get
    End Property


    ''' <summary>
    ''' Reads from the RSR_BEXANALYZER_TEXT_DE report rather than RSR_BEXANALYZER_TEXT. The two
    ''' extra arguments follow the order in which they appear in the English wording: value first,
    ''' variable second.
    ''' </summary>
    Friend Shared ReadOnly Property VarValueNotValid(ByVal iVarValue As String, ByVal iVar As String) As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT_DE", "001", "Value " + iVarValue + " for variable " + iVar + " is not valid", iVarValue, iVar)
        End Get
    End Property

    Friend Shared ReadOnly Property ThereAreNoVariables() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT_DE", "002", "There is no variable in the workbook, which allows user input")
        End Get
    End Property
    ''' <summary>
    ''' Constant, Variable and Filter supply the type word that BExTextElement.DisplayString puts in
    ''' parentheses after a caption, for example "Region (Filter/Key)".
    ''' </summary>
    Friend Shared ReadOnly Property [Constant]() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT_DE", "005", "Constant")
        End Get
    End Property
    Friend Shared ReadOnly Property [Variable]() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT_DE", "006", "Variable")
        End Get
    End Property
    Friend Shared ReadOnly Property Filter() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT_DE", "007", "Filter")
        End Get
    End Property

    ''' <summary>
    ''' Uses the RSR_BEXANALYZER_TEXT report again, unlike the properties just above it.
    ''' </summary>
    Friend Shared ReadOnly Property MessagePlanValuesNotTransferred() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "850", "There are plan values in Excel which have not yet been transferred")
        End Get
    End Property

End Class
