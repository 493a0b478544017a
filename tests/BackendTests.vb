''' <summary>
''' Sessions and data providers on the stand-in back-end server.
''' </summary>
Public Class BackendTests

    <Fact>
    Public Sub DataProviderOnQueryShowsItsDimensionsPropertiesAndResult()
        ' The data provider is set while Synchronize is still off, and no FrontendUpdate follows;
        ' the assertions below expect that switching Synchronize on is enough to bring it online
        ' with its request, dimensions, members and result.
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        Assert.True(lDp.Online)
        Assert.Equal("SALES_OVERVIEW", lDp.Request.Properties.Query)
        Assert.Equal("Sales Overview", lDp.Request.Properties.QueryDescription)
        Assert.Equal(BExDimension.BExAxis.Rows, lDp.Request.Dimensions("0COUNTRY").Axis)
        Assert.Equal(BExDimension.BExAxis.Columns, lDp.Request.Dimensions("KEYFIGURES").Axis)
        Assert.Equal(BExDimension.BExAxis.Slicer, lDp.Request.Dimensions("0CALYEAR").Axis)
        Assert.Equal("Revenue", lDp.Request.Dimensions("KEYFIGURES").Members("REVENUE").Text)
        ' The cell for REVENUE on the SUMME row is expected to equal FactSum over 0REVENUE with no
        ' filter, that is, the overall result across all countries.
        Assert.Equal(FactSum("0REVENUE"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_1"))
        ' A successful load is expected to leave the message collection empty, unlike the
        ' unknown-query case below.
        Assert.Equal(0, lApp.Messages.Count)
    End Sub

    <Fact>
    Public Sub InfoProviderAssignedCopiedAndDeleted()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        lDp.AssignInfoProvider("SALES")
        Dim lCopy As BExDataProvider = lDp.CreateCopy("DP_2")
        lApp.FrontendUpdate()

        ' The copy is expected to take the next position after its source, so positions run 0 and
        ' 1 in creation order.
        Assert.Equal({0, 1}, {lDp.Position, lCopy.Position})
        Assert.Equal(BExDimension.BExAxis.Rows, lCopy.Request.Dimensions("0CALYEAR").Axis)
        ' The second argument to GetCellDataFromXY is the row caption, so "2024" addresses the
        ' year row of the copy.
        Assert.Equal(FactSum("0QUANTITY", "0CALYEAR=2024"), lCopy.GetCellDataFromXY("0QUANTITY", "2024"))
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "REMOVE_DATA_PROVIDER")
        lParameter.Add("DATA_PROVIDER", "DP_2")
        ' Removal by the REMOVE_DATA_PROVIDER command is expected to make the name lookup give
        ' Nothing rather than throw, and to leave only DP_1.
        lApp.Process(lParameter)
        Assert.Null(lApp.DataProviders("DP_2"))
        Assert.Equal(1, lApp.DataProviders.Count)
        ' Set again on its name, the data provider is replaced; deleted, it leaves the collection.
        lDp = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.FrontendUpdate()
        Assert.Equal("Sales Planning", lDp.Request.Properties.QueryDescription)
        lDp.Delete()
        Assert.Equal(0, lApp.DataProviders.Count)
    End Sub

    <Fact>
    Public Sub UnknownQueryComesBackAsErrorMessage()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "NO_SUCH_QUERY")
        lApp.Synchronize = True

        Assert.False(lDp.Online)
        ' A query the server does not know leaves the data provider offline and raises no
        ' exception; the failure shows only as an Error message that names the query.
        Assert.Equal(BExMessage.MessageType.Error, lApp.Messages.WorstMessageType)
        Assert.Contains(lApp.Messages.Cast(Of BExMessage)(), Function(m) m.Text.Contains("NO_SUCH_QUERY"))
        ' It keeps its position on the server too: the next data provider comes after it.
        Dim lNext As BExDataProvider = SetDataProvider(lApp, "DP_2", "SALES_OVERVIEW")
        lApp.FrontendUpdate()
        Assert.True(lNext.Online)
        Assert.Equal(1, lNext.Position)
    End Sub

    <Fact>
    Public Sub FailedCallLosesTheConnectionAndTakesDataProvidersOffline()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' The server ends the session; the next call fails as on a real connection.
        CommunicationFactory.SAPConnection.Server.Close()

        ' Refresh is expected to throw BExConnectionLostException, and afterwards the connection,
        ' the data provider and Synchronize are all expected to be off.
        Assert.Throws(Of BExApplication.BExConnectionLostException)(Sub() lApp.Refresh())
        Assert.False(CommunicationFactory.Connected)
        Assert.False(lDp.Online)
        Assert.False(lApp.Synchronize)
    End Sub

End Class
