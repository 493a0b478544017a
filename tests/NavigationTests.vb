''' <summary>
''' Navigation, filters, query properties and currency translation through the library, as the
''' stand-in server applies them to the next template and result.
''' </summary>
Public Class NavigationTests

    Private Shared Function Line(ByVal iText As String, ByVal ParamArray iKeys As String()) As String
        ' Gives the expected grid line: header text, then revenue and quantity summed over the
        ' facts matching all keys, joined by " | " as GridLines joins cells; without keys it sums
        ' everything, e.g. Line("Germany", "0COUNTRY=DE") is "Germany | revenue of DE | quantity
        ' of DE".
        Return String.Format("{0} | {1} | {2}", iText, FactSum("0REVENUE", iKeys), FactSum("0QUANTITY", iKeys))
    End Function

    <Fact>
    Public Sub DrillingMovesDimensionsAndOpensHierarchyNodes()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        ' Each template gives the data provider a new request.
        Dim lDims As Func(Of String, BExDimension) = Function(n) lDp.Request.Dimensions(n)

        ' Without a reference dimension the expansion takes the position after the country, which
        ' is already on the rows.
        lDims("0CALYEAR").Expand(BExDimension.BExAxis.Rows)
        ' Naming 0COUNTRY puts the product directly after the country, which moves the year from
        ' position 2 to 3, hence 1, 2, 3.
        lDims("0PRODUCT").Expand(BExDimension.BExAxis.Rows, "0COUNTRY")
        lApp.FrontendUpdate()
        Assert.Equal(New Integer() {1, 2, 3}, New Integer() {lDims("0COUNTRY").Posit, lDims("0PRODUCT").Posit, lDims("0CALYEAR").Posit})
        lDims("0PRODUCT").Collapse()
        ' Position 1 puts the year ahead of the country, so the first data line reads "2024 |
        ' Germany".
        lDims("0CALYEAR").SetNavigationState(BExDimension.BExAxis.Rows, 1)
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExAxis.Slicer, lDims("0PRODUCT").Axis)
        Assert.Equal(1, lDims("0CALYEAR").Posit)
        Assert.Equal(Line("2024 | Germany", "0CALYEAR=2024", "0COUNTRY=DE"), GridLines(lDp)(1))

        lDims("0CALYEAR").Collapse()
        lDims("0COUNTRY").SetHierarchyState(True)
        lApp.FrontendUpdate()
        Assert.True(lDims("0COUNTRY").HierarchyActive)
        ' With the hierarchy active the first data lines are the nodes World, Europe and America
        ' instead of the countries.
        Assert.Equal({"World", "Europe", "America"}, GridLines(lDp).Skip(1).Take(3).Select(Function(l) l.Split("|"c)(0).Trim()))
        ' Drilling to level 3 opens every node; SetDrillState then closes AMERICA, so only Europe
        ' shows its leaves.
        lDims("0COUNTRY").DrillToLevel("3")
        lApp.FrontendUpdate()
        lDims("0COUNTRY").SetDrillState("AMERICA", "")
        lApp.FrontendUpdate()
        ' Europe is expected to show the sum of its two open leaves, Germany and France.
        Dim lEurope As String = String.Format("Europe | {0} | {1}", FactSum("0REVENUE", "0COUNTRY=DE") + FactSum("0REVENUE", "0COUNTRY=FR"), _
                                              FactSum("0QUANTITY", "0COUNTRY=DE") + FactSum("0QUANTITY", "0COUNTRY=FR"))
        ' World and Overall Result both sum all facts; America, being closed, shows only the
        ' United States.
        Assert.Equal(New String() {"Country | Revenue | Quantity", Line("World"), lEurope, Line("Germany", "0COUNTRY=DE"), Line("France", "0COUNTRY=FR"), _
                                   Line("America", "0COUNTRY=US"), Line("Overall Result")}, GridLines(lDp))
        ' The result's symbols mark the open and closed nodes.
        Assert.Equal({"ExpandedNode WORLD", "ExpandedNode EUROPE", "CollapsedNode AMERICA"}, _
                     lDp.Result.Symbols.Cast(Of BExSymbol)().Where(Function(y) y.Type < BExSymbol.SymbolType.UniversalHierarchyNode).Select(Function(y) y.Type.ToString() & " " & y.SubText))

        ' Switching the GEO hierarchy off returns the flat country list, with Germany first again.
        lDims("0COUNTRY").Hierarchies("GEO", "").SetHierarchy(False)
        lApp.FrontendUpdate()
        Assert.False(lDims("0COUNTRY").HierarchyActive)
        Assert.Equal(Line("Germany", "0COUNTRY=DE"), GridLines(lDp)(1))
    End Sub

    <Fact>
    Public Sub AxesAreSwitchedExchangedAndSetAsAWhole()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' SwitchAxes swaps rows and columns, so the key figures become rows and the countries
        ' columns, with the total last on each line.
        lDp.Request.Dimensions.SwitchAxes()
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExAxis.Columns, lDp.Request.Dimensions("0COUNTRY").Axis)
        Assert.Equal(BExDimension.BExAxis.Rows, lDp.Request.Dimensions("KEYFIGURES").Axis)
        Assert.Equal(String.Format("Revenue | {0} | {1} | {2} | {3}", FactSum("0REVENUE", "0COUNTRY=DE"), FactSum("0REVENUE", "0COUNTRY=FR"), _
                                   FactSum("0REVENUE", "0COUNTRY=US"), FactSum("0REVENUE")), GridLines(lDp)(1))
        ' Exchange gives each of the two dimensions the axis of the other: the year takes the
        ' country's column position and the country goes to the slicer.
        lDp.Request.Dimensions.Exchange("0COUNTRY", "0CALYEAR")
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExAxis.Columns, lDp.Request.Dimensions("0CALYEAR").Axis)
        Assert.Equal(BExDimension.BExAxis.Slicer, lDp.Request.Dimensions("0COUNTRY").Axis)

        ' The three arrays are rows, columns and slicer; position within an array sets Posit, so
        ' the year becomes 2 behind the product.
        lDp.Request.Dimensions.SetNavigationState({"0PRODUCT", "0CALYEAR"}, {"KEYFIGURES"}, {"0COUNTRY"})
        lApp.FrontendUpdate()
        Assert.Equal(2, lDp.Request.Dimensions("0CALYEAR").Posit)
        Assert.Equal(BExDimension.BExAxis.Rows, lDp.Request.Dimensions("0PRODUCT").Axis)
        Assert.Equal(Line("Bicycle | 2024", "0PRODUCT=BIKE", "0CALYEAR=2024"), GridLines(lDp)(1))

        ' A characteristic after the structure has its result under each member.
        lDp.Request.Dimensions.SetNavigationState({"KEYFIGURES", "0COUNTRY"}, {"0CALYEAR"}, {"0PRODUCT"})
        lApp.FrontendUpdate()
        Assert.Equal(String.Format("Revenue | Result | {0} | {1} | {2}", FactSum("0REVENUE", "0CALYEAR=2024"), FactSum("0REVENUE", "0CALYEAR=2025"), FactSum("0REVENUE")), GridLines(lDp)(4))
    End Sub

    <Fact>
    Public Sub BackForwardAndResetStepThroughTheNavigation()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        ' Returns the country's and the year's axes joined by a comma, e.g. "Rows,Slicer" in the
        ' query's initial state.
        Dim lAxes As Func(Of String) = Function() String.Join(",", lDp.Request.Dimensions("0COUNTRY").Axis, lDp.Request.Dimensions("0CALYEAR").Axis)

        lDp.Request.Dimensions("0CALYEAR").Expand(BExDimension.BExAxis.Rows)
        lDp.Request.Dimensions("0COUNTRY").Collapse()
        lApp.FrontendUpdate()
        ' Both changes were sent in one update, yet the next Back undoes only the collapse, so
        ' each change is its own history step.
        Assert.Equal("Slicer,Rows", lAxes())
        lDp.Request.Back()
        lApp.FrontendUpdate()
        Assert.Equal("Rows,Rows", lAxes())
        lDp.Request.Back()
        lApp.FrontendUpdate()
        Assert.Equal("Rows,Slicer", lAxes())
        lDp.Request.Forward()
        lApp.FrontendUpdate()
        Assert.Equal("Rows,Rows", lAxes())
        lDp.Request.Reset()
        lApp.FrontendUpdate()
        ' Reset returns to the query's initial navigation, not merely one step back.
        Assert.Equal("Rows,Slicer", lAxes())
        Assert.Equal(Line("Germany", "0COUNTRY=DE"), GridLines(lDp)(1))
    End Sub

    <Fact>
    Public Sub SortAndPresentationReorderAndReshapeTheRows()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' Sorting on the REVENUE key figure descending orders the countries by their revenue
        ' totals: the United States first, France last.
        lDp.Request.Dimensions("0COUNTRY").Sort(BExDimension.BExSortType.Keyfigure, BExDimension.BExSortDirection.Descending, "REVENUE")
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExSortType.Keyfigure, lDp.Request.Dimensions("0COUNTRY").SortType)
        Assert.Equal({"United States", "Germany", "France"}, GridLines(lDp).Skip(1).Take(3).Select(Function(l) l.Split("|"c)(0).Trim()))
        ' Sorting by key descending gives US, FR, DE; KeyText then puts the key before the text,
        ' as in "US | United States".
        lDp.Request.Dimensions("0COUNTRY").Sort(BExDimension.BExSortType.Key, BExDimension.BExSortDirection.Descending)
        lDp.Request.Dimensions("0COUNTRY").SetPresentation(BExDimension.BExDimensionPresentation.KeyText)
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExDimensionPresentation.KeyText, lDp.Request.Dimensions("0COUNTRY").Presentation)
        Assert.Equal(BExDimension.BExSortDirection.Descending, lDp.Request.Dimensions("0COUNTRY").SortDirection)
        Assert.Equal(Line("US | United States", "0COUNTRY=US"), GridLines(lDp)(1))
        Assert.Equal(Line("DE | Germany", "0COUNTRY=DE"), GridLines(lDp)(3))
    End Sub

    <Fact>
    Public Sub ResultSuppressionAccessAndCumulationShapeTheResult()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.Synchronize = True
        Dim lProduct As Func(Of BExDimension) = Function() lDp.Request.Dimensions("0PRODUCT")

        ' MasterData access lists every product, and Always suppresses the subtotal per country,
        ' so each country has exactly four product lines.
        lProduct().SetResultAccessMode(BExDimension.BExResultSetAcessMode.MasterData)
        lProduct().SetResultSuppression(BExDimension.BExSuppressResult.Always)
        lProduct().SetCumulation(True)
        lProduct().SetDetailOnSelection(True)
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExResultSetAcessMode.MasterData, lProduct().ResultSetAcessMode)
        Assert.Equal(BExDimension.BExSuppressResult.Always, lProduct().SuppressResults)
        Assert.True(lProduct().Cumulation)
        Assert.True(lProduct().DetailsOnSelection)
        ' Each country shows all 4 products without a subtotal, each adding up those before it;
        ' France booked no kids' helmet in 2025, which comes last. The empty line for new lines
        ' of the input-ready query follows.
        Dim lLines As List(Of String) = GridLines(lDp)
        ' The last line is the empty one for new input and is dropped before counting.
        lLines.RemoveAt(lLines.Count - 1)
        ' One header line, three countries with four products each, and one overall result make 14
        ' lines.
        Assert.Equal(1 + 3 * 4 + 1, lLines.Count)
        ' Index 5 is France's first product; cumulation starts there, so it holds only the
        ' bicycle's values.
        Assert.Equal(Line("France | Bicycle", "0CALYEAR=2025", "0COUNTRY=FR", "0PRODUCT=BIKE"), lLines(5))
        ' Index 8 is France's fourth product, the last one; with cumulation it sums all of
        ' France's products.
        Assert.Equal(Line("France | Helmet", "0CALYEAR=2025", "0COUNTRY=FR"), lLines(8))
        Assert.Equal(Line("Overall Result | '", "0CALYEAR=2025"), lLines.Last())
    End Sub

    <Fact>
    Public Sub AttributesNodeTypesAndMemberListsAreShown()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' Showing the 0REGION attribute adds a region column after the country, e.g. "Germany |
        ' Europe".
        lDp.Request.Dimensions("0COUNTRY").Attributes("0REGION").SetVisibility(True)
        lApp.FrontendUpdate()
        Assert.True(lDp.Request.Dimensions("0COUNTRY").Attributes("0REGION").Visible)
        Assert.Equal(Line("Germany | Europe", "0COUNTRY=DE"), GridLines(lDp)(1))
        ' The attribute's caption carries a sort symbol, as the characteristic's does.
        Assert.Contains(BExSymbol.SymbolType.SortAttributeText, lDp.Result.Symbols.Cast(Of BExSymbol)().Select(Function(y) y.Type))
        Dim lRegion As BExAttribute = lDp.Request.Dimensions("0COUNTRY").Attributes("0REGION")
        Assert.True(lRegion.SupportsText)
        ' Key presentation shows the region's key, so the United States row carries NA instead of
        ' a text.
        lRegion.SetPresentation(BExAttribute.BExPresentation.Key)
        lDp.Request.Dimensions("0COUNTRY").NodeTypes("0HIER_NODE").SetPresentation(BExAttribute.BExPresentation.TextKey, BExDimension.BExDimensionTextType.Long)
        lApp.FrontendUpdate()
        Assert.Equal(BExAttribute.BExPresentation.Key, lDp.Request.Dimensions("0COUNTRY").Attributes("0REGION").Presentation)
        ' The header row keeps the caption Region even though the cells now show keys.
        Assert.Equal("Country | Region | Revenue | Quantity", GridLines(lDp)(0))
        Assert.Equal(Line("United States | NA", "0COUNTRY=US"), GridLines(lDp)(3))
        Dim lNodeType As BExNodeType = lDp.Request.Dimensions("0COUNTRY").NodeTypes("0HIER_NODE")
        Assert.Equal(BExAttribute.BExPresentation.TextKey, lNodeType.Presentation)
        Assert.Equal(BExDimension.BExDimensionTextType.Long, lNodeType.TextType)

        ' The last argument limits the list to three members; column 1 holds the key and column 0
        ' a CharacteristicValue object carrying the texts.
        Dim lMembers As Data.DataTable = lDp.Request.Dimensions("0PRODUCT").GetMemberList(BExDimension.BExDimensionTextType.Long, BExDimension.BExDimensionPresentation.Key, BExDimension.BExDimensionReadMode.MasterdataTable, 3)
        Assert.Equal({"BIKE", "HELMET", "GLOVES"}, lMembers.Rows.Cast(Of Data.DataRow)().Select(Function(r) CStr(r(1))))
        Assert.Equal("Helmet", CType(lMembers.Rows(1)(0), BExDimension.CharacteristicValue).LongText)
    End Sub

    <Fact>
    Public Sub FiltersSetAddDrillDownAndRemove()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lFilters As Func(Of BExFilters) = Function() lDp.Request.Dimensions("0COUNTRY").Filters
        ' Each filter becomes sign, operator, low and high concatenated, e.g. "IEQDE" for an
        ' including equals DE, and the filters are joined by commas.
        Dim lKeys As Func(Of String) = Function() String.Join(",", lFilters().Cast(Of BExFilter)().Select(Function(f) f.SignString & f.OperatorString & f.Low & f.High))

        ' One value makes a single selection, so the overall result covers Germany only.
        lFilters().SetFilterValue("DE")
        lApp.FrontendUpdate()
        Assert.Equal(BExDimension.BExActiveSelection.Single, lDp.Request.Dimensions("0COUNTRY").ActiveSelection)
        Assert.Equal("DE", lDp.Request.Dimensions("0COUNTRY").ActiveSelectionValue)
        Assert.Equal(Line("Overall Result", "0COUNTRY=DE"), GridLines(lDp).Last())
        lFilters().AddFilterValues(New Object() {"US"})
        lApp.FrontendUpdate()
        Assert.Equal("IEQDE,IEQUS", lKeys())
        ' A between range from DE to FR drops US, leaving header, Germany, France and the overall
        ' result: four lines.
        lFilters().SetFilterValues(New Object() {New BExFilters.BExSelectOptionLine With {.Sign = BExFilters.BExSign.Including, .Operator = BExFilters.BExOperator.Between, .Low = "DE", .High = "FR"}}, False, False)
        lApp.FrontendUpdate()
        Assert.Equal("IBTDEFR", lKeys())
        Assert.Equal(4, GridLines(lDp).Count)
        ' The bracketed entry becomes an excluding filter on US, and the text France is resolved
        ' to the key FR, which also becomes a filter.
        lFilters().SetFilterValuesExt(New String() {"]us[", "France"}, False)
        lApp.FrontendUpdate()
        Assert.Equal("EEQUS,IEQFR", lKeys())
        Assert.Equal(Line("France", "0COUNTRY=FR"), GridLines(lDp)(1))

        ' Called on the product's filters, this filters the country to US, moves the country to
        ' the slicer and leaves the products on the rows.
        lDp.Request.Dimensions("0PRODUCT").Filters.SetFilterAndDrillDown("US", "0COUNTRY")
        lApp.FrontendUpdate()
        Assert.Equal("IEQUS", lKeys())
        Assert.Equal(BExDimension.BExAxis.Slicer, lDp.Request.Dimensions("0COUNTRY").Axis)
        Assert.Equal(Line("Bicycle", "0COUNTRY=US", "0PRODUCT=BIKE"), GridLines(lDp)(1))
        ' Removing the filter clears every country value, so the bicycle line sums all countries
        ' again.
        lFilters().RemoveFilter()
        lApp.FrontendUpdate()
        Assert.Equal(0, lFilters().Count)
        Assert.Equal(Line("Bicycle", "0PRODUCT=BIKE"), GridLines(lDp)(1))
    End Sub

    <Fact>
    Public Sub WrongTypedFilterInputChangesNothing()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' An entry without a value drops the whole input before anything is sent.
        lDp.Request.Dimensions("0COUNTRY").Filters.SetFilterValuesExt(New String() {"DE", "]["})
        lApp.FrontendUpdate()
        Assert.Equal(0, lApp.Messages.Count)
        ' A value the server does not know comes back as an error.
        lDp.Request.Dimensions("0COUNTRY").Filters.SetFilterValuesExt(New String() {"DE", "XX"})
        lApp.FrontendUpdate()
        Assert.Equal(BExMessage.MessageType.Error, lApp.Messages.WorstMessageType)
        Assert.Contains(lApp.Messages.Cast(Of BExMessage)(), Function(m) m.Text.Contains("XX"))
        ' The valid value DE is not applied either: the whole input is rejected and the country
        ' stays on the rows without filters.
        Assert.Equal(0, lDp.Request.Dimensions("0COUNTRY").Filters.Count)
        Assert.Equal(BExDimension.BExAxis.Rows, lDp.Request.Dimensions("0COUNTRY").Axis)
    End Sub

    <Fact>
    Public Sub QueryPropertiesAreSetAndReadBack()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_PLAN")
        lApp.Synchronize = True
        Dim lProperties As Func(Of BExProperties) = Function() lDp.Request.Properties

        lProperties().SetAllowInput(True)
        lProperties().SetDisplayLinksForDocumentsOnData(True)
        lProperties().SetDisplayScalingFactor(True)
        lProperties().SetListFormat(BExProperties.BExListFormat.Flat)
        lProperties().SetResultPositionRows(BExProperties.BExResultPositionRows.Left)
        lProperties().SetSignPresentation(BExProperties.BExSignPresentation.Bracket)
        lProperties().SetSupppressRepeatedKeyValues(True)
        lProperties().SetUniversalPresentationHierarchyOnRows(True, 2)
        lProperties().SetZeroPresentation(BExProperties.BExZeroPresentation.Text, "none")
        lProperties().SetZeroSuppression(BExProperties.BExZeroSuppression.Active, BExProperties.BExZeroSuppressionAxis.Rows, True, False)
        ' The products a country has no values for come as rows of zeros.
        lDp.Request.Dimensions("0PRODUCT").SetResultAccessMode(BExDimension.BExResultSetAcessMode.MasterData)
        lApp.FrontendUpdate()

        Assert.False(lProperties().AllowInput)
        Assert.True(lProperties().DisplayDocumentLinksOnData)
        Assert.True(lProperties().DisplayScalingFactor)
        Assert.Equal(BExProperties.BExListFormat.Flat, lProperties().ListFormat)
        ' The flat list format is also reflected in the request state's FlatList flag.
        Assert.True(lDp.Request.State.FlatList)
        Assert.Equal(BExProperties.BExResultPositionRows.Left, lProperties().ResultPositionRows)
        ' The column result position was never set here and reads Bottom until it is changed
        ' below.
        Assert.Equal(BExProperties.BExResultPositionColumns.Bottom, lProperties().ResultPositionColumns)
        Assert.Equal(BExProperties.BExSignPresentation.Bracket, lProperties().SignPresentation)
        Assert.True(lProperties().SuppressRepeatedKeyValues)
        Assert.True(lProperties().UniversalHierarchyOnRows)
        Assert.Equal(2, lProperties().UnivHierarchyStartLevelRows)
        Assert.Equal(BExProperties.BExZeroPresentation.Text, lProperties().ZeroPresentation)
        Assert.Equal("none", lProperties().ZeroText)
        Assert.Equal(BExProperties.BExZeroSuppression.Active, lProperties().ZeroSuppression)
        Assert.Equal(BExProperties.BExZeroSuppressionAxis.Rows, lProperties().ZeroSuppressionAxis)
        Assert.True(lProperties().ApplyZeroSuppressionToMembersOfStructure1)

        ' The result applies them: a row of scaling factors above the data, no rows of zeros,
        ' each country on its first row only, and the results above the values they sum up.
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025", "0COUNTRY=DE", "0PRODUCT=BIKE"), lDp.Result.Grid.GetData({"REVENUE", "DE", "BIKE"}))
        ' Skips the header and the scaling factor row and keeps each line up to its second " | ",
        ' e.g. "Germany | Bicycle | 10 | 2" becomes "Germany | Bicycle".
        Dim lHeads As Func(Of IEnumerable(Of String)) = Function() GridLines(lDp).Skip(2).Select(Function(l) l.Substring(0, l.IndexOf(" | ", l.IndexOf(" | ") + 1)))
        Assert.Equal({"Germany | Bicycle", "' | Helmet", "' | Helmet", "' | Result", "France | Bicycle", "' | Gloves", "' | Result", _
                      "United States | Bicycle", "' | Gloves", "' | Helmet", "' | Result", "Overall Result | '"}, lHeads())
        ' With results on top, the overall result and each country's result come before the values
        ' they sum.
        lProperties().SetResultPositionColumns(BExProperties.BExResultPositionColumns.Top)
        lApp.FrontendUpdate()
        Assert.Equal({"Overall Result | '", "Germany | Result", "' | Bicycle"}, lHeads().Take(3))
    End Sub

    <Fact>
    Public Sub CurrencyTranslationConvertsTheRevenue()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' Currencies and their translations are read from the class itself, not from the data
        ' provider.
        Assert.Equal({"EUR", "USD"}, BExCurrencyTranslation.Currencies.Select(Function(c) c.Name))
        Assert.Equal({"AVERAGE"}, BExCurrencyTranslation.Translations("EUR").Select(Function(t) t.Name))
        ' The last USD translation is the one named AVERAGE_USD, as the next assertions show.
        Dim lTranslation As BExCurrencyTranslation.BExTranslation = BExCurrencyTranslation.Translations("USD").Last()
        ' True makes the translation part of the query: the type becomes Query, revenue is
        ' multiplied by 1.1 and the quantity stays unconverted.
        lDp.Request.Properties.SetCurrencyTranslation("USD", lTranslation.Name, True)
        lApp.FrontendUpdate()

        Assert.Equal("USD", lDp.Request.Properties.TargetCurrency)
        Assert.Equal("AVERAGE_USD", lDp.Request.Properties.CurrencyTranslationName)
        Assert.Equal(BExProperties.BExCurrencyTranslationType.Query, lDp.Request.Properties.CurrTranslationType)
        Assert.Equal(String.Format("Germany | {0} | {1}", FactSum("0REVENUE", "0COUNTRY=DE") * 1.1, FactSum("0QUANTITY", "0COUNTRY=DE")), GridLines(lDp)(1))
        ' With these arguments the type becomes Original and Germany's line shows the unconverted
        ' values again.
        lDp.Request.Properties.SetCurrencyTranslation("USD", "AVERAGE", False, True)
        lApp.FrontendUpdate()
        Assert.Equal(BExProperties.BExCurrencyTranslationType.Original, lDp.Request.Properties.CurrTranslationType)
        Assert.Equal(Line("Germany", "0COUNTRY=DE"), GridLines(lDp)(1))
    End Sub

End Class
