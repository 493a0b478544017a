' The tests share the one connection of the process, so they run one after the other.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part for the tests: cultures, logon to the stand-in server (on its data file, or a
''' copy with some custom properties changed), data providers and the rendered grid.
''' </summary>
Friend Module TestHost

    ''' <summary>
    ''' The stand-in server's data file as shipped.
    ''' </summary>
    Function ServerData() As XDocument
        Using lStream As Stream = GetType(CommunicationFactory).Assembly.GetManifestResourceStream("ServerData.xml")
            Return XDocument.Load(lStream)
        End Using
    End Function

    ''' <summary>
    ''' Logs on and creates an application. Each "NAME=VALUE" sets a custom property of the server
    ''' in a copy of its data file.
    ''' </summary>
    Function Start(ParamArray iProperties As String()) As BExApplication
        BExApiSession.OriginalCultureInfo = CultureInfo.InvariantCulture
        BExApiSession.SpecialCultureInfo = CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim lFile As String = Nothing
        If iProperties.Length > 0 Then
            Dim lData As XDocument = ServerData()
            For Each lSetting As String In iProperties
                Dim lParts As String() = lSetting.Split("="c)
                Dim lProperty As XElement = lData.Root.Element("properties").Elements("property").FirstOrDefault(Function(p) p.Attribute("name").Value = lParts(0))
                If lProperty Is Nothing Then
                    lProperty = New XElement("property", New XAttribute("name", lParts(0)), New XAttribute("value", ""))
                    lData.Root.Element("properties").Add(lProperty)
                End If
                lProperty.Attribute("value").Value = lParts(1)
            Next
            lFile = Path.Combine(Path.GetTempPath(), "ServerData_" & String.Join("_", iProperties).Replace("=", "-") & ".xml")
            lData.Save(lFile)
        End If
        Environment.SetEnvironmentVariable("BackendDataFile", lFile)
        CommunicationFactory.LogOn("ANALYST", "secret")
        Return New BExApplication()
    End Function

    ''' <summary>
    ''' Sets a data provider on a query through Process, as a host does.
    ''' </summary>
    Function SetDataProvider(ByVal iApp As BExApplication, ByVal iName As String, ByVal iQuery As String) As BExDataProvider
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "SET_DATA_PROVIDER")
        lParameter.Add("DATA_PROVIDER", iName)
        lParameter.Add("QUERY", iQuery)
        lParameter.Add("INFOCUBE", "SALES")
        iApp.Process(lParameter)
        Return iApp.DataProviders(iName)
    End Function

    ''' <summary>
    ''' The grid's cells, row by row, joined with " | ".
    ''' </summary>
    Function GridLines(ByVal iDataProvider As BExDataProvider) As List(Of String)
        Dim lGrid As BExGrid = iDataProvider.Result.Grid
        Dim lLines As New List(Of String)
        For y As Integer = 0 To lGrid.Rows - 1
            Dim lCells As New List(Of String)
            For x As Integer = 0 To lGrid.Columns - 1
                lCells.Add(Convert.ToString(lGrid.Data(x, y), CultureInfo.InvariantCulture))
            Next
            lLines.Add(String.Join(" | ", lCells))
        Next
        Return lLines
    End Function

    ''' <summary>
    ''' The sum of a key figure over the fact rows of the data file that match the keys given as
    ''' "CHARACTERISTIC=KEY".
    ''' </summary>
    Function FactSum(ByVal iKeyFigure As String, ByVal ParamArray iKeys As String()) As Double
        Dim lProvider As XElement = ServerData().Root.Element("infoprovider")
        Dim lColumns As String() = lProvider.Attribute("columns").Value.Split(" "c)
        Dim lSum As Double = 0
        For Each lFact As XElement In lProvider.Elements("fact")
            Dim lValues As String() = lFact.Value.Split(" "c)
            Dim lMatch As Boolean = True
            For Each lKey As String In iKeys
                Dim lParts As String() = lKey.Split("="c)
                If lValues(Array.IndexOf(lColumns, lParts(0))) <> lParts(1) Then lMatch = False
            Next
            If lMatch Then lSum += Double.Parse(lValues(Array.IndexOf(lColumns, iKeyFigure)), CultureInfo.InvariantCulture)
        Next
        Return lSum
    End Function

End Module
