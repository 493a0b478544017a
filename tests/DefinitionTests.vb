''' <summary>
''' Structure members and local formulas, cell settings, conditions and exceptions of a data
''' provider, as a host sets them and reads them back.
''' </summary>
Public Class DefinitionTests

    Private Shared Function KeyFigures(ByVal iDataProvider As BExDataProvider) As BExMembers
        ' The KEYFIGURES dimension is looked up through Request again on each call, so each caller
        ' reads the request as it stands after the latest FrontendUpdate.
        Return iDataProvider.Request.Dimensions("KEYFIGURES").Members
    End Function

    ''' <summary>
    ''' The captions of the grid's rows (their first iColumns cells), the header row first.
    ''' </summary>
    Private Shared Function RowCaptions(ByVal iDataProvider As BExDataProvider, Optional ByVal iColumns As Integer = 1) As String()
        ' Each grid line is split on "|", its first iColumns cells are trimmed and joined again
        ' with " | "; for example, with iColumns 2 the header "Country | Product | Revenue |
        ' Quantity" becomes "Country | Product". A cell text that itself contains "|" would be
        ' split as well.
        Return GridLines(iDataProvider).Select(Function(l) String.Join(" | ", l.Split("|"c).Take(iColumns).Select(Function(c) c.Trim()))).ToArray()
    End Function

    ''' <summary>
    ''' The cells an exception marks, as "row caption/column caption/alert level", read from the
    ''' formats of the result.
    ''' </summary>
    Private Shared Function Alerts(ByVal iDataProvider As BExDataProvider) As String()
        Dim lGrid As BExGrid = iDataProvider.Result.Grid
        ' Only formats whose Content starts with "ALERTLEVEL_" count, and Substring(11) drops that
        ' 11-character prefix, leaving the level, such as "01". X1 and Y1 are taken as 1-based,
        ' hence the -1, and Data is indexed column first. For example, X1 2 and Y1 3 read the row
        ' caption at Data(0, 2) and the column caption at Data(1, 0). The result keeps the order
        ' of the formats collection.
        Return iDataProvider.Result.Formats.Cast(Of BExFormat)().Where(Function(f) f.Content.StartsWith("ALERTLEVEL_")) _
            .Select(Function(f) String.Format("{0}/{1}/{2}", lGrid.Data(0, f.Y1 - 1), lGrid.Data(f.X1 - 1, 0), f.Content.Substring(11))).ToArray()
    End Function

    <Fact>
    Public Sub LocalFormulaIsCheckedAddedComputedAndDeletedAndMembersSelected()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lMembers As BExMembers = KeyFigures(lDp)
        ' Divide is applied to the result of Substract, so the difference is the left operand of
        ' the quotient; this is why the formula string shows brackets around it.
        Dim lNetPrice As BExMembers.BExTerm = New BExMembers.BExTerm(lMembers("REVENUE")).Substract(New BExMembers.BExTerm(100)) _
                                              .Divide(New BExMembers.BExTerm(lMembers("QUANTITY")))

        ' The check is expected to pass without adding anything; only AddLocalFormula adds the
        ' member, and it appears after FrontendUpdate.
        Assert.True(lMembers.CheckLocalFormula("NET_PRICE", "Net price", lNetPrice))
        lMembers.AddLocalFormula("NET_PRICE", "Net price", lNetPrice)
        lApp.FrontendUpdate()

        Dim lMember As BExMember = KeyFigures(lDp)("NET_PRICE")
        Assert.Equal(BExMember.BExMemberType.Calculation, lMember.Type)
        ' Members are shown by their texts in single quotes, numbers bare, with no spaces, and
        ' brackets only where the order of operations needs them.
        Assert.Equal("('Revenue'-100)/'Quantity'", lMember.FormulaString)
        ' A difference or a product on the right of a difference or a quotient keeps its brackets.
        Assert.Equal("'Revenue'-('Quantity'-100)", New BExMembers.BExTerm(lMembers("REVENUE")).Substract(New BExMembers.BExTerm(lMembers("QUANTITY")).Substract(New BExMembers.BExTerm(100))).ToString())
        Assert.Equal("'Revenue'/('Quantity'*2)", New BExMembers.BExTerm(lMembers("REVENUE")).Divide(New BExMembers.BExTerm(lMembers("QUANTITY")).Mulitply(New BExMembers.BExTerm(2))).ToString())
        ' The expected value is rounded to two places, so the computed cell for DE must equal (DE
        ' revenue - 100) / DE quantity at that precision.
        Assert.Equal(Math.Round((FactSum("0REVENUE", "0COUNTRY=DE") - 100) / FactSum("0QUANTITY", "0COUNTRY=DE"), 2), lDp.GetCellDataFromXY("NET_PRICE", "DE"))

        ' SetMembers shows the listed members in the given order and hides the others, so the
        ' header reads Net price before Quantity and Revenue is expected to be hidden.
        KeyFigures(lDp).SetMembers(New String() {"NET_PRICE", "QUANTITY"})
        lApp.FrontendUpdate()
        Assert.Equal("Country | Net price | Quantity", GridLines(lDp)(0))
        Assert.Equal(BExMember.BExVisibility.Hidden, KeyFigures(lDp)("REVENUE").Visiblity)

        KeyFigures(lDp)("NET_PRICE").Delete()
        lApp.FrontendUpdate()
        ' After Delete and FrontendUpdate, the lookup by name is expected to give Nothing rather
        ' than throw.
        Assert.Null(KeyFigures(lDp)("NET_PRICE"))
        Assert.Equal("Country | Quantity", GridLines(lDp)(0))
    End Sub

    <Fact>
    Public Sub FormulaOnAMemberTheDataProviderDoesNotHaveComesBackAsErrorMessage()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        Dim lOther As BExDataProvider = SetDataProvider(lApp, "DP_2", "SALES_OVERVIEW")
        lApp.Synchronize = True
        KeyFigures(lOther).AddLocalFormula("DOUBLE", "Double revenue", New BExMembers.BExTerm(KeyFigures(lOther)("REVENUE")).Mulitply(New BExMembers.BExTerm(2)))
        lApp.FrontendUpdate()

        ' DOUBLE exists only in DP_2, so this term refers to a member that DP_1 does not have.
        Dim lPlusOne As BExMembers.BExTerm = New BExMembers.BExTerm(KeyFigures(lOther)("DOUBLE")).Add(New BExMembers.BExTerm(1))

        ' The check is expected to fail, adding exactly one Error message, and the message uses
        ' the formula's description ("Plus one"), not its name.
        Assert.False(KeyFigures(lDp).CheckLocalFormula("PLUS_ONE", "Plus one", lPlusOne))
        Dim lMessage As BExMessage = lApp.Messages.Cast(Of BExMessage)().Single()
        Assert.Equal(BExMessage.MessageType.Error, lMessage.MsgTy)
        Assert.Equal("Formula Plus one is not valid", lMessage.Text)
        ' Adding the formula anyway is expected not to throw; the server refuses it, and the
        ' member never shows up in DP_1.
        KeyFigures(lDp).AddLocalFormula("PLUS_ONE", "Plus one", lPlusOne)
        lApp.FrontendUpdate()
        Assert.Null(KeyFigures(lDp)("PLUS_ONE"))
    End Sub

    <Fact>
    Public Sub ValuePropertiesListCalculationAndSortOfCells()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        ' Settings made through the member are expected to read back through Request.Cells with
        ' the same name, as the REVENUE assertions below show.
        KeyFigures(lDp)("REVENUE").SetValueProperties(True, 3, 1)
        lDp.Request.Cells("QUANTITY").SetValueProperties(False, -1, 2)
        ' The arguments map in order to ApplyToResults, Cumulate, PerCentLevel, LocalAggregation
        ' and DirectionForCalculation, the same order in which the assertion below reads them
        ' back.
        lDp.Request.Cells("QUANTITY").SetListCalculation(False, True, BExCell.BExPerCentLevel.RankedList, BExCell.BExLocalAggregation.Maximum, BExCell.BExDirectionForCalculation.Rows)
        ' A descending sort on REVENUE is expected to order the rows by value, United States,
        ' Germany, France, with FlatSortType Value.
        lDp.Request.Cells("REVENUE").Sort(BExDimension.BExSortDirection.Descending)
        lApp.FrontendUpdate()

        Dim lRevenue As BExCell = lDp.Request.Cells("REVENUE")
        Assert.True(lRevenue.Emphasis)
        Assert.Equal(3, lRevenue.ScalingFactor)
        Assert.Equal(1, lRevenue.Precision)
        Assert.Equal(BExCell.BExSortType.Value, lRevenue.FlatSortType)
        Assert.Equal(BExCell.BExSortDirection.Descending, lRevenue.FlatSortDirection)
        Dim lQuantity As BExCell = lDp.Request.Cells("QUANTITY")
        Assert.Equal(New Object() {False, -1, 2, False, True, BExCell.BExPerCentLevel.RankedList, BExCell.BExLocalAggregation.Maximum, BExCell.BExDirectionForCalculation.Rows}, _
                     New Object() {lQuantity.Emphasis, lQuantity.ScalingFactor, lQuantity.Precision, lQuantity.ApplyToResults, lQuantity.Cumulate, lQuantity.PerCentLevel, lQuantity.LocalAggregation, lQuantity.DirectionForCalculation})
        ' Quantity down the rows: each country's rank by quantity (54, 44, 21), cumulated; the
        ' result the largest quantity.
        Assert.Equal(New String() {"Country | Revenue | Quantity", _
                                   String.Format("United States | {0} | 1", Math.Round(FactSum("0REVENUE", "0COUNTRY=US") / 1000, 1)), _
                                   String.Format("Germany | {0} | 3", Math.Round(FactSum("0REVENUE", "0COUNTRY=DE") / 1000, 1)), _
                                   String.Format("France | {0} | 6", Math.Round(FactSum("0REVENUE", "0COUNTRY=FR") / 1000, 1)), _
                                   String.Format("Overall Result | {0} | {1}", Math.Round(FactSum("0REVENUE") / 1000, 1), FactSum("0QUANTITY", "0COUNTRY=US"))}, GridLines(lDp))
    End Sub

    <Fact>
    Public Sub ConditionIsAddedChangedDeactivatedAndRemoved()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True

        Dim lCondition As BExCondition = lDp.Request.Conditions.AddNew()
        lCondition.Text = "Revenue at least 3000"
        ' The member goes in as the first argument, the operator and sign follow, and "3000" is
        ' the low bound; the remaining strings stay empty.
        lCondition.Factors.NewFactor(KeyFigures(lDp)("REVENUE"), Nothing, BExFactor.BExFactorOperator.GreaterOrEqual, BExFactor.BExFactorSign.Include, "3000", "", "", "", "", "")
        lCondition.Active = BExCondition.BExConditionState.Active
        ' Changes to the condition are sent with UpdateToServer and become visible only after the
        ' following FrontendUpdate.
        lCondition.UpdateToServer()
        lApp.FrontendUpdate()

        ' The condition is read back from the collection by its ElementUId instead of reusing the
        ' object built above, so the assertions check what the server returned.
        lCondition = lDp.Request.Conditions(lCondition.ElementUId)
        Assert.Equal("Revenue at least 3000", lCondition.Text)
        Assert.Equal(BExCondition.BExConditionState.Active, lCondition.Active)
        ' No characteristic was added, so the condition is expected to apply to all
        ' characteristics.
        Assert.True(lCondition.AllCharacteristics)
        ' France's row is expected to drop out, while the overall result row stays.
        Assert.Equal(New String() {"Country", "Germany", "United States", "Overall Result"}, RowCaptions(lDp))

        lCondition.Factors.Cast(Of BExFactor)().Single().Low = "5000"
        lCondition.Characteristics.DeleteAll()
        lCondition.Characteristics.NewCharacteristic("0COUNTRY")
        lCondition.UpdateToServer()
        lApp.FrontendUpdate()
        lCondition = lDp.Request.Conditions(lCondition.ElementUId)
        Assert.Equal(New String() {"0COUNTRY"}, lCondition.CharacteristicsList.Cast(Of String)().ToArray())
        Assert.Equal("0COUNTRY", lCondition.Characteristics(0).Dimension.InfoObject)
        Assert.Equal("5000", lCondition.Factors(0).Low)
        ' Restricting the condition to 0COUNTRY is expected to make it that dimension's
        ' ActiveCondition.
        Assert.Equal(lCondition.ElementUId, lDp.Request.Dimensions("0COUNTRY").ActiveCondition)
        Assert.Equal(New String() {"Country", "United States", "Overall Result"}, RowCaptions(lDp))

        ' With the products on the rows too, the country keeps all its rows; then the best product
        ' of each country. The library shows the empty cell beside the overall result as "'".
        lDp.Request.Dimensions("0PRODUCT").Expand(BExDimension.BExAxis.Rows)
        lApp.FrontendUpdate()
        Assert.Equal(New String() {"Country | Product", "United States | Bicycle", "United States | Gloves", "United States | Helmet", "United States | Result", _
                                   "Overall Result | '"}, RowCaptions(lDp, 2))
        lCondition = lDp.Request.Conditions(lCondition.ElementUId)
        ' With TopN and a bound of 1 on 0PRODUCT, each country is expected to keep only its one
        ' top product plus its result row.
        lCondition.Factors.Cast(Of BExFactor)().Single().Operator = BExFactor.BExFactorOperator.TopN
        lCondition.Factors.Cast(Of BExFactor)().Single().Low = "1"
        lCondition.Characteristics.DeleteAll()
        lCondition.Characteristics.NewCharacteristic("0PRODUCT")
        lCondition.UpdateToServer()
        lApp.FrontendUpdate()
        Assert.Equal(New String() {"Country | Product", "Germany | Bicycle", "Germany | Result", "France | Bicycle", "France | Result", "United States | Bicycle", _
                                   "United States | Result", "Overall Result | '"}, RowCaptions(lDp, 2))
        ' The bottom products making up 2 percent of each country's revenue, the gloves; they
        ' stay when only the text changes.
        lCondition = lDp.Request.Conditions(lCondition.ElementUId)
        lCondition.Factors.Cast(Of BExFactor)().Single().Operator = BExFactor.BExFactorOperator.BottomPercent
        lCondition.Factors.Cast(Of BExFactor)().Single().Low = "2"
        lCondition.UpdateToServer()
        lApp.FrontendUpdate()
        lCondition = lDp.Request.Conditions(lCondition.ElementUId)
        Assert.Equal(BExFactor.BExFactorOperator.BottomPercent, lCondition.Factors.Cast(Of BExFactor)().Single().Operator)
        lCondition.Text = "Bottom 2 percent"
        lCondition.UpdateToServer()
        lApp.FrontendUpdate()
        Assert.Equal(New String() {"Country | Product", "Germany | Gloves", "Germany | Result", "France | Gloves", "France | Result", "United States | Gloves", _
                                   "United States | Result", "Overall Result | '"}, RowCaptions(lDp, 2))

        ' SetActive is followed only by FrontendUpdate, with no UpdateToServer, and the state is
        ' still expected to read Inactive.
        lCondition.SetActive(False)
        lApp.FrontendUpdate()
        Assert.Equal(BExCondition.BExConditionState.Inactive, lDp.Request.Conditions(lCondition.ElementUId).Active)
        ' With the condition inactive, all rows are expected back, 15 captions in all.
        Assert.Equal(15, RowCaptions(lDp).Length)

        ' Remove is given the object fetched from the collection by ElementUId; afterwards the
        ' collection is expected to be empty.
        lDp.Request.Conditions.Remove(lDp.Request.Conditions(lCondition.ElementUId))
        lApp.FrontendUpdate()
        Assert.Equal(0, lDp.Request.Conditions.Count)
    End Sub

    <Fact>
    Public Sub ExceptionIsActivatedChangedAddedAndRemoved()
        Dim lApp As BExApplication = Start()
        Dim lDp As BExDataProvider = SetDataProvider(lApp, "DP_1", "SALES_OVERVIEW")
        lApp.Synchronize = True
        Dim lException As BExException = lDp.Request.Exceptions("EXC_REVENUE")
        ' The exception comes from the query definition and starts inactive, so no alert formats
        ' are expected yet.
        Assert.False(lException.Active)
        Assert.Equal("REVENUE", lException.DefinitionStructure1)
        ' The text of the alert level is the server's, from its text pool.
        Assert.Equal("Good (level 1)", lException.Terms.Cast(Of BExExceptionTerm)().Single().AlertLevelText)
        Assert.Empty(Alerts(lDp))

        lException.SetActive(True)
        lApp.FrontendUpdate()
        ' Activation alone marks Germany, the United States and the overall result at level 01;
        ' France is not marked.
        Assert.Equal(New String() {"Germany/Revenue/01", "United States/Revenue/01", "Overall Result/Revenue/01"}, Alerts(lDp))

        ' The exception as the server sent it, active, goes back with a new text and bound.
        lException = lDp.Request.Exceptions("EXC_REVENUE")
        lException.Text = "Revenue at least 5000"
        lException.Terms.Cast(Of BExExceptionTerm)().Single().Low = "5000"
        lException.UpdateToServer()
        Dim lAdded As BExException = lDp.Request.Exceptions.AddNew()
        lAdded.Text = "Low quantity"
        lAdded.DefinitionStructure1 = "QUANTITY"
        ' The term sets alert level "07" for quantities below 150, with no high bound.
        lAdded.Terms.NewExceptionTerm("07", BExExceptionTerm.BExExcTermOperator.Lesser, "150", "")
        ' EverythingExceptTotals keeps the quantity alert off result rows, which is why the
        ' overall result shows no Quantity/07 in the expectation below.
        lAdded.Restrictions.NewCharRestriction("0COUNTRY", BExCharacteristicRestriction.BExChaRestrictionOperator.EverythingExceptTotals, "")
        lAdded.Active = True
        lAdded.ExceptionAfterListCalc = True
        lAdded.UpdateToServer()
        lApp.FrontendUpdate()

        lException = lDp.Request.Exceptions("EXC_REVENUE")
        Assert.Equal("Revenue at least 5000", lException.Text)
        Assert.True(lException.Active)
        lAdded = lDp.Request.Exceptions(lAdded.ElementUId)
        Assert.True(lAdded.Active)
        Assert.True(lAdded.ExceptionAfterListCalc)
        Assert.Equal(BExCharacteristicRestriction.BExChaRestrictionOperator.EverythingExceptTotals, lAdded.Restrictions.Cast(Of BExCharacteristicRestriction)().Single().Operator)
        ' The indexer is expected to return the same restriction object that enumeration yields,
        ' not a copy.
        Assert.Same(lAdded.Restrictions.Cast(Of BExCharacteristicRestriction)().Single(), lAdded.Restrictions(0))
        ' With the bound now 5000, only the United States and the overall result keep the revenue
        ' alert; each country row gets the quantity alert. The alerts are grouped by row in the
        ' order the formats arrive.
        Assert.Equal(New String() {"Germany/Quantity/07", "France/Quantity/07", "United States/Revenue/01", "United States/Quantity/07", "Overall Result/Revenue/01"}, Alerts(lDp))

        lDp.Request.Exceptions.Remove(lException)
        lApp.FrontendUpdate()
        Assert.Null(lDp.Request.Exceptions("EXC_REVENUE"))
        ' Removing EXC_REVENUE makes its lookup give Nothing and leaves only the three quantity
        ' alerts.
        Assert.Equal(New String() {"Germany/Quantity/07", "France/Quantity/07", "United States/Quantity/07"}, Alerts(lDp))
    End Sub

End Class
