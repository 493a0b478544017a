' The stand-in back-end server's variable commands: PROCESS_VARIABLES (variable screen, check,
' submit, provisional values, personalization, value-help parameters) and APPLICATION=VARIANTS.
' Values are checked against the master data of the variable's characteristic. Variants and
' personalized values are kept in the server store, so they outlive the session.

Namespace BackendStandIn

    ''' <summary>
    ''' A variant saved on the server: values of the variables of a query (APPTYPE 01) or
    ''' workbook (02), and the data provider each variable came from.
    ''' </summary>
    Public Class SavedVariant
        Public Name As String
        Public Text As String
        Public AppType As String
        Public AppName As String
        Public Owner As String
        Public Values As New Dictionary(Of String, List(Of Selection))
        Public DataProviders As New Dictionary(Of String, String)
    End Class

    Partial Public Class BackendServer

        Private Const cVariantKind As String = "VARIANT"
        Private Const cDefaultVariantKind As String = "DEFAULT_VARIANT"
        Private Const cPersonalizedKind As String = "PERSONALIZED_VALUE"

        ''' <summary>
        ''' Values set with SET_VALUE per workbook: the context of the value help.
        ''' </summary>
        Private pProvisionalValues As New Dictionary(Of String, Dictionary(Of String, List(Of Selection)))

        Private Sub HandleVariables(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            If lRequest("APPLICATION") = "VARIANTS" Then
                iCall.Handled = True
                HandleVariants(iCall)
                Return
            End If
            If lRequest("APPLICATION") <> "" OrElse iCall.Command <> "PROCESS_VARIABLES" Then Return
            Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
            iCall.Handled = True
            Select Case lRequest("SUBCMD")
                Case "VARIABLE_SCREEN"
                    iCall.Output = Container(lWorkbook, lWorkbook.VariableValues, lWorkbook.VariablesSubmitted, Nothing)
                Case "VARIABLE_SCREEN_OPEN", "VARIABLE_SCREEN_CLOSE"
                    iCall.Output = ""
                Case "VAR_CHECK", "VAR_SUBMIT"
                    ' A submit without values submits the values the server holds; a check
                    ' without values checks that no variable has one.
                    Dim lValues As Dictionary(Of String, List(Of Selection)) = lWorkbook.VariableValues
                    If lRequest.Has("VAR_ID") OrElse lRequest("SUBCMD") = "VAR_CHECK" Then lValues = MergeValues(lWorkbook, RequestValues(lRequest))
                    Dim lErrors As New List(Of BICS_PROV_MESSAGE)
                    For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(lWorkbook)
                        CheckVariable(lVariable.Key, lValues, True, lErrors)
                    Next
                    If lErrors.Count = 0 AndAlso lRequest("SUBCMD") = "VAR_SUBMIT" Then
                        lWorkbook.VariableValues = lValues
                        UpdateSubmitted(lWorkbook)
                        pProvisionalValues.Remove(lWorkbook.Name)
                    End If
                    iCall.Output = Container(lWorkbook, lValues, lWorkbook.VariablesSubmitted, ReportErrors(iCall.Messages, lErrors))
                Case "SET_VALUE"
                    pProvisionalValues(lWorkbook.Name) = MergeValues(lWorkbook, RequestValues(lRequest))
                    iCall.Output = ""
                Case "VAR_PERS_VAR"
                    Dim lVariable As QueryVariable = FindVariable(lWorkbook, VariableName(lRequest("PERS_VAR_NAME")))
                    Dim lErrors As New List(Of BICS_PROV_MESSAGE)
                    If lVariable IsNot Nothing Then
                        Dim lValues As Dictionary(Of String, List(Of Selection)) = RequestValues(lRequest)
                        If Not lValues.ContainsKey(lVariable.Name) Then lValues(lVariable.Name) = New List(Of Selection)
                        CheckVariable(lVariable, lValues, False, lErrors)
                        If lErrors.Count = 0 Then
                            Store.Objects(cPersonalizedKind)(PersonalizationKey(lVariable.Name)) = CopyValues(lValues(lVariable.Name))
                            lWorkbook.VariableValues(lVariable.Name) = CopyValues(lValues(lVariable.Name))
                            UpdateSubmitted(lWorkbook)
                        End If
                    End If
                    iCall.Output = Container(lWorkbook, lWorkbook.VariableValues, lWorkbook.VariablesSubmitted, ReportErrors(iCall.Messages, lErrors))
                Case "VAR_DEL_VAR"
                    Store.Objects(cPersonalizedKind).Remove(PersonalizationKey(VariableName(lRequest("PERS_VAR_NAME"))))
                    iCall.Output = Container(lWorkbook, lWorkbook.VariableValues, lWorkbook.VariablesSubmitted, Nothing)
                Case "VAR_GET_F4_PARAMETERS"
                    iCall.Output = F4Parameters(lWorkbook, VariableName(lRequest("VAR_ID")))
                Case Else
                    iCall.Handled = False
            End Select
        End Sub

        ''' <summary>
        ''' The name in a variable key: the name padded to 30 characters, then the handle.
        ''' </summary>
        Private Shared Function VariableName(ByVal iVarKey As String) As String
            If iVarKey.Length > 30 Then iVarKey = iVarKey.Substring(0, 30)
            Return iVarKey.TrimEnd()
        End Function

        Private Function FindVariable(ByVal iWorkbook As WorkbookState, ByVal iName As String) As QueryVariable
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                If lVariable.Key.Name = iName Then Return lVariable.Key
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The values of the request's value rows (VAR_ID, VAR_VALUE_EXT or VAR_VALUE_LOW_EXT and
        ''' VAR_VALUE_HIGH_EXT, VAR_OPERATOR, VAR_SIGN at one index) by variable name. A variable
        ''' with a row but no value is there with no values.
        ''' </summary>
        Private Shared Function RequestValues(ByVal iRequest As ServerRequest) As Dictionary(Of String, List(Of Selection))
            Dim lResult As New Dictionary(Of String, List(Of Selection))
            For Each lRow As KeyValuePair(Of Integer, String) In iRequest.Rows("VAR_ID")
                Dim lName As String = VariableName(lRow.Value)
                If Not lResult.ContainsKey(lName) Then lResult(lName) = New List(Of Selection)
                Dim lSelection As New Selection
                If iRequest.Rows("VAR_VALUE_LOW_EXT").ContainsKey(lRow.Key) Then
                    lSelection.Low = iRequest("VAR_VALUE_LOW_EXT", lRow.Key)
                    lSelection.High = iRequest("VAR_VALUE_HIGH_EXT", lRow.Key)
                    lSelection.Opt = If(iRequest("VAR_OPERATOR", lRow.Key) <> "", iRequest("VAR_OPERATOR", lRow.Key), If(lSelection.High <> "", "BT", "EQ"))
                    If iRequest("VAR_SIGN", lRow.Key) <> "" Then lSelection.Sign = iRequest("VAR_SIGN", lRow.Key)
                Else
                    lSelection.Low = iRequest("VAR_VALUE_EXT", lRow.Key)
                End If
                If lSelection.Low.Trim() <> "" Then lResult(lName).Add(lSelection)
            Next
            Return lResult
        End Function

        ''' <summary>
        ''' The sent values are the complete set: a variable not sent has no value, except a
        ''' personalized one, which the front end leaves out and which keeps its value. Values of
        ''' names that are no variable of the workbook's queries (a jump's id) stay.
        ''' </summary>
        Private Function MergeValues(ByVal iWorkbook As WorkbookState, ByVal iSent As Dictionary(Of String, List(Of Selection))) As Dictionary(Of String, List(Of Selection))
            Dim lResult As New Dictionary(Of String, List(Of Selection))(iWorkbook.VariableValues)
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                Dim lName As String = lVariable.Key.Name
                Dim lValues As List(Of Selection) = Nothing
                If iSent.TryGetValue(lName, lValues) Then
                    lResult(lName) = lValues
                ElseIf VariablePersonalization(lName) = "" Then
                    lResult.Remove(lName)
                End If
            Next
            Return lResult
        End Function

        Private Shared Function CopyValues(ByVal iValues As List(Of Selection)) As List(Of Selection)
            Return iValues.ConvertAll(Function(s) s.Clone())
        End Function

        ''' <summary>
        ''' Adds an error when a mandatory variable has no value (if asked) or a value is not in
        ''' the master data of its characteristic.
        ''' </summary>
        Private Sub CheckVariable(ByVal iVariable As QueryVariable, ByVal iValues As Dictionary(Of String, List(Of Selection)), ByVal iMandatory As Boolean, ByVal tErrors As List(Of BICS_PROV_MESSAGE))
            Dim lCha As Characteristic = Model.Characteristics(iVariable.Characteristic)
            Dim lValues As List(Of Selection) = Nothing
            Dim lMessages As New BICS_PROV_T_MESSAGE
            If Not iValues.TryGetValue(iVariable.Name, lValues) OrElse lValues.Count = 0 Then
                If iMandatory AndAlso iVariable.Mandatory Then AddMessage(lMessages, "002", iVariable.Text)
            Else
                For Each lSelection As Selection In lValues
                    If lSelection.Opt = "CP" Then Continue For
                    For Each lKey As String In New String() {lSelection.Low, lSelection.High}
                        If lKey <> "" AndAlso Not lCha.Keys.Contains(lKey) Then AddMessage(lMessages, "003", iVariable.Text, lKey, lCha.Text)
                    Next
                Next
            End If
            tErrors.AddRange(lMessages)
        End Sub

        ''' <summary>
        ''' Puts the errors in the call's messages and returns them as the container's message
        ''' rows.
        ''' </summary>
        Private Shared Function ReportErrors(ByVal tMessages As BICS_PROV_T_MESSAGE, ByVal iErrors As List(Of BICS_PROV_MESSAGE)) As XElement
            Dim lRows As New XElement("T_MESSAGE")
            Dim lLine As Integer = 0
            For Each lMessage As BICS_PROV_MESSAGE In iErrors
                tMessages.Add(lMessage)
                lLine += 1
                lRows.Add(E("RSR_XLS_SX_MESSAGE", E("ZEILE", lLine.ToString(CultureInfo.InvariantCulture)), E("MSGTY", lMessage.Msgty), _
                            E("TXTNR", lMessage.Msgno), E("ARBGB", lMessage.Msgid), E("TEXT", lMessage.Text), E("AUTHOR", ""), E("HASLONGTEXT", "X"), _
                            E("MSGV1", lMessage.Msgv1), E("MSGV2", lMessage.Msgv2), E("MSGV3", lMessage.Msgv3), E("MSGV4", lMessage.Msgv4)))
            Next
            Return lRows
        End Function

        ''' <summary>
        ''' The CONTAINER of the workbook's variables with the values given, and the message rows.
        ''' </summary>
        Private Function Container(ByVal iWorkbook As WorkbookState, ByVal iValues As Dictionary(Of String, List(Of Selection)), ByVal iSubmitted As Boolean, ByVal iMessages As XElement) As String
            Dim lState As New WorkbookState With {.Name = iWorkbook.Name, .DataProviders = iWorkbook.DataProviders, .VariableValues = iValues, .VariablesSubmitted = iSubmitted}
            Dim lContainer As XElement = WriteVariableContainer(lState, "CONTAINER")
            If iMessages IsNot Nothing Then lContainer.Element("T_MESSAGE").ReplaceWith(iMessages)
            Return lContainer.ToString(SaveOptions.DisableFormatting)
        End Function

#Region "Personalization"

        Private Function PersonalizationKey(ByVal iVariable As String) As String
            Return User & "/" & iVariable
        End Function

        ''' <summary>
        ''' "V" when the user personalized the variable's values, else "".
        ''' </summary>
        Friend Function VariablePersonalization(ByVal iVariable As String) As String
            Return If(Store.Objects(cPersonalizedKind).ContainsKey(PersonalizationKey(iVariable)), "V", "")
        End Function

        ''' <summary>
        ''' A variable without a value takes the user's personalized values.
        ''' </summary>
        Friend Sub ApplyPersonalizedValues(ByVal iWorkbook As WorkbookState)
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                Dim lStored As Object = Nothing
                Dim lValues As List(Of Selection) = Nothing
                If (Not iWorkbook.VariableValues.TryGetValue(lVariable.Key.Name, lValues) OrElse lValues.Count = 0) AndAlso _
                   Store.Objects(cPersonalizedKind).TryGetValue(PersonalizationKey(lVariable.Key.Name), lStored) Then
                    iWorkbook.VariableValues(lVariable.Key.Name) = CopyValues(CType(lStored, List(Of Selection)))
                End If
            Next
        End Sub

#End Region

#Region "Initialization"

        ''' <summary>
        ''' The variable values INIT brings: the start variant's values for variables without a
        ''' value, then the values the front end set (REQUEST/VAR of each data provider in the
        ''' page, unless they are the rows of its last template) unless the page's state mode says
        ''' to ignore them. Values not in the master data are reported and not taken.
        ''' </summary>
        Friend Sub ApplyInitVariables(ByVal iWorkbook As WorkbookState, ByVal iPage As XElement, ByVal iRequest As ServerRequest, ByVal tMessages As BICS_PROV_T_MESSAGE)
            Dim lVariant As SavedVariant = FindVariant(iRequest("START_VARIANT"))
            If lVariant IsNot Nothing Then
                For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lVariant.Values
                    If Not iWorkbook.VariableValues.ContainsKey(lEntry.Key) Then iWorkbook.VariableValues(lEntry.Key) = CopyValues(lEntry.Value)
                Next
            End If
            If iPage Is Nothing OrElse iPage.Element("T_DATAPROVIDER") Is Nothing OrElse ServerModel.Child(iPage, "STATE_MODE") = "I" Then Return
            Dim lSent As New Dictionary(Of String, List(Of Selection))
            Dim lSetByFrontEnd As Func(Of XElement, Boolean) = Function(p) iWorkbook.DataProvider(ServerModel.Child(p, "NAME")) Is Nothing OrElse _
                                                                      iWorkbook.DataProvider(ServerModel.Child(p, "NAME")).VariableRows <> VariableRowsText(p)
            For Each lRow As XElement In iPage.Element("T_DATAPROVIDER").Elements("RSR_SX_DATAPROVIDER").Where(lSetByFrontEnd).SelectMany(Function(p) p.Descendants("RRX_VAR"))
                Dim lName As String = ServerModel.Child(lRow, "VNAM")
                If Not lSent.ContainsKey(lName) Then lSent(lName) = New List(Of Selection)
                Dim lSelection As Selection = Selection.FromRange(lRow)
                ' SetVariables puts the same rows into the request of every data provider.
                If lSelection Is Nothing OrElse lSent(lName).Exists(Function(s) s.Low = lSelection.Low) Then Continue For
                lSent(lName).Add(lSelection)
            Next
            Dim lErrors As New List(Of BICS_PROV_MESSAGE)
            For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lSent
                Dim lVariable As QueryVariable = FindVariable(iWorkbook, lEntry.Key)
                If lVariable Is Nothing Then Continue For
                Dim lCount As Integer = lErrors.Count
                CheckVariable(lVariable, lSent, False, lErrors)
                If lErrors.Count = lCount Then iWorkbook.VariableValues(lEntry.Key) = lEntry.Value
            Next
            ReportErrors(tMessages, lErrors)
        End Sub

        ''' <summary>
        ''' The variable rows (RRX_VAR) under the element as one text.
        ''' </summary>
        Friend Shared Function VariableRowsText(ByVal iElement As XElement) As String
            Return String.Join(";", iElement.Descendants("RRX_VAR").Select(Function(r) String.Join(" ", ServerModel.Child(r, "VNAM"), ServerModel.Child(r, "SIGN"), _
                                                                                                       ServerModel.Child(r, "OPT"), ServerModel.Child(r, "LOW"), ServerModel.Child(r, "HIGH"))))
        End Function

#End Region

#Region "Value help"

        ''' <summary>
        ''' F4_PARAMETERS of a variable: its characteristic, InfoProvider and hierarchies, and as
        ''' selection the query's fixed filters and the values the other variables have (the
        ''' provisional ones when SET_VALUE sent some).
        ''' </summary>
        Private Function F4Parameters(ByVal iWorkbook As WorkbookState, ByVal iName As String) As String
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                If lVariable.Key.Name <> iName Then Continue For
                Dim lCha As Characteristic = Model.Characteristics(lVariable.Key.Characteristic)
                Dim lHierarchies As New XElement("VAR_TX_HIERARCHY")
                For Each lHierarchy As Hierarchy In lCha.Hierarchies
                    lHierarchies.Add(E("RRX_XLS_DIM", E("IOBJNM", lCha.Name), E("HIENM", lHierarchy.Name), E("VERSION", ""), E("DATETO", "99991231"), _
                                       E("HIENMFLAG", ""), E("VERSIONFLAG", ""), E("DATETOFLAG", ""), E("HIESID", Sids.Sid(lHierarchy.Name)), E("SVER", "")))
                Next
                Dim lRestrictions As New Dictionary(Of String, List(Of Selection))
                For Each lFilter As KeyValuePair(Of String, String) In lVariable.Value.Filters
                    lRestrictions(lFilter.Key) = New List(Of Selection)(New Selection() {New Selection With {.Low = lFilter.Value}})
                Next
                Dim lValues As Dictionary(Of String, List(Of Selection)) = Nothing
                If Not pProvisionalValues.TryGetValue(iWorkbook.Name, lValues) Then lValues = iWorkbook.VariableValues
                For Each lOther As QueryVariable In lVariable.Value.Variables
                    Dim lSelections As List(Of Selection) = Nothing
                    If lOther.Characteristic <> lCha.Name AndAlso lValues.TryGetValue(lOther.Name, lSelections) AndAlso lSelections.Count > 0 Then
                        lRestrictions(lOther.Characteristic) = lSelections
                    End If
                Next
                Dim lSelDr As New XElement("VAR_TX_SELDR")
                Dim lNumber As Integer = 0
                For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lRestrictions
                    Dim lRanges As New XElement("RANGE")
                    For Each lSelection As Selection In lEntry.Value
                        lRanges.Add(E("RRRANGESID", E("SIGN", lSelection.Sign), E("OPT", lSelection.Opt), E("LOW", lSelection.Low), E("HIGH", lSelection.High), _
                                      E("SIDLOW", Sids.Sid(lSelection.Low)), E("SIDHIGH", If(lSelection.High = "", 0, Sids.Sid(lSelection.High))), _
                                      E("LOWFLAG", ""), E("HIGHFLAG", ""), E("KEYFL", "X")))
                    Next
                    lNumber += 1
                    lSelDr.Add(E("RSDD_SX_SELDR", E("FEMS", "0"), E("CHANM", lEntry.Key), E("CHANMID", lNumber), E("SID", "0"), _
                                 E("SELTYP", "R"), E("CUM_USED", ""), E("NCUM_USED", ""), E("FEMSN", "0"), E("FDIBFL", ""), E("CONSTSEL", ""), _
                                 E("STRUC", ""), E("LOCK", ""), E("EQSID"), E("NODEDR", E("NODEDR")), E("RANGE", E("KEYFL1", "X"), lRanges), E("TABLDR")))
                Next
                Return E("F4_PARAMETERS", E("VAR_ID", E("VNAM", iName), E("HANDLE", "0001")), E("IOBJNM", lCha.Name), E("F4_TYPE", "M"), _
                         E("F4_MODE", "P"), E("PRSNT1", "E"), E("INFOPROV", lVariable.Value.InfoProvider), _
                         E("KEY_DATE", DateTime.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture)), lHierarchies, lSelDr).ToString(SaveOptions.DisableFormatting)
            Next
            Return ""
        End Function

#End Region

#Region "Variants"

        Private Function FindVariant(ByVal iName As String) As SavedVariant
            Dim lVariant As Object = Nothing
            If Store.Objects(cVariantKind).TryGetValue(If(iName, ""), lVariant) Then Return CType(lVariant, SavedVariant)
            Return Nothing
        End Function

        Private Function DefaultVariantKey(ByVal iRequest As ServerRequest) As String
            Return User & "/" & iRequest("APPTYPE") & "/" & iRequest("APPNAME")
        End Function

        ''' <summary>
        ''' Takes the workbook's current values into the variant, all but the excluded variables
        ''' (EXCLUDE_VAR), with the data provider each variable belongs to.
        ''' </summary>
        Private Sub TakeValues(ByVal iVariant As SavedVariant, ByVal iWorkbook As WorkbookState, ByVal iRequest As ServerRequest)
            Dim lExcluded As New List(Of String)(iRequest.Rows("EXCLUDE_VAR").Values)
            iVariant.Values.Clear()
            iVariant.DataProviders.Clear()
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                For Each lVariable As QueryVariable In lDp.Query.Variables
                    Dim lValues As List(Of Selection) = Nothing
                    If lExcluded.Contains(lVariable.Name) OrElse iVariant.Values.ContainsKey(lVariable.Name) OrElse _
                       Not iWorkbook.VariableValues.TryGetValue(lVariable.Name, lValues) Then Continue For
                    iVariant.Values(lVariable.Name) = CopyValues(lValues)
                    iVariant.DataProviders(lVariable.Name) = lDp.Name
                Next
            Next
        End Sub

        Private Sub HandleVariants(ByVal iCall As ServerCall)
            Dim lRequest As ServerRequest = iCall.Request
            Dim lVariants As Dictionary(Of String, Object) = Store.Objects(cVariantKind)
            Dim lVariant As SavedVariant = FindVariant(lRequest("OBJNM"))
            Select Case iCall.Command
                Case "GET_VARIANT_CATALOG"
                    Dim lCatalog As New XElement("T_CATALOG")
                    For Each lEntry As Object In lVariants.Values
                        Dim lSaved As SavedVariant = CType(lEntry, SavedVariant)
                        If lSaved.AppType = lRequest("APPTYPE") AndAlso lSaved.AppName = lRequest("APPNAME") Then
                            lCatalog.Add(E("RSR_S_PARA_CATALOG", E("PARAMNM", lSaved.Name), E("TXTLG", lSaved.Text), E("PERSONAL", Flag(lSaved.Owner = User))))
                        End If
                    Next
                    iCall.Output = E("VARIANTS", lCatalog).ToString(SaveOptions.DisableFormatting)
                Case "SAVE_VARIANT", "CHANGE_VARIANT"
                    If lVariant Is Nothing Then
                        If iCall.Command = "CHANGE_VARIANT" Then Return
                        Dim lName As String = lRequest("OBJNM")
                        If lName = "" Then
                            Dim lNumber As Integer = 1
                            Do While lVariants.ContainsKey("VARIANT_" & lNumber.ToString(CultureInfo.InvariantCulture))
                                lNumber += 1
                            Loop
                            lName = "VARIANT_" & lNumber.ToString(CultureInfo.InvariantCulture)
                        End If
                        lVariant = New SavedVariant With {.Name = lName, .Owner = User}
                        lVariants(lName) = lVariant
                    End If
                    lVariant.Text = lRequest("TEXT")
                    lVariant.AppType = lRequest("APPTYPE")
                    lVariant.AppName = lRequest("APPNAME")
                    TakeValues(lVariant, Workbook(lRequest("WORKBOOK_NAME")), lRequest)
                    If iCall.Command = "SAVE_VARIANT" Then iCall.Output = E("OUTPUT", E("PARAMNM", lVariant.Name)).ToString(SaveOptions.DisableFormatting)
                Case "DELETE_VARIANT"
                    lVariants.Remove(lRequest("OBJNM"))
                Case "CHECK_EDIT_VARIANT"
                    iCall.Output = E("OUTPUT", E("EDIT_AUTHORISATION", Flag(lVariant Is Nothing OrElse lVariant.Owner = User)), _
                                     E("EXISTS", Flag(lVariant IsNot Nothing))).ToString(SaveOptions.DisableFormatting)
                Case "GET_VARIANT"
                    If lVariant Is Nothing Then Return
                    Dim lVars As New XElement("T_VARS")
                    For Each lEntry As KeyValuePair(Of String, String) In lVariant.DataProviders
                        lVars.Add(E("item", E("VNAM", lEntry.Key), E("DATA_PROV", lEntry.Value)))
                    Next
                    iCall.Output = E("VARIANT", E("values", lVars)).ToString(SaveOptions.DisableFormatting)
                Case "SET_VARIANT"
                    If lVariant Is Nothing Then Return
                    Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
                    For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lVariant.Values
                        lWorkbook.VariableValues(lEntry.Key) = CopyValues(lEntry.Value)
                    Next
                    UpdateSubmitted(lWorkbook)
                Case "SET_VARIANT_VALUES"
                    If lVariant Is Nothing Then Return
                    Dim lWorkbook As WorkbookState = Workbook(lRequest("WORKBOOK_NAME"))
                    Dim lValues As New Dictionary(Of String, List(Of Selection))(lWorkbook.VariableValues)
                    For Each lEntry As KeyValuePair(Of String, List(Of Selection)) In lVariant.Values
                        lValues(lEntry.Key) = CopyValues(lEntry.Value)
                    Next
                    iCall.Output = Container(lWorkbook, lValues, False, Nothing)
                Case "GET_DEFAULT_VARIANT"
                    Dim lName As Object = Nothing
                    If Not Store.Objects(cDefaultVariantKind).TryGetValue(DefaultVariantKey(lRequest), lName) OrElse FindVariant(CStr(lName)) Is Nothing Then lName = ""
                    iCall.Output = E("OUTPUT", E("PARAMNM", lName)).ToString(SaveOptions.DisableFormatting)
                Case "SET_DEFAULT_VARIANT"
                    If lRequest("OBJNM") = "" Then
                        Store.Objects(cDefaultVariantKind).Remove(DefaultVariantKey(lRequest))
                    Else
                        Store.Objects(cDefaultVariantKind)(DefaultVariantKey(lRequest)) = lRequest("OBJNM")
                    End If
                Case Else
                    iCall.Handled = False
            End Select
        End Sub

#End Region

    End Class

End Namespace
