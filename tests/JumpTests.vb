''' <summary>
''' Jumps to receivers, links to documents, cell comments, query views and message long texts.
''' </summary>
Public Class JumpTests

    ''' <summary>
    ''' A host that records the jumps the library hands it.
    ''' </summary>
    Private Class JumpHost
        Inherits BExApplication

        ''' <summary>
        ''' Each jump the library hands to this host is appended in arrival order, so index 0 is the
        ''' first jump and index 1 the second, as the assertions below read them.
        ''' </summary>
        Public Jumps As New List(Of KeyValuePair(Of BExReciever.BExType, BExDeSer_RriContext))

        ''' <summary>
        ''' Overriding Jump keeps the receiver's type and context for inspection, and nothing is
        ''' opened; both the receiver list's Jump and the RRI command of Process arrive here.
        ''' </summary>
        Public Overrides Sub Jump(ByVal iRecieverType As BExReciever.BExType, ByVal iReciverContext As BExDeSer_RriContext)
            Jumps.Add(New KeyValuePair(Of BExReciever.BExType, BExDeSer_RriContext)(iRecieverType, iReciverContext))
        End Sub
    End Class

    ''' <summary>
    ''' The result row (Y) and column (X) of the data cell whose row and column headers show
    ''' the texts.
    ''' </summary>
    Private Shared Function ResultCell(ByVal iDataProvider As BExDataProvider, ByVal iRowText As String, ByVal iColumnText As String) As Point
        ' Row 0 of the grid holds the column headers and column 0 the row headers, so the header
        ' scan starts at those edges.
        Dim lGrid As BExGrid = iDataProvider.Result.Grid
        ' First throws InvalidOperationException when no header cell shows the text, so a
        ' misspelled caption fails the test here rather than later.
        Dim lX As Integer = Enumerable.Range(0, lGrid.Columns).First(Function(x) CStr(lGrid.Data(x, 0)) = iColumnText)
        Dim lY As Integer = Enumerable.Range(0, lGrid.Rows).First(Function(y) CStr(lGrid.Data(0, y)) = iRowText)
        ' CellColumn and CellRow map the grid position to the result cell's coordinates; X is the
        ' column and Y the row, which callers pass to the library as row then column.
        Return New Point(lGrid.CellColumn(lX, lY), lGrid.CellRow(lX, lY))
    End Function

    Private Shared Function WebAddress() As String
        ' Every expected link is built on this url attribute of the server data's web element.
        Return ServerData().Root.Element("web").Attribute("url").Value
    End Function

    <Fact>
    Public Sub JumpFromDataCellOpensReceiverFilteredOnTheCellsValues()
        Start()
        Dim lApp As New JumpHost()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lCell As Point = ResultCell(lDp, "Germany", "Revenue")

        ' Only a query with dynamic receivers offers a jump target; SALES_PLAN is the first
        ' receiver listed.
        Assert.True(lDp.Request.State.HasDynamicRecievers)
        Assert.Equal("SALES_PLAN", lDp.Request.RecieverList(0).Name)
        ' Row comes before column here, so lCell.Y goes first; the empty string is passed
        ' unchanged to Jump below.
        Dim lReceivers As BExRecieverList = BExRecieverList.CreateFromContext(lDp.Request, lCell.Y, lCell.X, "")
        Assert.Equal(1, lReceivers.Count)
        Assert.Equal(BExReciever.BExType.Query, lReceivers(0).Type)
        ' The receiver hands the jump to the host's Jump override, so exactly one entry is
        ' expected next.
        lReceivers(0).Jump(lCell.Y, lCell.X, "")

        Dim lJump As KeyValuePair(Of BExReciever.BExType, BExDeSer_RriContext) = Assert.Single(lApp.Jumps)
        Assert.Equal(BExReciever.BExType.Query, lJump.Key)
        Dim lContext As BExDeSer_RriContext = lJump.Value
        Assert.Equal("SALES_PLAN", lContext.COMPID)
        Assert.Equal("SALES", lContext.INFOCUBE)
        Assert.Equal("8BBS_ID", lContext.PARAM_NAME)
        ' PARAM_VALUE closes the URL, so the value sent as the 8BBS_ID parameter is the same one
        ' the receiver is later opened with.
        Assert.Equal(WebAddress() & "/jump?QUERY=SALES_PLAN&8BBS_ID=" & lContext.PARAM_VALUE, lContext.URL)

        ' The host opens the receiver in a new workbook with the jump's parameter.
        Dim lTarget As New BExApplication()
        ' The receiver is opened under the query name from the jump context, then given the
        ' context's cube, parameter and GENUNIID before the refresh.
        Dim lTargetDp As BExDataProvider = SetDataProvider(lTarget, "DP_1", lContext.COMPID)
        lTargetDp.AssignQuery(lContext.COMPID, lContext.INFOCUBE, lContext.PARAM_VALUE, lContext.GENUNIID)
        lTarget.Refresh(False, True)

        ' The jumped-from cell was Germany's revenue, so the receiver must sum only Germany; the
        ' 2025 term matches the year the SALES_PLAN lines use in the other tests.
        Assert.Equal(FactSum("0REVENUE", "0COUNTRY=DE", "0CALYEAR=2025"), lTarget.BExGetCellData("REVENUE", "SUMME", "DP_1"))
        ' No line for the other two countries proves the parameter filtered the receiver rather
        ' than merely being carried along.
        Assert.DoesNotContain(GridLines(lTargetDp), Function(l) l.Contains("France") OrElse l.Contains("United States"))

        ' As a command of the data provider the jump comes back as a link.
        Dim lParameter As New BExParameter
        ' The same cell sent as an RRI command through Process, with the coordinates as strings,
        ' is the other route to a jump.
        lParameter.Add("CMD", "RRI")
        lParameter.Add("DATA_PROVIDER", "DP_1")
        lParameter.Add("WORKBOOK_NAME", lApp.Name)
        lParameter.Add("DATA_ROW", lCell.Y.ToString())
        lParameter.Add("DATA_COLUMN", lCell.X.ToString())
        lApp.Process(lParameter)
        ' This route records a second entry, of type URL rather than Query.
        Assert.Equal(BExReciever.BExType.URL, lApp.Jumps(1).Key)
        ' Only the prefix is compared, since the parameter value at the end is generated by the
        ' jump.
        Assert.StartsWith(WebAddress() & "/jump?QUERY=SALES_PLAN&8BBS_ID=", lApp.Jumps(1).Value.URL)
    End Sub

    <Fact>
    Public Sub JumpFromCellWithoutReceiverReachesNoHostAndWarns()
        Start()
        Dim lApp As New JumpHost()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.Synchronize = True
        Dim lCell As Point = ResultCell(lDp, "Germany", "Revenue")

        ' SALES_PLAN has no dynamic receivers, so the context yields an empty receiver list.
        Assert.False(lDp.Request.State.HasDynamicRecievers)
        Assert.Equal(0, BExRecieverList.CreateFromContext(lDp.Request, lCell.Y, lCell.X, "").Count)
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "RRI")
        lParameter.Add("DATA_PROVIDER", "DP_1")
        lParameter.Add("WORKBOOK_NAME", lApp.Name)
        lParameter.Add("DATA_ROW", lCell.Y.ToString())
        lParameter.Add("DATA_COLUMN", lCell.X.ToString())
        ' With no receiver for the cell, the command must end in one warning and no call to the
        ' host's Jump.
        lApp.Process(lParameter)

        Assert.Empty(lApp.Jumps)
        Dim lMessage As BExMessage = Assert.Single(lApp.Messages.Cast(Of BExMessage)())
        Assert.Equal(BExMessage.MessageType.Warning, lMessage.MsgTy)
        Assert.Equal("No receiver for this cell", lMessage.Text)
    End Sub

    <Fact>
    Public Sub DocumentLinksOfQueryCharacteristicValueAndCell()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lCountry As BExDimension = lDp.Request.Dimensions("0COUNTRY")
        Dim lCell As Point = ResultCell(lDp, "United States", "Revenue")
        ' A transaction link names the cube, the cell's characteristic value and its key figure;
        ' the cell chosen is the United States' revenue.
        Dim lCellLink As String = WebAddress() & "/documents?DOCTYPE=TRAN&INFOCUBE=SALES&0COUNTRY=US&KEYFIGURES=REVENUE"

        Assert.Equal(WebAddress() & "/documents?DOCTYPE=META&TLOGO=ELEM&OBJNM=SALES_OVERVIEW", lDp.DocumentationIntegrationURLMeta)
        Assert.Equal(WebAddress() & "/documents?DOCTYPE=META&TLOGO=IOBJ&OBJNM=0COUNTRY", lCountry.DocumentationIntegrationURLMeta())
        Assert.Equal(WebAddress() & "/documents?DOCTYPE=MSD&OBJNM=0COUNTRY&CHAVL=DE", lCountry.DocumentationIntegrationURLMSD("DE"))
        ' For the key figure structure the member REVENUE resolves to the metadata link of the
        ' object 0REVENUE, not to a master data link.
        Assert.Equal(WebAddress() & "/documents?DOCTYPE=META&TLOGO=IOBJ&OBJNM=0REVENUE", lDp.Request.Dimensions("KEYFIGURES").DocumentationIntegrationURLMSD("REVENUE"))
        Assert.Equal(lCellLink, lDp.Request.DocumentationIntegrationURLTran(lCell.Y, lCell.X))

        ' With the server's own browser the cell is looked up in the data provider itself.
        lApp = Start("ANA_USE_ABAP_BROWSER=X")
        lDp = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Assert.Equal(lCellLink, lDp.Request.DocumentationIntegrationURLTran(lCell.Y, lCell.X))
        ' The lookup through the data provider must produce the same link without raising any
        ' message.
        Assert.Equal(0, lApp.Messages.Count)
    End Sub

    <Fact>
    Public Sub CellCommentsAreTheDocumentsOnTheResultsCells()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' GetCellComments returns XML with one child element per comment; Single asserts exactly
        ' one comment exists.
        Dim lComment As XElement = Assert.Single(XElement.Parse(lDp.GetCellComments()).Elements())
        Dim lCell As Point = ResultCell(lDp, "United States", "Revenue")
        Assert.Equal(lCell.Y.ToString(), lComment.Element("ROW").Value)
        Assert.Equal(lCell.X.ToString(), lComment.Element("COLUMN").Value)
        ' The comment text is that of the server data's document named DOC_US_REVENUE, tying it to
        ' the United States revenue cell.
        Assert.Equal(ServerData().Root.Elements("document").First(Function(d) d.Attribute("name").Value = "DOC_US_REVENUE").Attribute("text").Value, _
                     lComment.Element("TEXT").Value)
    End Sub

    <Fact>
    Public Sub ViewSavedListedAndOpenedAgain()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        lDp.SaveView("VIEW_COUNTRIES", "Countries", True, False)
        ' Saving the same key a second time with other arguments ends in an error and leaves the
        ' first text in place, as the next assertions check.
        lDp.SaveView("VIEW_COUNTRIES", "Other text", False, False)
        Assert.Equal(BExMessage.MessageType.Error, lApp.Messages.WorstMessageType)
        ' The first column of the query views table holds QueryView objects, not plain strings.
        Dim lViews As List(Of BExRequest.QueryView) = lDp.Request.GetQueryViews().Rows.Cast(Of Data.DataRow)().Select(Function(r) CType(r(0), BExRequest.QueryView)).ToList()
        Assert.Equal("Countries", lViews.Single(Function(v) v.Key = "VIEW_COUNTRIES").Text)

        Dim lOther As BExDataProvider = SetDataProvider(lApp, "DP_2", "SALES_PLAN")
        ' Assigning the view to DP_2 replaces its SALES_PLAN query with the view's query once
        ' FrontendUpdate sends it.
        lOther.AssignView("VIEW_COUNTRIES")
        lApp.FrontendUpdate()
        Assert.Equal("VIEW_COUNTRIES", lOther.View)
        Assert.Equal("SALES_OVERVIEW", lOther.Request.Properties.Query)
        ' An identical grid shows that the view restored DP_1's navigation as well as its query.
        Assert.Equal(GridLines(lDp), GridLines(lOther))
    End Sub

    <Fact>
    Public Sub MessageLongTextHasTheMessagesValues()
        Dim lApp As BExApplication = Start()
        SetDataProvider(lApp, "DP_1", "NO_SUCH_QUERY")

        ' The unknown query raises message number 001; First picks it among any other messages.
        Dim lMessage As BExMessage = lApp.Messages.Cast(Of BExMessage)().First(Function(m) m.TextNR = "001")
        ' The long text contains the query name from the message's values.
        Assert.Equal("The query NO_SUCH_QUERY is not known on this server. Check the technical name.", lMessage.GetLongText())

        ' A collection the host builds from the messages of a call has no application.
        Dim lTable As New Communication.RSR_XLS_RFC.BICS_PROV_T_MESSAGE
        ' Msgv1 is set to a different query name, so the long text below must show that value
        ' rather than the one from the original message.
        lTable.Add(New Communication.RSR_XLS_RFC.BICS_PROV_MESSAGE With {.Msgid = lMessage.Arbgb, .Msgno = "001", .Msgty = "E", .Text = lMessage.Text, .Msgv1 = "SALES_PLAN"})
        Dim lHostMessage As BExMessage = New BExMessages(lTable).Cast(Of BExMessage)().Single()
        Assert.Equal("The query SALES_PLAN is not known on this server. Check the technical name.", lHostMessage.GetLongText())
    End Sub

End Class
