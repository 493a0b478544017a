''' <summary>
''' The result grid by each route the server's flags select, and reading its cells.
''' </summary>
Public Class ResultGridTests

    ''' <summary>
    ''' The three rows run the grid with both server flags off, with only ANA_USE_SIDGRID on, and
    ''' with both on; every run must produce the same lines and cell lookups.
    ''' </summary>
    <Theory>
    <InlineData("ANA_USE_SIDGRID=", "ANA_USE_SIDGRIDMASS=")>
    <InlineData("ANA_USE_SIDGRID=X", "ANA_USE_SIDGRIDMASS=")>
    <InlineData("ANA_USE_SIDGRID=X", "ANA_USE_SIDGRIDMASS=X")>
    Public Sub EachRouteFillsHeadersAndSums(ByVal iSidGrid As String, ByVal iMass As String)
        Dim lApp As BExApplication = Start(iSidGrid, iMass)
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        ' A second data provider on the planning query lets BExGetCellData be read by provider
        ' name; its "SUMME" revenue equals the 2025 fact sum, the year that query's static filter
        ' carries.
        SetDataProvider(lApp, "DP_2", "SALES_PLAN")
        lApp.Synchronize = True
        Dim lGrid As BExGrid = lDp.Result.Grid

        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025"), lApp.BExGetCellData("REVENUE", "SUMME", "DP_2"))
        ' GridLines gives one string per grid row: the header, then Germany, France and United
        ' States in this order, then the overall result. The sums come from FactSum without a year
        ' key, so the overview shows all years together.
        Assert.Equal(New String() {"Country | Revenue | Quantity", _
                                   String.Format("Germany | {0} | {1}", FactSum("0REVENUE", "0COUNTRY=DE"), FactSum("0QUANTITY", "0COUNTRY=DE")), _
                                   String.Format("France | {0} | {1}", FactSum("0REVENUE", "0COUNTRY=FR"), FactSum("0QUANTITY", "0COUNTRY=FR")), _
                                   String.Format("United States | {0} | {1}", FactSum("0REVENUE", "0COUNTRY=US"), FactSum("0QUANTITY", "0COUNTRY=US")), _
                                   String.Format("Overall Result | {0} | {1}", FactSum("0REVENUE"), FactSum("0QUANTITY"))}, GridLines(lDp))
        ' Points are (column, row). Column 1 of row 0 is the Revenue header, and CellValue returns
        ' the member key "REVENUE" there, not the text.
        Dim lHeader As New Drawing.Point(1, 0)
        Assert.Equal(BExGrid.BExCellType.StructureMember, lGrid.CellType(lHeader))
        Assert.Equal("REVENUE", lGrid.CellValue(lHeader))
        Assert.Equal("0COUNTRY", lGrid.CellDimension(New Drawing.Point(0, 1)).InfoObject)
        ' Column 1, row 2 is France's revenue value, so its cell is the request's REVENUE
        ' structure member.
        Assert.Equal(lDp.Request.Cells("REVENUE"), lGrid.Cell(New Drawing.Point(1, 2)))
        Assert.Equal(FactSum("0REVENUE", "0COUNTRY=FR"), lGrid.GetData(New String() {"REVENUE", "FR"}))
    End Sub

    <Fact>
    Public Sub CellsAreReadByMemberKeysOrTexts()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.Synchronize = True
        Dim lGrid As BExGrid = lDp.Result.Grid

        ' Texts ("Revenue", "France", "Bicycle") find the same cell as keys do, so GetData accepts
        ' either.
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025", "0COUNTRY=FR", "0PRODUCT=BIKE"), lGrid.GetData(New String() {"Revenue", "France", "Bicycle"}))
        Assert.Equal(FactSum("0QUANTITY", "0CALYEAR=2025", "0COUNTRY=US"), lDp.GetCellDataFromXY("QUANTITY", "US;SUMME"))
        ' Grid position (3, 1) maps to result column 2 and result row 1, so grid and result
        ' coordinates differ.
        Assert.Equal(2, lGrid.CellColumn(3, 1))
        Assert.Equal(1, lGrid.CellRow(3, 1))
        ' A key with no cell, a text with no match and an unknown data provider ("DP_9") each
        ' return their own marker string instead of a number.
        Assert.Equal("#NV", lGrid.GetData(New String() {"REVENUE", "DE", "SCOOTER"}))
        Assert.Equal("#NU", lGrid.GetData(New String() {"REVENUE", "DE", "Helmet"}))
        Assert.Equal("#NAME", lApp.BExGetCellData("REVENUE", "DE;BIKE", "DP_9"))
        Assert.Equal("Sales Planning", lDp.Result.TextElements.Cast(Of BExTextElement)().First(Function(t) t.ID = "REPTXTLG").Value)
        Assert.Equal("2025", lDp.Result.TextElements.GetStaticFilterText("0CALYEAR"))
        ' The format is found by the top-left corner of its range, at column 3 and row 2.
        Dim lFormat As BExFormat = lDp.Result.Formats.Cast(Of BExFormat)().First(Function(f) f.X1 = 3 AndAlso f.Y1 = 2)
        Assert.Equal("#,##0.00", lFormat.VBFormat)

        ' With the results above their values the cells are read past them.
        lDp.Request.Properties.SetResultPositionColumns(BExProperties.BExResultPositionColumns.Top)
        ' The result-position change reaches the grid only through FrontendUpdate, and the grid is
        ' then read again from lDp.Result rather than through the earlier lGrid reference.
        lApp.FrontendUpdate()
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025", "0COUNTRY=FR", "0PRODUCT=BIKE"), lDp.Result.Grid.GetData(New String() {"Revenue", "France", "Bicycle"}))
    End Sub

End Class
