''' <summary>
''' Variables: the variable screen (the example's console screen, fed with lines), values set
''' without it, personalization, variants and value-help parameters.
''' </summary>
Public Class VariableTests

    ''' <summary>
    ''' The lines the console variable screen reads; after them it reads the end of input.
    ''' </summary>
    Private Shared Sub Answer(ByVal ParamArray iLines As String())
        ' Each line gets a line feed, so the screen reads it as one entry. Once the lines run out,
        ' the StringReader reports the end of input. Each call replaces Console.In, so any lines
        ' still unread from a previous call are dropped.
        Console.SetIn(New StringReader(String.Concat(iLines.Select(Function(l) l & vbLf))))
    End Sub

    ''' <summary>
    ''' DP_1's overall revenue, which each check compares with a FactSum over the data file.
    ''' </summary>
    Private Shared Function Revenue(ByVal iApp As BExApplication) As Object
        Return iApp.BExGetCellData("REVENUE", "SUMME", "DP_1")
    End Function

    ''' <summary>
    ''' Single throws when no variable, or more than one, has the name, so a missing variable stops
    ''' the check at once.
    ''' </summary>
    Private Shared Function Variable(ByVal iApp As BExApplication, ByVal iName As String) As BExVariable
        Return iApp.VariableContainer.Cast(Of BExVariable)().Single(Function(v) v.Name = iName)
    End Function

    ''' <summary>
    ''' The table SetVariables reads, with one value of VAR_YEAR.
    ''' </summary>
    Private Shared Function YearTable(ByVal iYear As String) As DataTable
        ' The columns are untyped and added in this order. Rows.Add fills values by position, so
        ' only SIGN, OPT, VNAM and LOW get values and the other columns stay at their defaults.
        Dim lTable As New DataTable
        For Each lColumn As String In "SIGN OPT VNAM LOW HIGH VARTYP VPARSEL LOW_EXT HIGH_EXT LOWTXT LOWTXT_LEN HIGHTXT HIGHTXT_LEN HRYTXT HRYTXT_LEN VTXT VTXT_LEN HELP_AVAIL MSG_NR IOBJNM LOW_CMP".Split(" "c)
            lTable.Columns.Add(lColumn)
        Next
        lTable.Rows.Add("I", "EQ", "VAR_YEAR", iYear)
        Return lTable
    End Function

    ''' <summary>
    ''' Logs on, sets DP_1 on the query with the console screen as display, sets VAR_YEAR to the
    ''' year (when given) without the screen, and synchronizes; a screen reads the lines given.
    ''' </summary>
    Private Shared Function Open(ByVal iQuery As String, ByVal iYear As String, ByVal ParamArray iLines As String()) As BExApplication
        ' The console display, the optional year and the console lines are all in place before
        ' Synchronize, which is where a needed screen reads its answers.
        Dim lApp As BExApplication = Start()
        lApp.DisplayObject = New ConsoleDisplay
        SetDataProvider(lApp, "DP_1", iQuery)
        ' Without a year, VAR_YEAR stays empty and is left for the screen to fill; with a year, it
        ' is set beforehand and the screen gets nothing to do for it.
        If iYear IsNot Nothing Then lApp.SetVariables(YearTable(iYear))
        Answer(iLines)
        lApp.Synchronize = True
        Return lApp
    End Function

    <Fact>
    Public Sub ScreenValuesAreSubmittedAndRestrictTheResult()
        ' No year is given, so the screen reads "2024" during synchronization and submits it.
        Dim lApp As BExApplication = Open("SALES_BY_YEAR", Nothing, "2024")
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))
        Assert.True(lApp.VariableContainer.Submitted)

        ' Refresh(True) opens the screen again, and the screen reads the new line "2025" as the
        ' year.
        Answer("2025")
        Assert.True(lApp.Refresh(True))
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025"), Revenue(lApp))
        Assert.Equal("2025", Variable(lApp, "VAR_YEAR").VariableValues.Item(0).GetValue().LowInt)

        ' The answer is set only after Refresh(False), so it is meant for the explicit
        ' SHOW_VARIABLE_SCREEN command that follows.
        Assert.True(lApp.Refresh(False))
        Answer("2024")
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "SHOW_VARIABLE_SCREEN")
        lApp.Process(lParameter)
        ' FrontendUpdate follows the command before the result is read, so the revenue reflects
        ' the year the screen took.
        lApp.FrontendUpdate()
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))
    End Sub

    <Fact>
    Public Sub MissingOrWrongMandatoryValueComesBackAsError()
        ' The empty line leaves the mandatory year without a value at open. Refresh(True) then
        ' reads "1999" and returns False. The errors come in this order: the missing value first,
        ' then the invalid 1999.
        Dim lApp As BExApplication = Open("SALES_BY_YEAR", Nothing, "")
        Answer("1999")
        Assert.False(lApp.Refresh(True))

        Dim lErrors As List(Of String) = lApp.Messages.Cast(Of BExMessage)().Where(Function(m) m.MsgTy = BExMessage.MessageType.Error).Select(Function(m) m.Text).ToList()
        Assert.Equal(New String() {"Enter a value for the mandatory variable Calendar Year", "Value 1999 is not valid for variable Calendar Year"}, lErrors)
        Assert.False(lApp.VariableContainer.Submitted)
        ' The long text is built from the message class, number and short text, with the four
        ' message variables filled into it.
        Dim lWrong As BExMessage = lApp.Messages.Cast(Of BExMessage)().First(Function(m) m.TextNR = "003")
        Assert.Equal("The value 1999 does not exist in the master data of Calendar Year.", _
                     BExTextPool.BWMessageLongText(lWrong.Arbgb, lWrong.TextNR, lWrong.Text, New String() {lWrong.MSGV1, lWrong.MSGV2, lWrong.MSGV3, lWrong.MSGV4}))

        ' A value emptied on the screen is missing, though the server held one.
        lApp = Open("SALES_BY_YEAR", "2024")
        ' RemoveAll empties the value that SetVariables set. CheckVariables then returns False and
        ' adds the same missing-value message the screen gave.
        Variable(lApp, "VAR_YEAR").VariableValues.RemoveAll()
        Assert.False(lApp.VariableContainer.CheckVariables())
        Assert.Contains(lApp.Messages.Cast(Of BExMessage)(), Function(m) m.Text = "Enter a value for the mandatory variable Calendar Year")
    End Sub

    <Fact>
    Public Sub ExplicitScreenRequestWithoutVariablesSaysSo()
        ' This query has no variables, so no lines are given for a screen.
        Dim lApp As BExApplication = Open("SALES_OVERVIEW", Nothing)

        Dim lParameter As New BExParameter
        lParameter.Add("CMD", "SHOW_VARIABLE_SCREEN")
        lApp.Process(lParameter)

        Assert.Equal(BExMessage.MessageType.Error, lApp.Messages.WorstMessageType)
        ' Only part of the message text is matched.
        Assert.Contains(lApp.Messages.Cast(Of BExMessage)(), Function(m) m.Text.Contains("no variable"))
    End Sub

    <Fact>
    Public Sub ValuesSetWithoutTheScreenRestrictTheResult()
        ' SetVariables fills VAR_YEAR before synchronizing, so no screen line is needed and the
        ' result is for 2025.
        Dim lApp As BExApplication = Open("SALES_BY_YEAR", "2025")
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025"), Revenue(lApp))

        Dim lYear As BExVariable = Variable(lApp, "VAR_YEAR")
        lYear.VariableValues.RemoveAll()
        ' VarID and VarHandle tie the value to this variable, and LowInt and VarLowExt both carry
        ' the key. SubmitVariables sends it, and FrontendUpdate brings the 2024 result.
        lYear.VariableValues.AddValue(New BExValues.VariableValue With {.VarID = lYear.Name, .VarHandle = lYear.Handle, .LowInt = "2024", .VarLowExt = "2024"})
        lApp.VariableContainer.SubmitVariables()
        lApp.FrontendUpdate()
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))

        ' VAR_COUNTRY takes several values.
        lApp = Open("SALES_BY_COUNTRY", "2024")
        ' YearTable fills only VAR_YEAR, so the two keys added here are VAR_COUNTRY's values. The
        ' revenue asserted afterwards is the 2024 sum of Germany and France together.
        Dim lCountry As BExVariable = Variable(lApp, "VAR_COUNTRY")
        For Each lKey As String In New String() {"DE", "FR"}
            lCountry.VariableValues.AddValue(New BExValues.VariableValue With {.VarID = lCountry.Name, .VarHandle = lCountry.Handle, .LowInt = lKey, .VarLowExt = lKey})
        Next
        lApp.VariableContainer.SubmitVariables()
        lApp.FrontendUpdate()
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024", "0COUNTRY=DE") + FactSum("0REVENUE", "0CALYEAR=2024", "0COUNTRY=FR"), Revenue(lApp))
    End Sub

    <Fact>
    Public Sub PersonalizedValueFillsTheVariableInLaterSessionsUntilDeleted()
        Dim lApp As BExApplication = Open("SALES_BY_YEAR", "2024")
        Try
            ' The value VAR_YEAR holds now, 2024, is personalized. The next Open without a year
            ' gets 2024 with no screen line given.
            lApp.VariableContainer.PersonalizeVariable(New ArrayList From {"VAR_YEAR"})
            Assert.Equal(BExVariable.VariablePersonalization.Variable, Variable(lApp, "VAR_YEAR").Personalized)

            lApp = Open("SALES_BY_YEAR", Nothing)
            Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))
        Finally
            ' The personalization is deleted in Finally, even when an assert fails. Otherwise it
            ' would fill VAR_YEAR in every later session on this query.
            lApp.VariableContainer.DeletePersonalizeVariable("VAR_YEAR")
        End Try
        Assert.Equal(BExVariable.VariablePersonalization.NotPersonalized, Variable(lApp, "VAR_YEAR").Personalized)

        ' With the personalization gone, the variable needs a value again. Nothing is submitted,
        ' because the screen gets no line.
        lApp = Open("SALES_BY_YEAR", Nothing)
        Assert.True(lApp.VariableContainer.Neccessary)
        Assert.False(lApp.VariableContainer.Submitted)
    End Sub

    <Fact>
    Public Sub VariantsAreSavedListedChangedAppliedAndDeleted()
        Dim lApp As BExApplication = Open("SALES_BY_YEAR", "2024")
        ' SaveVariant returns the name the variant is stored under, which differs from its
        ' description "Year 2024". ChangeVariant replaces that description, and LoadVariants reads
        ' it back by name.
        Dim lName As String = lApp.VariableContainer.SaveVariant("Year 2024")
        Try
            Dim lVariables As BExVariables = lApp.VariableContainer
            lVariables.ChangeVariant(lName, "Start year")
            lVariables.LoadVariants()
            Assert.Equal("Start year", lVariables.Variants(lName))
            Assert.True(lVariables.CheckEditVariant(lName).Exists)
            Dim lDetails As BExVariables.VariableDetails = DirectCast(lVariables.GetVariant(lName).Item(0), BExVariables.VariableDetails)
            Assert.Equal("VAR_YEAR/DP_1", lDetails.VariableName & "/" & lDetails.DataProviderName)

            ' The variables are moved to 2025, so that applying the variant later visibly brings
            ' back 2024.
            lApp.SetVariables(YearTable("2025"))
            lApp.Refresh(False)
            lApp.FrontendUpdate()
            ' SetVariantValues returns the variant's single variable with its stored 2024, yet the
            ' revenue stays at 2025, so those values are not applied.
            Assert.Equal("2024", lApp.VariableContainer.SetVariantValues(lName).Cast(Of BExVariable)().Single().VariableValues.Item(0).GetValue().LowInt)
            Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2025"), Revenue(lApp))
            ' SetVariant applies the variant by description and name, and Refresh(False) with
            ' FrontendUpdate then brings in the 2024 result.
            lApp.VariableContainer.SetVariant("Start year", lName, False)
            lApp.Refresh(False)
            lApp.FrontendUpdate()
            Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))

            ' As the default variant, it fills VAR_YEAR in a new session that is opened without a
            ' year.
            lApp.VariableContainer.setDefaultVariant(lName)
            Assert.Equal(lName, lApp.VariableContainer.getDefaultVariant())
            lApp = Open("SALES_BY_YEAR", Nothing)
            Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))
        Finally
            ' Deleting the variant in Finally keeps the stored variant and the default from
            ' reaching later sessions. Afterwards no variants are listed and getDefaultVariant
            ' names none.
            lApp.VariableContainer.DeleteVariant(lName)
        End Try
        lApp.VariableContainer.LoadVariants()
        Assert.Equal(0, lApp.VariableContainer.Variants.Count)
        Assert.Equal("", lApp.VariableContainer.getDefaultVariant())
    End Sub

    <Fact>
    Public Sub ValueHelpParametersCarryHierarchiesAndTheOtherVariablesValues()
        Dim lApp As BExApplication = Open("SALES_BY_COUNTRY", "2024")
        Dim lYear As BExVariable = Variable(lApp, "VAR_YEAR")
        ' A value of 2025 is added to VAR_YEAR without being submitted. The value-help parameters
        ' already carry it, while the refreshed result still shows 2024.
        lYear.VariableValues.AddValue(New BExValues.VariableValue With {.VarID = lYear.Name, .VarHandle = lYear.Handle, .LowInt = "2025", .VarLowExt = "2025"})

        Dim lHierarchy As BExVariables.ActiveHierarchy
        ' lHierarchy is filled by reference with the variable's active hierarchy, here GEO.
        Dim lHelp As com.sap.bi.et.selector.api.SelVHParameters = lApp.VariableContainer.GetF4Parameters(Variable(lApp, "VAR_COUNTRY").VarKey, lHierarchy)

        Assert.Equal("0COUNTRY", lHelp.Parameters.IOBJNM)
        Assert.Equal("SALES", lHelp.Parameters.INFOPROV)
        Assert.Equal("GEO", lHierarchy.Name)
        ' Single requires exactly one selection, the one on the year, and that selection has
        ' exactly one range.
        Dim lSelection As com.sap.bi.et.selector.api.SelVHParameters.Sel_SelDr = lHelp.Parameters.SelDr.Single()
        Assert.Equal("0CALYEAR 2025", lSelection.CHANM & " " & lSelection.RANGE.Range.Single().LOW)
        lApp.Refresh(False)
        lApp.FrontendUpdate()
        Assert.Equal(FactSum("0REVENUE", "0CALYEAR=2024"), Revenue(lApp))
    End Sub

End Class
