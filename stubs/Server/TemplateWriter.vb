' Writes the stand-in back-end server's answers in the XML the front end reads: the PAGE of a
' GET_TEMPLATE (data providers with their dimensions, members, filters, conditions, exceptions,
' cells, properties and state) and the variable CONTAINER.

Namespace BackendStandIn

    Partial Public Class BackendServer

        Private Const cNoMember As String = "0000000000000000000000000"

        Private Shared Function E(ByVal iName As String, ByVal ParamArray iContent As Object()) As XElement
            Return New XElement(iName, iContent)
        End Function

        Private Shared Function Flag(ByVal iValue As Boolean) As String
            Return If(iValue, "X", "")
        End Function

        ''' <summary>
        ''' The PAGE of the workbook with the data providers asked for (all when the list is
        ''' empty).
        ''' </summary>
        Friend Function WritePage(ByVal iWorkbook As WorkbookState, ByVal iDataProviders As ICollection(Of String)) As String
            Dim lProviders As New XElement("T_DATAPROVIDER")
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                If iDataProviders.Count = 0 OrElse iDataProviders.Contains(lDp.Name) Then
                    lProviders.Add(WriteDataProvider(iWorkbook, lDp))
                End If
            Next
            Dim lPage As XElement = E("PAGE", E("PAGENO", "1"), E("VERSION", "1"), lProviders, _
                                      WriteVariableContainer(iWorkbook, "S_VARIABLECONTAINER"), _
                                      E("T_MESSAGES"), E("T_PROPERTIES"), _
                                      E("BUFFER_CONTAINS_DATA", Flag(BufferContainsData(iWorkbook))))
            Return lPage.ToString(SaveOptions.DisableFormatting)
        End Function

        Private Function WriteDataProvider(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState) As XElement
            Dim lProvider As InfoProvider = Model.InfoProviders(iDp.Query.InfoProvider)
            Return E("RSR_SX_DATAPROVIDER", E("NAME", iDp.Name), WriteRequest(iWorkbook, iDp), _
                     E("PROFF", Flag(iDp.ResultOffline)), E("RQV", Flag(iDp.ReferenceView)), _
                     E("QUERY", iDp.Query.Name), E("QUERY_VIEW", iDp.ViewId), E("QUERY_VIEW_TEXT", iDp.ViewText), _
                     E("INFOCUBE", lProvider.Name), E("GENUNIID", iDp.GenUniId), E("INFOCUBETEXT", lProvider.Text), _
                     E("POSITION", iDp.Position.ToString(CultureInfo.InvariantCulture)))
        End Function

        Private Function WriteRequest(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState) As XElement
            Dim lNav As NavigationState = iDp.Navigation
            Dim lDims As New XElement("DIM")
            Dim lMems As New XElement("MEM")
            Dim lCons As New XElement("CON")
            Dim lFacs As New XElement("FAC")
            Dim lAtrs As New XElement("ATR")
            Dim lCels As New XElement("CEL")
            Dim lKids As New XElement("KID")
            For Each lDimension As DimensionState In lNav.Dimensions.Values
                lDims.Add(WriteDimension(iDp, lDimension))
                If lDimension.Filters.Count > 0 AndAlso Not lDimension.IsStructure Then
                    Dim lId As String = "FILTER_" & lDimension.Name
                    lCons.Add(E("RRX_CON", E("ELTUID", lId), E("DESCRIPTION", ""), E("ACTIVE", "X"), E("CONTYPE", "3"), E("IOBJNM", lDimension.Name)))
                    Dim lCha As Characteristic = Model.Characteristics(lDimension.Name)
                    Dim lTerm As Integer = 0
                    For Each lSelection As Selection In lDimension.Filters
                        lTerm += 1
                        lFacs.Add(E("RRX_FAC", E("ELTUID", lId), E("IOBJNM", lDimension.Name), E("TERM", lTerm.ToString("000", CultureInfo.InvariantCulture)), _
                                    E("FACTOR", "1"), E("SIGN", lSelection.Sign), E("OPT", lSelection.Opt), _
                                    E("LOW", lSelection.Low), E("HIGH", lSelection.High), E("LOWEXT", lSelection.Low), E("HIGHEXT", lSelection.High), _
                                    E("LOWFLAG", "0"), E("HIGHFLAG", "0"), _
                                    E("LOWTXTLG", NodeOrValueText(lCha, lSelection.Low)), E("HIGHTXTLG", If(lSelection.High = "", "", NodeOrValueText(lCha, lSelection.High)))))
                    Next
                End If
                If Not lDimension.IsStructure Then
                    Dim lCha As Characteristic = Model.Characteristics(lDimension.Name)
                    Dim lPosition As Integer = 0
                    For Each lAttribute As String In lCha.AttributeNames
                        lPosition += 1
                        Dim lShown As Integer = lDimension.ShownAttributes.IndexOf(lAttribute)
                        Dim lPresentation As String = Nothing
                        If Not lDimension.AttributePresentation.TryGetValue(lAttribute, lPresentation) Then lPresentation = "1"
                        Dim lText As String = lAttribute
                        If Model.Characteristics.ContainsKey(lAttribute) Then lText = Model.Characteristics(lAttribute).Text
                        lAtrs.Add(E("RRX_ATR", E("IOBJNM", lDimension.Name), E("ATTRINM", lAttribute), E("ATTRITXT", lText), _
                                    E("POSIT", If(lShown >= 0, lShown + 1, lPosition).ToString(CultureInfo.InvariantCulture)), _
                                    E("HIDDEN", Flag(lShown < 0)), E("IOBJPRSNT", lPresentation), E("ELTUID", lDimension.Name & "__" & lAttribute)))
                    Next
                End If
            Next
            Dim lPosit As Integer = 0
            Dim lKid As Integer = 0
            For Each lMember As StructureMember In lNav.Members
                lPosit += 1
                Dim lType As String = If(lMember.IsLocal, "C", If(lMember.Steps IsNot Nothing, "F", "S"))
                lMems.Add(E("RSR_XLS_S_MEM", E("IOBJNM", iDp.Query.StructureName), E("CHAVL", lMember.Name), E("CHAVLTXT", lMember.Text), _
                            E("POSIT", lPosit.ToString(CultureInfo.InvariantCulture)), E("HIDDEN", If(lMember.Hidden, "Y", "")), _
                            E("MEM_TYPE", lType), E("PARENT", ""), E("DRILLSTATE", ""), E("HASDEFAULTDOCU", ""), E("MAPNAME", ""), _
                            E("BASED_ON_TLOGO", If(lMember.KeyFigure <> "", "IOBJ", If(lMember.IsLocal, "", "ELEM"))), E("BASED_ON_OBJNM", lMember.KeyFigure)))
                If lMember.IsLocal Then
                    WriteFormula(lMember, lCons, lFacs)
                End If
                lKid += 1
                Dim lSettings As CellSettings = lNav.Settings(lMember.Name)
                lCels.Add(E("RRX_CEL", E("ELTUID1", lMember.Name), E("ELTUID2", cNoMember), _
                            E("NUM_SCALE", If(lSettings.Scaling < 0, "", lSettings.Scaling.ToString(CultureInfo.InvariantCulture))), _
                            E("NUM_PREC", If(lSettings.Decimals < 0, "", lSettings.Decimals.ToString(CultureInfo.InvariantCulture))), _
                            E("EMPHASIS", Flag(lSettings.Emphasis)), E("PLEVEL", lSettings.ResultCalculation), E("CUMUL", Flag(lSettings.Cumulated)), _
                            E("LAGGR", lSettings.ValueCalculation), E("NSUBR", lSettings.ListCalculationScope), E("KID", lKid.ToString(CultureInfo.InvariantCulture)), _
                            E("FLAT_S_TYP", If(lNav.ValueSortMember = lMember.Name, "W", "")), E("FLAT_S_DIR", If(lNav.ValueSortMember = lMember.Name, lNav.ValueSortDirection, ""))))
                lKids.Add(E("RSR_XLS_S_KID", E("ELTUID1", lMember.Name), E("ELTUID2", cNoMember), E("KID", lKid.ToString(CultureInfo.InvariantCulture)), _
                            E("INPUTABLE", Flag(iDp.Query.InputReady AndAlso lMember.KeyFigure <> ""))))
            Next
            For Each lDefinition As Definition In lNav.Definitions
                WriteDefinition(iDp, lDefinition, lCons, lFacs)
            Next
            Return E("REQUEST", lDims, lMems, lCons, lFacs, lAtrs, lCels, E("DRILL"), WriteProperties(iDp), WriteVariableRows(iWorkbook, iDp), _
                     E("HANDLE", iDp.Handle.ToString("0000", CultureInfo.InvariantCulture)), WriteState(iDp), WriteReceivers(iDp.Query, "RECIEVER"), lKids)
        End Function

        ''' <summary>
        ''' The receivers of the query (its receiver elements) as rows under an element of the name.
        ''' </summary>
        Friend Function WriteReceivers(ByVal iQuery As QueryDefinition, ByVal iElementName As String) As XElement
            Dim lReceivers As New XElement(iElementName)
            Dim lNumber As Integer = 0
            For Each lReceiver As XElement In iQuery.Receivers
                lNumber += 1
                lReceivers.Add(E("RSR_XLS_S_RECIEVER", E("NODEKEY", lNumber.ToString(CultureInfo.InvariantCulture)), E("PARENT", ""), E("IS_FOLDER", ""), _
                                 E("RECEIVER", lNumber.ToString(CultureInfo.InvariantCulture)), E("TYPE", "Q"), _
                                 E("TECHNM", ServerModel.Attr(lReceiver, "query")), E("TEXT", ServerModel.Attr(lReceiver, "text"))))
            Next
            Return lReceivers
        End Function

        Private Function NodeOrValueText(ByVal iCha As Characteristic, ByVal iKey As String) As String
            For Each lHierarchy As Hierarchy In iCha.Hierarchies
                Dim lNode As HierarchyNode = lHierarchy.Root.Find(iKey)
                If lNode IsNot Nothing Then Return lNode.Text
            Next
            Return iCha.TextOf(iKey)
        End Function

        Private Function WriteDimension(ByVal iDp As DataProviderState, ByVal iDimension As DimensionState) As XElement
            Dim lDim As New XElement("RRX_XLS_DIM")
            Dim lText As String
            Dim lHierarchies As New XElement("HRYS")
            Dim lLevels As New XElement("TLEVELS")
            Dim lNodeTypes As New XElement("HRY_TYPES")
            Dim lMaxLevel As Integer = 0
            If iDimension.IsStructure Then
                lText = iDp.Query.StructureText
            Else
                Dim lCha As Characteristic = Model.Characteristics(iDimension.Name)
                lText = lCha.Text
                For Each lHierarchy As Hierarchy In lCha.Hierarchies
                    lHierarchies.Add(E("RSR_XLS_S_HRY", E("HIENM", lHierarchy.Name), E("DATETO", "99991231"), E("VERSION", ""), E("TEXT", lHierarchy.Text)))
                Next
                Dim lActive As Hierarchy = lCha.FindHierarchy(iDimension.HierarchyName)
                If lActive IsNot Nothing Then
                    lMaxLevel = Depth(lActive.Root)
                    For lLevel As Integer = 1 To lMaxLevel
                        lLevels.Add(E("RSHIELVT", E("HIEID", lActive.Name), E("OBJVERS", "A"), E("LANGU", "E"), _
                                      E("TLEVEL", lLevel.ToString(CultureInfo.InvariantCulture)), E("TXTSH", "Level " & lLevel.ToString(CultureInfo.InvariantCulture))))
                    Next
                    lNodeTypes.Add(E("RRX_HRY_TYPES", E("IOBJNM", iDimension.Name), E("CHANMID", "1"), E("IOBJTXT", "Hierarchy Node"), E("TYP", "T"), _
                                     E("TLEVEL", ""), E("NTYPEID", "1"), E("NCHANM", "0HIER_NODE"), E("CHAPRSNT", NodePresentation(iDimension, "0HIER_NODE")), _
                                     E("OFFLAG", ""), E("REFTYPE", "")))
                    lNodeTypes.Add(E("RRX_HRY_TYPES", E("IOBJNM", iDimension.Name), E("CHANMID", "2"), E("IOBJTXT", lCha.Text), E("TYP", "C"), _
                                     E("TLEVEL", ""), E("NTYPEID", "2"), E("NCHANM", iDimension.Name), E("CHAPRSNT", NodePresentation(iDimension, iDimension.Name)), _
                                     E("OFFLAG", ""), E("REFTYPE", "")))
                End If
            End If
            Dim lSortType As String = iDimension.SortType
            lDim.Add(E("IOBJNM", iDimension.Name), E("IOBJTXT", lText), E("SUMABLE", Flag(Not iDimension.IsStructure)), _
                     E("IS_STRUCTURE", Flag(iDimension.IsStructure)), E("AXIS", iDimension.Axis), _
                     E("POSIT", iDimension.Position.ToString(CultureInfo.InvariantCulture)), E("CHAVL_EXT", ""), E("CHAVL_TXT", ""), E("CHAVL", ""), _
                     E("NODE_IOBJNM", ""), E("CUMUL", Flag(iDimension.Cumulation)), E("PLEVEL", ""), E("NOSUMS", iDimension.Suppression), _
                     E("IOBJPRSNT", If(iDimension.IsStructure, "", iDimension.Presentation)), _
                     E("STRT_LVL", iDimension.DrillLevel.ToString(CultureInfo.InvariantCulture)), E("HRY_ACTIVE", Flag(iDimension.HierarchyActive)), _
                     E("HIENM", iDimension.HierarchyName), E("VERSION", ""), E("DATETO", If(iDimension.HierarchyName = "", "", "99991231")), _
                     E("S_TYP", lSortType), E("S_OBJ", iDimension.SortObject), E("S_DIR", iDimension.SortDirection), _
                     E("HS_TYP", lSortType), E("HS_OBJ", iDimension.SortObject), E("HS_DIR", iDimension.SortDirection), _
                     E("CONTAINS_KYF", Flag(iDimension.IsStructure)), _
                     E("ACTIVE_SELECTION", ActiveSelection(iDimension)), E("ACTIVE_CONDITION", ActiveCondition(iDp, iDimension)), E("HRY_NODE_POSIT", ""), _
                     E("ELTUID", iDimension.Name), E("FLAG2", ""), lLevels, _
                     E("MAXTLEVEL", lMaxLevel.ToString(CultureInfo.InvariantCulture)), E("MINTLEVEL", If(lMaxLevel > 0, "1", "0")), _
                     lHierarchies, lNodeTypes, E("HIESID", "0"), E("SVER", ""), E("TXTSHFL", "X"), E("TXTMDFL", "X"), E("TXTLGFL", "X"), _
                     E("RS_ACCESS_MODE", iDimension.ResultAccess), E("SELECTION_MODE", ""), E("MEMBER_ACCESS_MODE", "Q"), E("HIER_DIS", ""), _
                     E("DETAIL_ON_SELECTION", Flag(iDimension.DetailOnSelection)), E("HIERACTTP", ""))
            Return lDim
        End Function

        Private Shared Function NodePresentation(ByVal iDimension As DimensionState, ByVal iNodeType As String) As String
            Dim lCode As String = Nothing
            If iDimension.NodePresentation.TryGetValue(iNodeType, lCode) Then Return lCode
            Return "1"
        End Function

        Private Shared Function Depth(ByVal iNode As HierarchyNode) As Integer
            Dim lDepth As Integer = 1
            For Each lChild As HierarchyNode In iNode.Children
                lDepth = Math.Max(lDepth, 1 + Depth(lChild))
            Next
            Return lDepth
        End Function

        ''' <summary>
        ''' 1 for one value selected, X for several, "" for none.
        ''' </summary>
        Private Shared Function ActiveSelection(ByVal iDimension As DimensionState) As String
            If iDimension.IsStructure OrElse iDimension.Filters.Count = 0 Then Return ""
            If iDimension.Filters.Count = 1 AndAlso iDimension.Filters(0).Sign = "I" AndAlso iDimension.Filters(0).Opt = "EQ" Then Return "1"
            Return "X"
        End Function

        ''' <summary>
        ''' A local formula: a CON row of type 4 and one FAC row per step of its term.
        ''' </summary>
        Private Sub WriteFormula(ByVal iMember As StructureMember, ByVal iCons As XElement, ByVal iFacs As XElement)
            iCons.Add(E("RRX_CON", E("ELTUID", iMember.Name), E("DESCRIPTION", iMember.Text), E("ACTIVE", "X"), E("CONTYPE", "4"), E("IOBJNM", "")))
            For Each lStep As FormulaStep In iMember.Steps
                iFacs.Add(E("RRX_FAC", E("ELTUID", iMember.Name), E("IOBJNM", ""), E("TERM", "1"), _
                            E("FACTOR", lStep.Number.ToString(CultureInfo.InvariantCulture)), E("ATTRINM", lStep.Operator), _
                            E("LOW", lStep.Operand1), E("LOWEXT", lStep.Type1), E("HIGH", lStep.Operand2), E("HIGHEXT", lStep.Type2), _
                            E("LOWTXTLG", ""), E("HIGHTXTLG", "")))
            Next
        End Sub

        ''' <summary>
        ''' A condition (CON type 1) or exception (CON type 2) with its FAC rows: one 1VALUE row
        ''' per term, a 1STRUC row naming the structure member of each term of a condition (one
        ''' for the whole exception, which reads more than two as none) and, for an exception,
        ''' one row per characteristic restriction.
        ''' </summary>
        Private Sub WriteDefinition(ByVal iDp As DataProviderState, ByVal iDefinition As Definition, ByVal iCons As XElement, ByVal iFacs As XElement)
            Dim lCharacteristics As List(Of String) = iDefinition.Characteristics
            If iDefinition.Kind = "2" OrElse lCharacteristics.Count = 0 Then lCharacteristics = New List(Of String)(New String() {""})
            For Each lCharacteristic As String In lCharacteristics
                iCons.Add(E("RRX_CON", E("ELTUID", iDefinition.Id), E("DESCRIPTION", iDefinition.Description), E("ACTIVE", Flag(iDefinition.Active)), _
                            E("CONTYPE", iDefinition.Kind), E("EXCABSREL", iDefinition.AbsoluteOrRelative), E("IOBJNM", lCharacteristic), _
                            E("STATIC", Flag(iDefinition.IsStatic)), E("EXC_NO_DISP_CELL", ""), E("EXC_DISP_TUPLE", ""), _
                            E("EXC_AFT_LISTCALC", Flag(iDefinition.AfterListCalculation)), E("COND_DISP_SUB_RESULTS", ""), E("COND_DISP_OTHERS", "")))
            Next
            Dim lTerm As Integer = 0
            For Each lDefinitionTerm As DefinitionTerm In iDefinition.Terms
                lTerm += 1
                Dim lTermKey As String = lTerm.ToString("000", CultureInfo.InvariantCulture)
                iFacs.Add(E("RRX_FAC", E("ELTUID", iDefinition.Id), E("IOBJNM", "1VALUE"), E("TERM", lTermKey), E("FACTOR", "1"), _
                            E("SIGN", "I"), E("OPT", lDefinitionTerm.Opt), E("LOW", lDefinitionTerm.Low), E("HIGH", lDefinitionTerm.High), _
                            E("LOWEXT", lDefinitionTerm.Low), E("HIGHEXT", lDefinitionTerm.High), E("LOWTXTLG", ""), E("HIGHTXTLG", ""), _
                            E("ALERTLEVEL", If(iDefinition.Kind = "2", lDefinitionTerm.AlertLevel, ""))))
                If lDefinitionTerm.Member <> "" AndAlso (iDefinition.Kind = "1" OrElse lTerm = 1) Then
                    iFacs.Add(E("RRX_FAC", E("ELTUID", iDefinition.Id), E("IOBJNM", "1STRUC"), E("TERM", lTermKey), E("FACTOR", "1"), _
                                E("ATTRINM", iDp.Query.StructureName), E("LOW", lDefinitionTerm.Member), E("ALERTLEVEL", "00")))
                End If
            Next
            For Each lRestriction As KeyValuePair(Of String, String) In iDefinition.Restrictions
                lTerm += 1
                iFacs.Add(E("RRX_FAC", E("ELTUID", iDefinition.Id), E("IOBJNM", lRestriction.Key), E("TERM", lTerm.ToString("000", CultureInfo.InvariantCulture)), _
                            E("FACTOR", "1"), E("OPT", lRestriction.Value), E("LOWEXT", If(iDefinition.RestrictionValues.ContainsKey(lRestriction.Key), iDefinition.RestrictionValues(lRestriction.Key), "")), _
                            E("ALERTLEVEL", "00")))
            Next
        End Sub

        Private Function WriteProperties(ByVal iDp As DataProviderState) As XElement
            Dim lQuery As QueryDefinition = iDp.Query
            Dim lValues As New Dictionary(Of String, String)
            lValues("0000010004") = lQuery.Name
            lValues("0000010003") = lQuery.InfoProvider
            lValues("0000010002") = lQuery.Name
            lValues("0000009001") = lQuery.Text
            lValues("0000010005") = lQuery.Author
            lValues("0000010006") = lQuery.Author
            lValues("0000010007") = DateTime.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            lValues("0000010008") = "20250101120000"
            lValues("0000010010") = iDp.LastRefreshed.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            lValues("0000010011") = User
            lValues("0000000010") = ""
            lValues("0000000100") = ""
            lValues("0000000101") = ""
            lValues("0000000102") = "1"
            lValues("0000000104") = "1"
            lValues("0000000108") = ""
            lValues("0000000109") = "0"
            lValues("0000000113") = ""
            lValues("0000000112") = "3"
            lValues("0000000040") = ""
            lValues("0000000041") = ""
            lValues("0000000042") = "0"
            lValues("0000000043") = "0"
            lValues("0000000256") = "0"
            lValues("0000005000") = If(iDp.InputMode, "", "X")
            For Each lEntry As KeyValuePair(Of String, String) In iDp.Navigation.Properties
                lValues(lEntry.Key) = lEntry.Value
            Next
            Dim lProperties As New XElement("PRPTIES")
            For Each lEntry As KeyValuePair(Of String, String) In lValues
                lProperties.Add(E("RRX_PROPERTIES", E("ID", lEntry.Key), E("VALUE", If(lEntry.Value, ""))))
            Next
            Return lProperties
        End Function

        Private Function WriteState(ByVal iDp As DataProviderState) As XElement
            Dim lNav As NavigationState = iDp.Navigation
            Dim lCount As Func(Of String, Boolean, Integer) = Function(iAxis, iStructure) lNav.AxisDimensions(iAxis).FindAll(Function(d) d.IsStructure = iStructure).Count
            Return E("STATE", E("TEMP_QUERY", "0"), E("INPUTMODE", If(iDp.InputMode, "1", "0")), E("FLAT_LIST", PropertyFlag(iDp, "0000000010")), E("CURKZ", ""), _
                     E("SRDATE", iDp.LastRefreshed.ToString("yyyyMMdd", CultureInfo.InvariantCulture)), E("PERIV", ""), E("SUPPRESS_MESSAGE_LIST", ""), _
                     E("SUMPOSIT_ROWS", "1"), E("SUMPOSIT_COLUMNS", "1"), E("UHRY_ACTIVE_ROWS", PropertyFlag(iDp, "0000000040")), E("UHRY_ACTIVE_COLUMNS", PropertyFlag(iDp, "0000000041")), _
                     E("N_CHARS_ON_ROWS", lCount("Y", False)), E("N_CHARS_ON_COLS", lCount("X", False)), _
                     E("N_STRUC_ON_ROWS", lCount("Y", True)), E("N_STRUC_ON_COLS", lCount("X", True)), _
                     E("SHOW_DOCUMENTS_META", PropertyFlag(iDp, "0000000021")), E("SHOW_DOCUMENTS_MAST", PropertyFlag(iDp, "0000000022")), _
                     E("SHOW_DOCUMENTS_DATA", PropertyFlag(iDp, "0000000023")), _
                     E("STRUC1_IOBJNM", iDp.Query.StructureName), E("STRUC2_IOBJNM", ""), _
                     E("NEW_ROWS", Flag(iDp.InputMode)), E("INVALID", ""), E("ISNOTDIRTY", ""), E("HAS_DYN_RRI", Flag(iDp.Query.Receivers.Count > 0)))
        End Function

        ''' <summary>
        ''' The variables of the workbook's queries with their current values.
        ''' </summary>
        Friend Function WriteVariableContainer(ByVal iWorkbook As WorkbookState, ByVal iElementName As String) As XElement
            Dim lDefinitions As New XElement("T_DEFINITION")
            Dim lValues As New XElement("T_VALUE")
            Dim lNecessary As Boolean = False
            For Each lVariable As KeyValuePair(Of QueryVariable, QueryDefinition) In WorkbookVariables(iWorkbook)
                Dim lVar As QueryVariable = lVariable.Key
                Dim lCha As Characteristic = Model.Characteristics(lVar.Characteristic)
                Dim lVarId As XElement = E("VAR_ID", E("VNAM", lVar.Name), E("HANDLE", "0001"))
                lDefinitions.Add(E("RSR_S_VARIABLE_DEFINITION", lVarId, E("HANDLE", "0001"), E("VARTYP", "1"), E("VPARSEL", lVar.Selection), _
                                   E("ENTRYTP", If(lVar.Mandatory, "1", "0")), E("VNAM", lVar.Name), E("VTXT", lVar.Text), E("HELP_AVAIL", "X"), _
                                   E("IOBJNM", lCha.Name), E("IOBJTXT", lCha.Text), E("QTITLE", lVariable.Value.Text), _
                                   E("OUTPUTLEN", "30"), E("DATATP", "CHAR"), E("PERSONALIZED", VariablePersonalization(lVar.Name)), E("DYNCHANGE", ""), E("PRSNT1", "E")))
                Dim lRanges As New XElement("VALUES")
                Dim lSelections As List(Of Selection) = Nothing
                If iWorkbook.VariableValues.TryGetValue(lVar.Name, lSelections) Then
                    For Each lSelection As Selection In lSelections
                        Dim lLowText As String = lCha.TextOf(lSelection.Low)
                        lRanges.Add(E("RSRRANGEEXT", E("SIGN", lSelection.Sign), E("OPT", lSelection.Opt), E("LOW", lSelection.Low), E("LOW_EXT", lSelection.Low), _
                                      E("HIGH", lSelection.High), E("HIGH_EXT", lSelection.High), E("LOWTXT", lLowText), _
                                      E("LOWTXT_LEN", lLowText.Length.ToString(CultureInfo.InvariantCulture)), E("LOWTXT_TP", "L"), _
                                      E("HIGHTXT", ""), E("HIGHTXT_LEN", "0"), E("HIGHTXT_TP", "")))
                    Next
                End If
                If lVar.Mandatory AndAlso lRanges.Elements().Count() = 0 Then lNecessary = True
                lValues.Add(E("RSR_S_VARIABLE_VALUES", New XElement(lVarId), lRanges))
            Next
            Dim lPossible As Boolean = lDefinitions.HasElements
            Return E(iElementName, E("NECESSARY", Flag(lNecessary AndAlso Not iWorkbook.VariablesSubmitted)), E("POSSIBLE", Flag(lPossible)), _
                     lDefinitions, lValues, E("T_MESSAGE"), E("SUBMITTED", Flag(iWorkbook.VariablesSubmitted OrElse Not lPossible)), E("T_RUNTIME_INFO"))
        End Function

        ''' <summary>
        ''' The values of the variables of the data provider's query as rows of its request, which
        ''' the front end keeps with the workbook and sends with INIT; the data provider remembers
        ''' them.
        ''' </summary>
        Private Function WriteVariableRows(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState) As XElement
            Dim lRows As New XElement("VAR")
            For Each lVar As QueryVariable In iDp.Query.Variables
                Dim lSelections As List(Of Selection) = Nothing
                If Not iWorkbook.VariableValues.TryGetValue(lVar.Name, lSelections) Then Continue For
                For Each lSelection As Selection In lSelections
                    lRows.Add(E("RRX_VAR", E("VNAM", lVar.Name), E("VARTYP", "1"), E("VPARSEL", lVar.Selection), E("SIGN", lSelection.Sign), E("OPT", lSelection.Opt), _
                                E("LOW", lSelection.Low), E("LOW_EXT", lSelection.Low), E("HIGH", lSelection.High), E("HIGH_EXT", lSelection.High), E("IOBJNM", lVar.Characteristic)))
                Next
            Next
            iDp.VariableRows = VariableRowsText(lRows)
            Return lRows
        End Function

        ''' <summary>
        ''' The variables of the queries of the workbook's data providers, each once.
        ''' </summary>
        Friend Function WorkbookVariables(ByVal iWorkbook As WorkbookState) As List(Of KeyValuePair(Of QueryVariable, QueryDefinition))
            Dim lResult As New List(Of KeyValuePair(Of QueryVariable, QueryDefinition))
            Dim lNames As New HashSet(Of String)
            For Each lDp As DataProviderState In iWorkbook.DataProviders
                For Each lVariable As QueryVariable In lDp.Query.Variables
                    If lNames.Add(lVariable.Name) Then
                        lResult.Add(New KeyValuePair(Of QueryVariable, QueryDefinition)(lVariable, lDp.Query))
                    End If
                Next
            Next
            Return lResult
        End Function

    End Class

End Namespace
