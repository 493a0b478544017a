''' <summary>
''' This structure contains all currently known
''' options of the internals.
''' </summary>
Public Structure UserSettings
    Public TraceActive As Boolean
    Public DebugLevel As Integer
    Public MaximumHistoryEntries As Integer
    ''' <summary>
    ''' Array fields stay Nothing until assigned. Copying the structure shares these arrays rather
    ''' than duplicating them.
    ''' </summary>
    Public ToolBarDescription() As ToolbarDescription
    Public QueryDescription() As QueryDescription
    Public LogOnWithGuiAttached As Boolean
    Public DisplayMessagesAutomatically As Boolean
    Public LaunchLegacyVersion As Boolean
    Public CollectStatisticInformation As Boolean
    Public DisplaySystemNameInLocalHistory As Boolean
    ''' <summary>
    ''' IsNullable False matches the default for these value-type fields, so XmlSerializer writes
    ''' each one as a plain element.
    ''' </summary>
    <Xml.Serialization.XmlElement(IsNullable:=False)> Public AllowMultipleThreadProcessing As Boolean
    <Xml.Serialization.XmlElement(IsNullable:=False)> Public CancelPopupDelay As Integer
    <Xml.Serialization.XmlElement(IsNullable:=False)> Public DoNotAllowTheming As Boolean
    Public UseXLSFileFormat As Boolean
End Structure

Public Structure ToolbarDescription
    Public Left As Integer
    Public Top As Integer
    Public Rows As Integer
    Public Visibility As Boolean
    Public ToolbarName As String
    Public Position As Integer
End Structure

''' <summary>
''' A field missing from the XML deserializes as Nothing, or as InfoProvider for QueryType, since
''' that is the zero member.
''' </summary>
Public Structure QueryDescription
    Public QueryType As QueryType
    Public CompId As String
    Public InfoCube As String
    Public Text As String
    Public ViewName As String
    Public WorkbookId As String
    Public GenUniId As String
    Public SystemID As String
End Structure

''' <summary>
''' XmlSerializer writes these members by name, so renaming one stops stored settings from reading
''' back. The explicit numbers fix their integer values for any other conversion.
''' </summary>
Public Enum QueryType
    InfoProvider = 0
    Query = 1
    View = 2
    Workbook = 3
End Enum
