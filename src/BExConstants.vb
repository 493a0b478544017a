'A collection of constants used for the api
Public Class BExConstants

    'Special key values, selected with a special operator
    'These key replace a "normal Key value" in a selection Definition
    'in a selection the userer enter a "unknown" value but provides values that
    'should be summed up on this place do not provide a column where this value should come from.
    Public Const cChavlSumme As String = "SUMME"

    ''' <summary>
    ''' Public constants are copied into the compiled code of every caller, so a changed value
    ''' reaches another assembly only after that assembly is rebuilt. cAppServices is the same
    ''' "SERVICES" text as cParameterServices, and cAppRRI is the same "RRI" as cParameterRRI,
    ''' cCMDRRI and cMenuRRI, so a received "RRI" or "SERVICES" does not show which of these
    ''' constants produced it.
    ''' </summary>
    Public Const cAppServices As String = "SERVICES"
    Public Const cAppRRI As String = "RRI"
    ''' <summary>
    ''' cAppDynRRI begins with the text of cAppRRI. A StartsWith("RRI") test matches both, so tell
    ''' them apart with a comparison of the whole value.
    ''' </summary>
    Public Const cAppDynRRI As String = "RRI_GET_DYN_REC"

    Public Const cColumnNameCharacteristicValueInternal As String = ""

    ''' <summary>
    ''' cDialogVariableScreen and cParameterVariableScreen both hold "VARIABLE_SCREEN".
    ''' cReceiverVariableScreen ("HELPWINDOW_VARIABLESCREEN"), cCMDShowVariableScreen and
    ''' cCMDProcessVariableScreen are different strings and never equal it.
    ''' </summary>
    Public Const cDialogVariableScreen As String = "VARIABLE_SCREEN"

    ''' <summary>
    ''' These two hold the same texts as cVarName and cVarValue further down, so either pair of
    ''' names produces identical parameters.
    ''' </summary>
    Public Const cParameterVarName As String = "VAR_NAME"
    Public Const cParameterVarValue As String = "VAR_VALUE"

    Public Const cParameterBookmark As String = "BOOKMARK"

    Public Const cParameterPath As String = "PATH"

    Public Const cParameterSupportSingleDPRefresh As String = "SUPPORT_SINGLE_DP_REFRESH"

    ''' <summary>
    ''' PN_ALL takes its text from cParameterAll, so changing "ALL" here also changes what PN_ALL
    ''' sends.
    ''' </summary>
    Public Const cParameterAll As String = "ALL"

    ''' <summary>
    ''' These one-letter symbol types are the same texts as DrillState.cExpanded and
    ''' DrillState.cCollapsed. "E" is also cSignExcluding and cSingFigExtKey, so what a letter means
    ''' depends on the parameter that carries it, not on the letter alone.
    ''' </summary>
    Public Const cSymbolType_Expanded As String = "E"
    Public Const cSymbolType_Collapsed As String = "C"

    ''' <summary>
    ''' cAnalyzerName is a complete file name that includes the Excel add-in extension .xla; a name
    ''' compared against it must include the extension too.
    ''' </summary>
    Public Const cAnalyzerName As String = "BExAnalyzer.xla"


    'Message handling
    Public Const cGetMessageInfo As String = "GET_MESSAGE_INFO"


    ''' <summary>
    ''' cParameterSystemId and cParameterConnectionName are distinct from the connection receiver
    ''' values "CONNECTION" and "CONNECTIONS" (cRecieverConnection, cRecieverConnections).
    ''' </summary>
    Public Const cParameterSystemId As String = "SYSTEM_ID"
    Public Const cParameterConnectionName As String = "CONNECTION_NAME"

    'Alert
    Public Const cCMDDeleteMember As String = "REMOVE_MEMBER"

    ''' <summary>
    ''' cCmdCheckFormula matches Commands.Formula.cCheckFormula; cCmdSetNoMultTxt ("SET_NOMULTTXT")
    ''' is a different string from the parameter cParameterNoMultTxt ("NOMULTTXT").
    ''' </summary>
    Public Const cCmdCheckFormula As String = "CHECK_FORMULA"

    Public Const cCmdSetNoMultTxt As String = "SET_NOMULTTXT"

    Public Const cParameterAlertViewId As String = "ALERT_VIEW_ID"

    ''' <summary>
    ''' These are one-letter codes. cRivalry's "C" is also cSymbolType_Collapsed and
    ''' DrillState.cCollapsed, and cListGeometry's "L" is also DrillState.cLeaf and
    ''' cSingFigLongText, so the letters are distinct only within this group of three.
    ''' </summary>
    Public Const cVariable As String = "V"
    Public Const cRivalry As String = "C"
    Public Const cListGeometry As String = "L"
    Public Const cParameterTechName As String = "TECH_NAME"
    Public Const cParameterDescription As String = "DESCRIPTION"
    ''' <summary>
    ''' cParameterQVDefinition ("QUERRY_VIEW_DEFINITION") and cParameterQueryDefinition
    ''' ("QUERY_DEFINITION") are two separate parameter names, and neither is a prefix of the other.
    ''' </summary>
    Public Const cParameterQVDefinition As String = "QUERRY_VIEW_DEFINITION"
    Public Const cParameterOverWrite As String = "OVERWRITE"
    Public Const cParameterResultAccess As String = "RESULT_ACCESS"

    Public Const cMemberAccessMode As String = "MEMBER_ACESS"

    Public Const cParameterChavl As String = "CHAVL"

    ''' <summary>
    ''' The document type codes MSD, TRAN and META are short upper-case texts that no other constant
    ''' in this class shares. The SHOW_..._DOCUMENTS flags further down contain some of these
    ''' letters but are never equal to them.
    ''' </summary>
    Public Const cDOCUMENTINTEGRATIONURL As String = "DOCUMENT_INTEGRATION_URL"
    Public Const cDISPLAY_CELL_DOCUMENTS As String = "DISPLAY_CELL_DOCUMENTS"
    Public Const cParameterDocType As String = "DOCTYPE"
    Public Const cDocTypeMSD As String = "MSD"
    Public Const cDocTypeTRAN As String = "TRAN"
    Public Const cDocTypeMETA As String = "META"

    ''' <summary>
    ''' "IOBJ" is also the start of the IOBJNM parameter names. As a value it matches only by a
    ''' whole-string comparison, and a prefix test would also accept "IOBJNM".
    ''' </summary>
    Public Const cTLOGOiobj As String = "IOBJ"
    Public Const cTLOGOelem As String = "ELEM"

    Public Const cServerFlagOpenWorkbookDirectInput As String = "ANA_OPEN_WORKBOOK_DIRECT_INPUT"

    Public Const cSpecialChar As String = "ANA_BEX_SPECIAL_CHAR"

    ''' <summary>
    ''' Parameters.DataProvider repeats six of these with the same texts: cName, cId,
    ''' cTargetDataProvider, cReadDataProvider, cCopyDataProvider and cFilterDataProvider.
    ''' PROCESS_DATA_PROVIDER, POSITION, NO_FRONTEND_UPDATE and PERSONALIZED have no counterpart
    ''' there. "DATA_PROVIDER" is also the receiver value cRecieverDataProvider, so one string is
    ''' used both as a parameter name and as a receiver value.
    ''' </summary>
    Public Const cParameterDataProviderName As String = "DATA_PROVIDER"
    Public Const cParameterProcessDataProvider As String = "PROCESS_DATA_PROVIDER"
    Public Const cParameterTargetDataProvider As String = "TARGET_DATA_PROVIDER"
    Public Const cParameterDataProviderForRead As String = "READ_DATA_PROVIDER"
    Public Const cParameterCopyDP As String = "COPY_DP"
    Public Const cParameterDataProviderId As String = "DATA_PROVIDER_ID"
    Public Const cParameterDataProviderFilter As String = "DATA_PROVIDER_FILTER"
    ''' <summary>
    ''' cParameterDataProviderPosition sends "POSITION", the same text as cParameterPosition and
    ''' therefore as PN_POSITION, so a received POSITION parameter does not show which of them it
    ''' came from.
    ''' </summary>
    Public Const cParameterDataProviderPosition As String = "POSITION"
    Public Const cParameterNoFrontendUpdate As String = "NO_FRONTEND_UPDATE"
    Public Const cParameterPersonalized As String = "PERSONALIZED"

    'RESULT_SUPPRESSION
    Public Const cParameterSuppressResult As String = "RESULT_SUPPRESSION"
    ''' <summary>
    ''' cParameterSelectorType ("RESULT_SELECTORTYPE") is a different string from cParameterSelector
    ''' ("SELECTOR") and from the command cCMDSetSelectorType.
    ''' </summary>
    Public Const cParameterSelectorType As String = "RESULT_SELECTORTYPE"

    Public Const cParameterItemName As String = "ITEM_NAME"
    Public Const cParameterInfoCube As String = "INFOCUBE"

    ''' <summary>
    ''' Visual Basic names ignore case, so cparameterDecimalSeparator and a use written as
    ''' cParameterDecimalSeparator refer to the same constant. A second constant whose name differs
    ''' only in case would not compile; the same holds for ccmdGetCurrencyTranslations.
    ''' </summary>
    Public Const cparameterDecimalSeparator As String = "DECIMAL_SEPARATOR"

    Public Const cParameterManualInput As String = "MANUAL_INPUT"

    ''' <summary>
    ''' Commands.DragAndDrop repeats these three texts. cParameterAllowDragAndDrop
    ''' ("ALLOW_DRAG_AND_DROP") is a different string from cCMDAllowDragAndDrop ("ALLOW_DRAGDROP"),
    ''' so the two cannot be swapped.
    ''' </summary>
    Public Const cCMDAllowDragAndDrop As String = "ALLOW_DRAGDROP"
    Public Const cCMDDisableDragAndDrop As String = "DISABLE_DRAGDROP"
    Public Const cCMDToggleDragAndDrop As String = "TOGGLE_DRAGDROP"

    Public Const cCMDShowVariableScreen As String = "SHOW_VARIABLE_SCREEN"

    Public Const cParameterDateMask As String = "DATE_MASK"
    Public Const cParameterTimeMask As String = "TIME_MASK"

    ''' <summary>
    ''' cParameterDoNotSerialize ("DO_NOT_SERIALIZE") is a different string from
    ''' cDoVarScreenSerialization ("DO_SERIALIZATION") further down.
    ''' </summary>
    Public Const cParameterDoNotSerialize As String = "DO_NOT_SERIALIZE"

    Public Const cParameterHandle As String = "HANDLE"

    Public Const cParameterDoNotDeleteNumberFormats As String = "DO_NOT_DELETE_NUMBER_FORMATS"
    Public Const cParameterShowCommentsAsExcelComments As String = "SHOW_COMMENTS_AS_EXCEL_COMMENTS"
    Public Const cParameterSuppressNewLines As String = "SUPPRESS_NEW_LINES"
    Public Const cParameterApplyToResults As String = "APPLY_TO_RESULTS"
    Public Const cParameterCumulate As String = "CUMULATION"
    ''' <summary>
    ''' cParameterResultCalculation holds "VALUE_CALCULATION", while cParameterValueCalculation
    ''' further down holds "RESULT_CALCULATION". Choose the constant by the text that has to be
    ''' sent, not by its name.
    ''' </summary>
    Public Const cParameterResultCalculation As String = "VALUE_CALCULATION"

    'Highlight Structure Members
    Public Const cParameterHighlightStructureMembers As String = "HIGHLIGHT_STRUCTURE_MEMBERS"

    'Message handling
    Public Const cParameterMSGID As String = "MSGID"
    ''' <summary>
    ''' Parameters.Messages repeats the message number and the four message variables with the same
    ''' texts, and cParameterMSGID matches Parameters.Messages.cMSGID.
    ''' </summary>
    Public Const cParameterMSGNO As String = "MSGNO"
    Public Const cParameterMSGV1 As String = "MSGV1"
    Public Const cParameterMSGV2 As String = "MSGV2"
    Public Const cParameterMSGV3 As String = "MSGV3"
    Public Const cParameterMSGV4 As String = "MSGV4"

    'Operator
    Public Const cParameterOperatorPlus As String = "+"
    ''' <summary>
    ''' Operators are matched as text. "**" (cParameterOperatorPOWER) starts with the same character
    ''' as "*" (cParameterOperatorTimes), so a test on the first character alone treats a power as a
    ''' multiplication. Compare whole values.
    ''' </summary>
    Public Const cParameterOperatorTimes As String = "*"
    Public Const cParameterOperatorMinus As String = "-"
    ''' <summary>
    ''' The named operators from EXP to NOERR hold the same texts as the cOperatorText constants
    ''' further down. Parameters.Operators repeats only + * - EXP LOG LOG10 SQRT NODIM ** / =, so
    ''' ABS, CEIL and the rest exist only at this level. "LOG" is a prefix of "LOG10", so use an
    ''' exact comparison here as well.
    ''' </summary>
    Public Const cParameterOperatorEXP As String = "EXP"
    Public Const cParameterOperatorLOG As String = "LOG"
    Public Const cParameterOperatorLOG10 As String = "LOG10"
    Public Const cParameterOperatorSQRT As String = "SQRT"
    Public Const cParameterOperatorNODIM As String = "NODIM"
    Public Const cParameterOperatorABS As String = "ABS"
    Public Const cParameterOperatorCEIL As String = "CEIL"
    Public Const cParameterOperatorFLOOR As String = "FLOOR"
    Public Const cParameterOperatorFRAC As String = "FRAC"
    Public Const cParameterOperatorMIN0 As String = "MIN0"
    Public Const cParameterOperatorMAX0 As String = "MAX0"
    Public Const cParameterOperatorSIGN As String = "SIGN"
    Public Const cParameterOperatorTRUNC As String = "TRUNC"

    Public Const cParameterOperatorPOWER As String = "**"
    Public Const cParameterOperatorBy As String = "/"
    Public Const cParameterOperatorEqual As String = "="
    ''' <summary>
    ''' PN_OPERATOR and Parameters.Operators.cOperator send the same "OPERATOR" text as
    ''' cParameterOperator. This is a different string from cParameterFilterOperator
    ''' ("FILTER_OPERATOR") and cParameterFormularOperator ("FORMULA_OPERATOR").
    ''' </summary>
    Public Const cParameterOperator As String = "OPERATOR"

    ''' <summary>
    ''' PN_OPT takes its text from cParameterOpt, so both send "OPT".
    ''' </summary>
    Public Const cParameterOpt As String = "OPT"


    Public Const cParameterOperatorSIN As String = "SIN"

    Public Const cParameterOperatorCOS As String = "COS"

    Public Const cParameterOperatorTAN As String = "TAN"

    Public Const cParameterOperatorSINH As String = "SINH"

    Public Const cParameterOperatorCOSH As String = "COSH"
    Public Const cParameterOperatorTANH As String = "TANH"
    Public Const cParameterOperatorASIN As String = "ASIN"
    Public Const cParameterOperatorACOS As String = "ACOS"
    Public Const cParameterOperatorATAN As String = "ATAN"
    ''' <summary>
    ''' "DATE" and "TIME" here are operator texts. The data type codes cDateField ("DATS") and
    ''' cTimeField ("TIMS") are different strings.
    ''' </summary>
    Public Const cParameterOperatorDATE As String = "DATE"
    Public Const cParameterOperatorTIME As String = "TIME"
    Public Const cParameterOperatorNDIV0 As String = "NDIV0"
    Public Const cParameterOperatorNOERR As String = "NOERR"

    Public Const cParameterValueCalculation As String = "RESULT_CALCULATION"
    Public Const cParameterDialogState As String = "DIALOG_STATE"
    Public Const cParameterAdjustPrintArea As String = "ADJUST_PRINT_AREA"

    ''' <summary>
    ''' PN_CMD and Parameters.Command.cCmd both send the "CMD" of cParameterCmd.
    ''' </summary>
    Public Const cParameterCmd As String = "CMD"

    ''' <summary>
    ''' Parameter names (PN_) and command values (PV_) under the names BExDimensions, BExException
    ''' and BExRequest use; each one sends the same text as the constant it is set to.
    ''' </summary>
    Public Const PN_CMD As String = cParameterCmd
    ''' <summary>
    ''' PN_WORKBOOK_NAME takes "WORKBOOK_NAME" from cParameterApplicationName, whatever that
    ''' constant's name suggests. Several references in this block point at constants declared
    ''' further down. Visual Basic resolves constants by name regardless of order, as long as no
    ''' constant ends up depending on itself.
    ''' </summary>
    Public Const PN_WORKBOOK_NAME As String = cParameterApplicationName
    Public Const PN_DATA_PROVIDER As String = cParameterDataProviderName
    Public Const PN_IOBJNM As String = cParameterIObjnm
    Public Const PN_AXIS As String = cParameterAxis
    Public Const PN_POSITION As String = cParameterPosition
    Public Const PN_ALL As String = cParameterAll
    ''' <summary>
    ''' PN_EXCEPTION_ID comes from cExceptionId ("EXCEPTION_ID"). The cConditionId next to that
    ''' constant has no PN_ counterpart.
    ''' </summary>
    Public Const PN_EXCEPTION_ID As String = cExceptionId
    Public Const PN_ACTIVE As String = cParameterActive
    Public Const PN_DESCRIPTION As String = cParameterDescription
    Public Const PN_EXC_AFT_LISTCALC As String = cParameterExceptionAfterListCalc
    ''' <summary>
    ''' PN_ALERT_LEVEL sends cParameterAlertLevel ("ALERT_LEVEL"), which is a different parameter
    ''' from cParameterAlertViewId.
    ''' </summary>
    Public Const PN_ALERT_LEVEL As String = cParameterAlertLevel
    Public Const PN_OPERATOR As String = cParameterOperator
    ''' <summary>
    ''' PN_VALUE_HIGH and PN_VALUE_LOW send "VALUE_HIGH" and "VALUE_LOW". The _EXT forms
    ''' (cParameterValueHighExt, cParameterValueLowExt) are separate names and have no PN_ entry.
    ''' </summary>
    Public Const PN_VALUE_HIGH As String = cParameterValueHigh
    Public Const PN_VALUE_LOW As String = cParameterValueLow
    Public Const PN_STRUCTURE_MEMBER As String = cParameterStructureMember
    Public Const PN_STRUCTURE_NAME As String = cParameterStructureName
    ''' <summary>
    ''' PN_EXCABSREL is the only entry in this block written as a literal, and no other constant
    ''' holds "EXCABSREL", so its text can be changed only here.
    ''' </summary>
    Public Const PN_EXCABSREL As String = "EXCABSREL"
    Public Const PN_OPT As String = cParameterOpt
    Public Const PN_VALUE As String = cParameterValue
    ''' <summary>
    ''' The PV_ values come from the cCMD constants: PV_EXCHANGE is "EXCHANGE", PV_SET_NAV_STATE is
    ''' "SET_NAV_STATE", PV_SWITCH_AXES is "SWITCH_AXES", and the three exception commands are
    ''' "SET_EXCEPTION_STATE", "SET_EXCEPTION" and "REMOVE_EXCEPTION".
    ''' </summary>
    Public Const PV_EXCHANGE As String = cCMDExchange
    Public Const PV_SET_NAV_STATE As String = cCMDSetNavState
    Public Const PV_SWITCH_AXES As String = cCMDSwitchAxes
    Public Const PV_SET_EXCEPTION_STATE As String = cCMDSetExceptionState
    Public Const PV_SET_EXCEPTION As String = cCMDSetException
    Public Const PV_REMOVE_EXCEPTION As String = cCMDRemoveException
    ''' <summary>
    ''' The index of a parameter that carries a single value, as the two-argument BExParameter.Add
    ''' uses.
    ''' </summary>
    Public Const GuidNullTie As Integer = 0


    ''' <summary>
    ''' Commands.Formula.cSetFormula repeats cCmdSetFormula.
    ''' </summary>
    Public Const cCmdSetFormula As String = "SET_FORMULA"

    Public Const cCmdSetResultAccess As String = "SET_RESULT_ACCESS"
    ''' <summary>
    ''' cCmdSetCumulation ("SET_CUMULATION") and the parameter cParameterCumulate ("CUMULATION") are
    ''' different strings; cMenuCumulateValue is a separate menu code.
    ''' </summary>
    Public Const cCmdSetCumulation As String = "SET_CUMULATION"

    Public Const cParameterDrillOnConvertToFormula As String = "DRILL_DOWN_ON_CONV"

    Public Const cCmdSetDetailsOnSelection As String = "SET_DETAIL_ON_SELECTION"

    Public Const cParameterNoMultTxt As String = "NOMULTTXT"

    ''' <summary>
    ''' cParameterReciever holds "RECIEVER", the same text as Parameters.Receivers.cReceiver, so
    ''' both names produce the same parameter. The values listed under the RECIEVER comment further
    ''' down repeat in Receivers.Types.
    ''' </summary>
    Public Const cParameterReciever As String = "RECIEVER"


    Public Const cParameterMember As String = "MEMBER"
    Public Const cParameterHidden As String = "HIDDEN"

    ''' <summary>
    ''' cParameterDebug ("DEBUG") no other constant shares.
    ''' </summary>
    Public Const cParameterDebug As String = "DEBUG"


    Public Const cParameterQuery As String = "QUERY"

    ''' <summary>
    ''' cParameterQueryGenUniID, cParameterGenUniId and Parameters.Query.cQueryGenUniID all hold
    ''' "GENUNIID".
    ''' </summary>
    Public Const cParameterQueryGenUniID As String = "GENUNIID"

    Public Const cParameterShowScalingFactors As String = "SHOW_SCALING_FACTORS"

    Public Const cCmdSetSignPresentation As String = "SET_SIGN_"

    ''' <summary>
    ''' cParameterApplicationName holds "WORKBOOK_NAME" and matches
    ''' Parameters.Workbook.cWorkbookNAME. It is a different string from cParameterApplication
    ''' ("APPLICATION") and from cParameterAppName ("APPNAME").
    ''' </summary>
    Public Const cParameterApplicationName As String = "WORKBOOK_NAME"
    Public Const cParameterDimension As String = "DIMENSION"
    ''' <summary>
    ''' Parameters.ReadMode.cReadMode repeats "READ_MODE". The cReadMode constants further down are
    ''' full phrases, not single letters.
    ''' </summary>
    Public Const cParameterReadMode As String = "READ_MODE"
    Public Const cParameterMaxRow As String = "MAX_ROW"

    Public Const cParameterVariableScreen As String = "VARIABLE_SCREEN"

    ''' <summary>
    ''' cParameterAxis holds the same "AXIS" as Parameters.Axis.cParameterAxis and PN_AXIS. The axis
    ''' values are cAxisX, cAxisY and cAxisS.
    ''' </summary>
    Public Const cParameterAxis As String = "AXIS"
    ''' <summary>
    ''' cParameterIObjnm ("IOBJNM") feeds PN_IOBJNM. The FILTER_, NODE_, PARENT_ and FILTER_NODE_
    ''' variants are separate names that only end in the same letters.
    ''' </summary>
    Public Const cParameterIObjnm As String = "IOBJNM"

    Public Const cParameterTheme As String = "THEME"

    Public Const cParameterStyleUpdateMode As String = "STYLE_UPDATE_MODE"

    ''' <summary>
    ''' PN_ACTIVE takes its "ACTIVE" text from cParameterActive.
    ''' </summary>
    Public Const cParameterActive As String = "ACTIVE"


    'EXC_AFT_LISTCALC
    Public Const cParameterExceptionAfterListCalc As String = "EXC_AFT_LISTCALC"

    Public Const cParameterApplication As String = "APPLICATION"


    Public Const cParameterDisplayLabel As String = "DISPLAY_LABEL"
    Public Const cParameterDisplayAll As String = "DISPLAY_ALL"
    Public Const cParameterInputMode As String = "INPUT_MODE"

    Public Const cParameterSelector As String = "SELECTOR"

    Public Const cParameterOpen As String = "OPEN"

    ''' <summary>
    ''' cCMDGetWorkbookDescription holds "GET_WORKBOOK_DESCRIPTION". cCmdWorkbookDescription and
    ''' Commands.Workbook.cGetWorkbookDescription hold "WORKBOOK_DESCRIPTION" without GET_, so the
    ''' two are different texts and cannot be swapped.
    ''' </summary>
    Public Const cCMDGetWorkbookDescription As String = "GET_WORKBOOK_DESCRIPTION"
    ''' <summary>
    ''' Not all of these match their Parameters.Workbook counterparts. cParameterWorkbookFilesize is
    ''' "WORKBOOK_FILESIZE" but cWorkbookFilesize is "WORKBOOK_FILE_SIZE", and
    ''' cParameterWorkbookFileExtension is "WORKBOOK_FILE_EXTENSION" but cWorkbookFileExtension is
    ''' "WORKBOOK_FILE_EXT". Using one set in place of the other changes what is sent.
    ''' </summary>
    Public Const cParameterWorkbookId As String = "WORKBOOK_ID"
    Public Const cParameterWorkbookFilesize As String = "WORKBOOK_FILESIZE"
    Public Const cParameterWorkbookFileExtension As String = "WORKBOOK_FILE_EXTENSION"
    Public Const cParameterWorkbookRevision As String = "WORKBOOK_REVISION"

    Public Const cParameterOpenDialog As String = "OPEN_DIALOG"

    ''' <summary>
    ''' cExceptionId feeds PN_EXCEPTION_ID, while cConditionId is used only by its own name. ConType
    ''' further down holds the separate one-digit condition, exception, filter and calculation
    ''' codes.
    ''' </summary>
    Public Const cConditionId As String = "CONDITION_ID"
    Public Const cExceptionId As String = "EXCEPTION_ID"
    Public Const cParameterServices As String = "SERVICES"

    Public Const cParameterGenUniId As String = "GENUNIID"

    Public Const cParameterAttribute As String = "ATTRIBUTE"

    Public Const cCmdGetCorruptedWorkbooks As String = "GET_CORRUPTED_WORKBOOKS"

    Public Const cParameterFrontendVersionInfo As String = "FRONTEND_VERSION_INFO"

    ''' <summary>
    ''' Parameters.Command repeats these three with the same texts and adds cRangeAddress, which
    ''' equals cParameterCommandRangeAddress.
    ''' </summary>
    Public Const cParameterCommandName As String = "COMMAND_NAME"
    Public Const cParameterCommandIndex As String = "COMMAND_INDEX"
    Public Const cParameterCommandValue As String = "COMMAND_VALUE"

    ''' <summary>
    ''' Parameters.Shape repeats these three texts under the names cName, cCommand and cShapeType.
    ''' </summary>
    Public Const cParameterShapeName As String = "SHAPE_NAME"
    Public Const cParameterShapeCommand As String = "SHAPE_COMMAND"
    Public Const cParameterShapeType As String = "SHAPE_TYPE"

    ''' <summary>
    ''' cParameterAttributeName is Friend, so only code in this assembly sees it.
    ''' cParameterSortObject and Parameters.Sort.cSortObject carry the same "ATTRINM" text publicly.
    ''' </summary>
    Friend Const cParameterAttributeName As String = "ATTRINM"


    ''' <summary>
    ''' Parameters.Hierarchy repeats these texts as cName, cVersion and cHierarchyDate.
    ''' </summary>
    Public Const cParameterHierarchyName As String = "HIERARCHY_NAME"
    Public Const cParameterHierarchyVersion As String = "HIERARCHY_VERSION"
    Public Const cParameterHierarchyDate As String = "HIERARCHY_DATE"

    ''' <summary>
    ''' Parameters.Filter repeats the filter value parameters. Each _EXT form is a separate name
    ''' from its plain form, for example FILTER_VALUE_LOW against FILTER_VALUE_LOW_EXT.
    ''' cFilterValLowExt among the variable constants is again "FILTER_VALUE_LOW_EXT".
    ''' </summary>
    Public Const cParameterFilterValueExt As String = "FILTER_VALUE_EXT"
    Public Const cParameterFilterValue As String = "FILTER_VALUE"

    Public Const cParameterFilterValueLowExt As String = "FILTER_VALUE_LOW_EXT"
    Public Const cParameterFilterValueHighExt As String = "FILTER_VALUE_HIGH_EXT"

    Public Const cParameterFilterValueLow As String = "FILTER_VALUE_LOW"
    Public Const cParameterFilterValueHigh As String = "FILTER_VALUE_HIGH"

    Public Const cParameterFilterSign As String = "FILTER_SIGN"
    ''' <summary>
    ''' cParameterFilterOperator is a different name from cParameterOperator and cVarOperator. The
    ''' values it goes with are not fixed by this class.
    ''' </summary>
    Public Const cParameterFilterOperator As String = "FILTER_OPERATOR"
    Public Const cParameterFilterIObjnm As String = "FILTER_IOBJNM"
    ''' <summary>
    ''' cParameterFilterCollapse is "FILTER_COLLAPSE" and matches Parameters.Filter.cCollapse.
    ''' cParameterFilterCollaps further down is "FILTER_COLLAPS", one letter shorter, so the two are
    ''' different parameters.
    ''' </summary>
    Public Const cParameterFilterCollapse As String = "FILTER_COLLAPSE"

    ''' <summary>
    ''' cParameterFilterNodeIObjnm matches Parameters.Filter.cNodeIObjnm. PARENT_IOBJNM and
    ''' NODE_IOBJNM have no nested counterpart.
    ''' </summary>
    Public Const cParameterFilterNodeIObjnm As String = "FILTER_NODE_IOBJNM"
    Public Const cParameterParentIobjnm As String = "PARENT_IOBJNM"
    Public Const cParameterNodeIobjnm As String = "NODE_IOBJNM"

    Public Const cParameterRenAssembly As String = "RENDER_ASSEMBLY"
    Public Const cParameterText As String = "TEXT"
    Public Const cParameterDisplayCharText As String = "DISPLAY_CHAR_TEXT"

    Public Const cParameterRenClass As String = "RENDER_CLASS"

    Public Const cParameterRederGrid As String = "RENDER_GRID"
    Public Const cParameterRederNav As String = "RENDER_NAV"

    ''' <summary>
    ''' cParameterRange equals Parameters.Range.cRange. The position and size names RANGE_TOP,
    ''' RANGE_LEFT, RANGE_WIDTH and RANGE_HEIGHT exist only in that nested class.
    ''' </summary>
    Public Const cParameterRange As String = "RANGE"

    Public Const cParameterWorkSheet As String = "SHEET"

    Public Const cParameterDataColumn As String = "DATA_COLUMN"
    Public Const cParameterDataRow As String = "DATA_ROW"
    Public Const cParameterDataSet As String = "DATA_SET"

    Public Const cParameterDesignShape As String = "DESIGN_SHAPE"

    Public Const cCMDSave As String = "SAVE"


    ''' <summary>
    ''' Parameters.Planning repeats the two planning names, and Commands.Planning repeats the two
    ''' execute commands with the same texts.
    ''' </summary>
    Public Const cParameterPlanningFunctionName As String = "PLANNING_FUNCTION_NAME"
    Public Const cParameterPlanningSequenceName As String = "PLANNING_SEQUENCE_NAME"
    Public Const cCMDExecutePlanningFunction As String = "EXECUTE_PLANNING_FUNCTION"
    Public Const cCMDExecutePlanningSequence As String = "EXECUTE_PLANNING_SEQUENCE"

    Public Const cParameterProcessChangedData As String = "PROCESS_CHANGED_DATA"
    Public Const cParameterAggregationLevel As String = "AGGREGATION_LEVEL"

    ''' <summary>
    ''' cCMDResetArea equals Commands.Planning.cResetAreas. cCMDSaveArea has no counterpart in
    ''' Commands.Planning, and Commands.Planning.cRefreshArea ("REFRESH_AREA") has none at this
    ''' level.
    ''' </summary>
    Public Const cCMDResetArea As String = "RESET_AREA"
    Public Const cCMDSaveArea As String = "SAVE_AREA"

    ''' <summary>
    ''' cParameterDrillLevel sends the bare word "LEVEL". It differs from cCMDDrillToLevel
    ''' ("DRILL_TO_LEVEL") and from the operator code cOperatorLevel ("HL").
    ''' </summary>
    Public Const cParameterDrillLevel As String = "LEVEL"

    Public Const cParameterFilterCollaps As String = "FILTER_COLLAPS"

    Public Const cParameterWHND As String = "WHND"
    ''' <summary>
    ''' The currency conversion parameters have plain texts, while the matching command
    ''' cCmdSetCurrencyConversion sends "CURRENCY_CONVERSION" with no SET_ prefix.
    ''' </summary>
    Public Const cParameterTargetCurrency As String = "TARGET_CURRENCY"
    Public Const cParameterTranslationMethod As String = "CUR_CONV_METHOD"
    Public Const cParameterTranslationType As String = "CUR_CONV_TYPE"

    Public Const cParameterWorkbook As String = "WORKBOOK"
    Public Const cParameterFormat As String = "FORMAT"
    Public Const cParameterNavigation As String = "NAVIGATION"

    ''' <summary>
    ''' cCmdSetCurrencyConversion sends "CURRENCY_CONVERSION" without a SET_ prefix, and
    ''' ccmdGetCurrencyTranslations sends "GET_CURRENCY_TRANSLATION" in the singular.
    ''' </summary>
    Public Const cCmdSetCurrencyConversion As String = "CURRENCY_CONVERSION"

    'Message Handling 
    Public Const cCMDGetMessages As String = "GET_MESSAGES"

    ''' <summary>
    ''' cCMDSetExceptionState feeds PV_SET_EXCEPTION_STATE. "SET_EXCEPTION" (cCMDSetException) is a
    ''' prefix of it, so a prefix test cannot tell the two commands apart.
    ''' </summary>
    Public Const cCMDSetExceptionState As String = "SET_EXCEPTION_STATE"

    Public Const cCMDFreePage As String = "PAGE_FREE"
    Public Const cCMDSetInputMode As String = "SET_INPUT_MODE"

    Public Const ccmdGetCurrencyTranslations As String = "GET_CURRENCY_TRANSLATION"

    Public Const cCMDSetMember As String = "SET_MEMBER"

    ''' <summary>
    ''' "SET_CONDITION" is a prefix of "SET_CONDITION_STATE", just as "SET_EXCEPTION" is of
    ''' "SET_EXCEPTION_STATE", so these commands need exact comparisons.
    ''' </summary>
    Public Const cCMDSetConditionState As String = "SET_CONDITION_STATE"
    Public Const cCMDSetCondition As String = "SET_CONDITION"
    Public Const cCMDRemoveCondition As String = "REMOVE_CONDITION"
    Public Const cCMDSetException As String = "SET_EXCEPTION"
    Public Const cCMDRemoveException As String = "REMOVE_EXCEPTION"

    ''' <summary>
    ''' cCMDDefaultWorkbook equals Commands.Workbook.cGetDefaultWorkbook; neither carries a GET_
    ''' prefix.
    ''' </summary>
    Public Const cCMDDefaultWorkbook As String = "DEFAULT_WORKBOOK"

    'Wrap mode
    Public Const cParameterNoWrap As String = "NO_WRAP"
    Public Const cParameterWrapText As String = "WRAPTEXT"


    Public Const cParameterDisplaySortIcons As String = "SORT_ICONS"
    Public Const cParameterDisplayHierarchyIcons As String = "HIERARCHY_ICONS"
    Public Const cParameterDisplayHierarchyTextPrefixes As String = "HIERARCHY_TEXT_PREFIXES"

    Public Const cCMDSetValueProperties As String = "SET_VALUE_PROPERTIES"

    Public Const cCMDSetListCalculation As String = "SET_LIST_CALCULATION"
    ''' <summary>
    ''' cParameterAuthor sends "DISPLAY_AUTHOR" with the DISPLAY_ prefix its neighbours share. The
    ''' bare "AUTHOR" is cTextElementAuthor.
    ''' </summary>
    Public Const cParameterAuthor As String = "DISPLAY_AUTHOR"
    Public Const cParameterDisplayStaticFilters As String = "DISPLAY_STATIC_FILTERS"
    Public Const cParameterDisplayTextElements As String = "DISPLAY_TEXT_ELEMENTS"

    Public Const cParameterDisplayFormats As String = "DISPLAY_FORMATS"

    Public Const cParameterHighlightDrilldown As String = "HIGHLIGHT_DRILLDOWN"

    Public Const cGetCellComments As String = "GET_CELL_COMMENTS"

    ''' <summary>
    ''' cParameterStructure sends "FORMULA_STRUCTURE", the same as Parameters.Formula.cStructure. It
    ''' is unrelated in text to cParameterStructureName and cParameterStructureMember.
    ''' </summary>
    Public Const cParameterStructure As String = "FORMULA_STRUCTURE"
    Public Const cParameterReferenceKeys As String = "REFERENCE_KEYS"

    'Formula
    Public Const cParameterFormula As String = "FORMULA"
    ''' <summary>
    ''' Parameters.Formula repeats the formula parameters. cParameterFormula and cOperantTypeFormula
    ''' are both "FORMULA", one used as a parameter name and one as an operand type value, so only
    ''' the parameter it travels under shows which is meant.
    ''' </summary>
    Public Const cParameterFormularId As String = "FORMULA_ID"
    Public Const cParameterFormularDescription As String = "FORMULA_DESCRIPTION"
    Public Const cParameterFormularStep As String = "FORMULA_STEP"
    Public Const cParameterFormularOperator As String = "FORMULA_OPERATOR"
    Public Const cParameterFormularOperant1 As String = "FORMULA_OPERANT_1"
    Public Const cParameterFormularOperant2 As String = "FORMULA_OPERANT_2"
    Public Const cParameterOperandType1 As String = "FORMULA_OPERANT_TYPE_1"
    Public Const cParameterOperandType2 As String = "FORMULA_OPERANT_TYPE_2"

    Public Const cOperandTypeElement As String = "ELEMENT"
    Public Const cOperandTypeConstant As String = "CONSTANT"
    Public Const cOperantTypeFormula As String = "FORMULA"
    ''' <summary>
    ''' cOperandTypeNull is the four-letter text "NULL". It is not equal to a Nothing string in a
    ''' Visual Basic comparison.
    ''' </summary>
    Public Const cOperandTypeNull As String = "NULL"

    Public Const cParameterDisplayVariableTexts As String = "DISPLAY_VARIABLE_TEXTS"
    Public Const cParameterLastChangedBy As String = "DISPLAY_LAST_CHANGED_BY"
    Public Const cParameterLastChangedTime As String = "DISPLAY_LAST_CHANGED_TIME"
    Public Const cParameterLastRefreshedTime As String = "DISPLAY_LAST_REFRESHED_TIME"
    ''' <summary>
    ''' cParameterQueryName sends "DISPLAY_QUERY_NAME", unrelated in text to cParameterQuery
    ''' ("QUERY") and cTextElementReptname.
    ''' </summary>
    Public Const cParameterQueryName As String = "DISPLAY_QUERY_NAME"
    Public Const cParameterQueryDescription As String = "DISPLAY_QUERY_DESCRIPTION"
    Public Const cParameterInfoCubeDescription As String = "DISPLAY_INFO_CUBE_DESCRIPTION"
    Public Const cParameterCurrentUser As String = "DISPLAY_CURRENT_USER"
    Public Const cParameterInfoProvider As String = "DISPLAY_INFOPROVIDER_NAME"
    Public Const cParameterKeyDate As String = "DISPLAY_KEYDATE"
    ''' <summary>
    ''' cParameterRollupTime ("ROLLUPTIME") lacks the DISPLAY_ prefix its neighbours carry, and it
    ''' is the same text as cTextElementRolluptime.
    ''' </summary>
    Public Const cParameterRollupTime As String = "ROLLUPTIME"
    Public Const cParameterDisplayCaption As String = "DISPLAY_CAPTION"

    Public Const cParameterPageDef As String = "PAGE_DEFINITION"

    ''' <summary>
    ''' cParameterRRI and cCMDRRI hold the same "RRI", as do cAppRRI and cMenuRRI, so the string
    ''' alone does not separate parameter, command, application and menu entry.
    ''' </summary>
    Public Const cParameterRRI As String = "RRI"
    Public Const cCMDRRI As String = "RRI"

    'Presentation Types
    Public Const cParameterPresentation As String = "PRESENTATION"

    'Universal Presentation Active Header Rows
    Public Const cParameterUniversalPresentationHierarchyActiveColumns As String = "UHRY_ACTIVE_COLUMNS"
    Public Const cParameterUniversalPresentationHierarchyLevelColumns As String = "UHRY_LEVEL_COLUMNS"

    Public Const cParameterUniversalPresentationHierarchyActiveRows As String = "UHRY_ACTIVE_ROWS"
    Public Const cParameterUniversalPresentationHierarchyLevelRows As String = "UHRY_LEVEL_ROWS"

    'Text types
    Public Const cParameterTextType As String = "TEXTTYPE"

    'Protection 
    Public Const cParameterProtection As String = "PROTECTION"

    Public Const cParameterAutoFit As String = "AUTOFIT"

    Public Const cParameterViewName As String = "VIEWNM"
    Public Const cParameterViewDescription As String = "VIEWTEXT"

    Public Const cParameterDisplayFilterTexts As String = "DISPLAY_FILTER_TEXTS"

    Public Const cParameterAllowFiltering As String = "ALLOW_FILTERING"

    Public Const cParameterAllowNavigation As String = "ALLOW_NAVIGATION"

    Public Const cParameterNumberOfDimsPerRow As String = "NUMBER_OF_DIMS_PER_ROW"
    Public Const cParameterDimensionOnColumns As String = "DISPLAY_DIMS_ON_COLUMNS"
    Public Const cParameterDimensionOnRows As String = "DISPLAY_DIMS_ON_ROWS"
    Public Const cParameterDimensionOnSlicer As String = "DISPLAY_DIMS_ON_SLICER"

    Public Const cParameterDisplayedDimensions As String = "DISPLAY_DIMENSIONS"
    Public Const cParameterFilteredDimensions As String = "FILTER_DIMENSIONS"

    Public Const cParameterDisplayIcons As String = "DISPLAY_ICONS"

    Public Const cParameterDisplayStyle As String = "DISPLAY_STYLE"

    ''' <summary>
    ''' These four display flags have no underscore after DISPLAY ("DISPLAYWARNINGS" and so on),
    ''' unlike the DISPLAY_ flags above, so they cannot be built by adding a suffix to a common
    ''' "DISPLAY_" stem.
    ''' </summary>
    Public Const cParameterDisplayWarnings As String = "DISPLAYWARNINGS"
    Public Const cParameterDisplaySuccess As String = "DISPLAYSUCCESS"
    Public Const cParameterDisplayErrors As String = "DISPLAYERRORS"
    Public Const cParameterDisplayInformation As String = "DISPLAYINFORMATION"

    'Info Input 
    Public Const cParameterInput As String = "INPUT"

    ''' <summary>
    ''' PN_ALERT_LEVEL sends "ALERT_LEVEL" from cParameterAlertLevel.
    ''' </summary>
    Public Const cParameterAlertLevel As String = "ALERT_LEVEL"

    ''' <summary>
    ''' Parameters.Sort repeats these three texts. cParameterSortObject is "ATTRINM", the same as
    ''' the Friend cParameterAttributeName.
    ''' </summary>
    Public Const cParameterSortType As String = "SORT_TYPE"
    Public Const cParameterSortObject As String = "ATTRINM"
    Public Const cParameterSortDir As String = "SORT_DIRECTION"
    ''' <summary>
    ''' PN_POSITION takes "POSITION" from cParameterPosition, and cParameterDataProviderPosition
    ''' holds the same text.
    ''' </summary>
    Public Const cParameterPosition As String = "POSITION"

    ''' <summary>
    ''' cParameterDrillState and cParameterToggleState hold the same "DRILL_STATE", so a received
    ''' parameter of that name cannot show which constant produced it. The one-character values in
    ''' the DrillState class are a separate set.
    ''' </summary>
    Public Const cParameterDrillState As String = "DRILL_STATE"
    Public Const cParameterToggleState As String = "DRILL_STATE"

    ''' <summary>
    ''' PN_STRUCTURE_MEMBER takes "STRUCTURE_MEMBER" from cParameterStructureMember.
    ''' </summary>
    Public Const cParameterStructureMember As String = "STRUCTURE_MEMBER"

    Public Const cParameterScalingFactor As String = "SCALING_FACTOR"
    Public Const cParameterDecimalPlaces As String = "DECIMAL_PLACES"
    Public Const cParameterEmphasis As String = "EMPHASIS"
    Public Const cParameterOrthogonalStructure As String = "ORTHOGONAL_STRUCTURE"

    ''' <summary>
    ''' PN_VALUE takes "VALUE" from cParameterValue, and "VALUE" is also a prefix of VALUE_HIGH and
    ''' VALUE_LOW.
    ''' </summary>
    Public Const cParameterValue As String = "VALUE"

    Public Const cParameterValueHigh As String = "VALUE_HIGH"
    Public Const cParameterValueLow As String = "VALUE_LOW"

    Public Const cParameterValueHighExt As String = "VALUE_HIGH_EXT"
    Public Const cParameterValueLowExt As String = "VALUE_LOW_EXT"

    Public Const cParameterChart As String = "CHART"
    Public Const cParameterChartSheetName As String = "CHART_SHEET"

    Public Const cParameterCommandRangeAddress As String = "COMMAND_RANGE_ADDRESS"

    ''' <summary>
    ''' The names with a double C ("CCONTEXT_...") are separate from the single-C ones, so
    ''' cParameterContextMenuItem and cParameterCustomContextMenuItem never hold equal text.
    ''' </summary>
    Public Const cParameterContextMenuItem As String = "CONTEXT_MENU_ITEM"
    Public Const cParameterContextMenuVisibility As String = "CONTEXT_MENU_VISIBILITY"

    Public Const cParameterCustomContextMenuItem As String = "CCONTEXT_MENU_ITEM"
    Public Const cParameterCustomContextMenuKey As String = "CCONTEXT_MENU_KEY"
    Public Const cParameterCustomContextMenuVisibility As String = "CCONTEXT_MENU_VISIBILITY"
    Public Const cParameterCustomContextMenuPosition As String = "CCONTEXT_MENU_POSITION"
    Public Const cParameterCustomContextMenuCellType As String = "CCONTEXT_MENU_CELLTYPE"
    Public Const cParameterCustomContextMenuFunction As String = "CCONTEXT_MENU_FUNCTION"

    Public Const cParameterZeroPresentation As String = "ZERO_PRESENTATION"

    Public Const cParameterButtonText As String = "BUTTONTEXT"
    Public Const cParameterOverwriteButtonPosition As String = "OVERWRITE_BUTTON_POSITION"
    Public Const cParameterSpecifyPositioning As String = "SPECIFY_POSITIONING"
    ''' <summary>
    ''' cParameterClipScrollbar is "CLIPMODESCROLL", a different string from cParameterClipModeX and
    ''' cParameterClipModeY and from ClipMode.cClipModeScroll ("SCROLL").
    ''' </summary>
    Public Const cParameterClipScrollbar As String = "CLIPMODESCROLL"

    Public Const cParameterRefreshData As String = "REFRESH_DATA"
    ''' <summary>
    ''' cParameterHideWorkbookDuringRender is "HIDE_WORKBOOK", the same text as
    ''' Parameters.Workbook.cWorkbookHide.
    ''' </summary>
    Public Const cParameterHideWorkbookDuringRender As String = "HIDE_WORKBOOK"
    Public Const cParameterProcessVariableOnRefresh As String = "PROCESS_VARIABLE"

    Public Const cParameterAllowDragAndDrop As String = "ALLOW_DRAG_AND_DROP"

    ''' <summary>
    ''' Parameters.Workbook.cWorkbookMode repeats cParameterWorkbookMode, and
    ''' Parameters.Workbook.cWorkbookPassword repeats cParameterWorkbookPassword.
    ''' </summary>
    Public Const cParameterWorkbookMode As String = "WORKBOOK_MODE"
    Public Const cParameterTransferMode As String = "TRANSFER_MODE"

    Public Const cParameterParentMode As String = "PARENT_MODE"
    Public Const cParameterParentValue As String = "PARENT_VALUE"
    Public Const cParameterAttachMacro As String = "ATTACH_MACRO"
    Public Const cParameterProtectWB As String = "PROTECT_WORKBOOK"
    Public Const cParameterWorkbookPassword As String = "WORKBOOK_PASSWORD"
    ''' <summary>
    ''' "REFRESH_EXIT_MACRO" is a prefix of "REFRESH_EXIT_MACRO_DEACTIVATED", so the two need an
    ''' exact comparison.
    ''' </summary>
    Public Const cParameterExitOnRefreshMacroName As String = "REFRESH_EXIT_MACRO"
    Public Const cParameterExitOnRefreshDeactivated As String = "REFRESH_EXIT_MACRO_DEACTIVATED"

    Public Const cParameterParentObjectName As String = "PARENT_NAME"
    Public Const cParameterParentObjectType As String = "PARENT_TYPE"

    Public Const cParameterStructureName As String = "STRUCTURE_NAME"

    Public Const cParameterPROFF As String = "PROFF"
    Public Const cParameterISDIRTY As String = "ISDIRTY"
    Public Const cParameterRQV As String = "RQV"


    ''' <summary>
    ''' The cell limit texts form two separate sets: CELL_LIMIT with DEF and MAX here, and
    ''' ANALYZER_LIMIT_DEF, ANALYZER_LIMIT_MAX, CELL_LIMIT_DP and CELL_LIMIT_VALUE further down. No
    ''' text is shared between them.
    ''' </summary>
    Public Const cParameterCellLimit As String = "CELL_LIMIT"
    Public Const cParameterCellLimitDef As String = "DEF"
    Public Const cParameterCellLimitMax As String = "MAX"

    Public Const cParameterSuppression As String = "SUPPRESSION"
    Public Const cParameterRefreshWBOnOpen As String = "REFRESH_WB_ON_OPEN"
    Public Const cParameterZeroSuppression As String = "ZERO_SUPPRESSION"
    Public Const cParameterZeroText As String = "ZERO_TEXT"
    Public Const cParameterShowDocumentsOnData As String = "SHOW_TRAN_DOCUMENTS"
    Public Const cParameterShowDocumentsOnMasterData As String = "SHOW_MAST_DOCUMENTS"
    ''' <summary>
    ''' cParameterRRIVariableName and cParameterRRIVariableValue are different strings from
    ''' cParameterVarName and cParameterVarValue.
    ''' </summary>
    Public Const cParameterRRIVariableName As String = "RRI_VARIABLE_NAME"
    Public Const cParameterRRIVariableValue As String = "RRI_VARIABLE_VALUE"
    Public Const cParameterShowDragAndRelateLinks As String = "SHOW_BOR_OBJECTS"
    Public Const cParameterShowMetaDocuments As String = "SHOW_META_DOCUMENTS"
    Public Const cParameterShowPersVariables As String = "SHOW_PERS_VARIABLES"

    Public Const cParameterRangeForVarValuesAddress As String = "RANGE_FOR_VARVALUES_ADDRESS"
    Public Const cParameterRangeForVarValuesSheetName As String = "RANGE_FOR_VARVALUES_SHEET"

    'Typess of commands
    Public Const cCMDDrillToLevel As String = "DRILL_TO_LEVEL"

    'methods
    Public Const cCMDInit As String = "INIT"
    ''' <summary>
    ''' PV_SET_NAV_STATE takes "SET_NAV_STATE" from cCMDSetNavState.
    ''' </summary>
    Public Const cCMDSetNavState As String = "SET_NAV_STATE"

    Public Const cCMDSetItem As String = "SET_ITEM"
    Public Const cCMDRemoveItem As String = "REMOVE_ITEM"

    Public Const cCMDSetConnection As String = "SET_CONNECTION"
    Public Const cCMDRemoveConnection As String = "REMOVE_CONNECTION"

    Public Const cUseOptimizeStorage As String = "USE_OPTIMIZE_STORAGE"
    Public Const cOptimizeForLargeWorkbook As String = "OPTIMIZE_LARGE_WORKBOOK"


    ''' <summary>
    ''' Commands.DataProvider repeats these three commands with the same texts.
    ''' </summary>
    Public Const cCMDSetDataProvider As String = "SET_DATA_PROVIDER"
    Public Const cCMDRemoveDataProvider As String = "REMOVE_DATA_PROVIDER"
    Public Const cCMDResetDataProvider As String = "RESET_DATA_PROVIDER"


    ''' <summary>
    ''' cCMDSort equals Commands.cSort.
    ''' </summary>
    Public Const cCMDSort As String = "SORT"

    Public Const cCMDGetTemplate As String = "GET_TEMPLATE"
    ''' <summary>
    ''' The EXPAND and COLLAPSE commands are whole words, separate from the one-letter state codes
    ''' "E" and "C" of cSymbolType_Expanded and cSymbolType_Collapsed.
    ''' </summary>
    Public Const cCMDExpand As String = "EXPAND"
    Public Const cCMDCollapse As String = "COLLAPSE"

    Public Const cCMDOpenQuery As String = "OPEN_QUERY"

    ''' <summary>
    ''' Commands.Workbook repeats the open and save commands. cCMDWorkbookID and cCMDWorkbookContent
    ''' send "WORKBOOK_ID" and "WORKBOOK_CONTENT", while Commands.Workbook.cGetWorkbookID and
    ''' cGetWorkbookContent add a GET_ prefix. cCMDWorkbookID is also the same text as the parameter
    ''' cParameterWorkbookId.
    ''' </summary>
    Public Const cCMDOpenWorkbook As String = "OPEN_WORKBOOK"
    Public Const cCMDSaveNewWorkbook As String = "SAVE_NEW_WORKBOOK"
    Public Const cParameterWorkbookTitle As String = "WORKBOOK_TITLE"
    ''' <summary>
    ''' cParameterRole and cParameterWorkbookTitle match Parameters.Workbook.cWorkbookRole and
    ''' cWorkbookTitle.
    ''' </summary>
    Public Const cParameterRole As String = "WORKBOOK_ROLE"
    Public Const cCMDWorkbookID As String = "WORKBOOK_ID"

    Public Const cCMDWorkbookContent As String = "WORKBOOK_CONTENT"

    Public Const cCMDSetReferenceQueryView As String = "SET_REFERENCE_VIEW"

    Public Const cCMDSetProvideResultOffline As String = "SET_PROVIDE_RESULT_OFFLINE"

    Public Const cCMDSaveExistingWorkbook As String = "SAVE_EXISTING_WORKBOOK"

    Public Const cCMDInvokeSelector As String = "INVOKE_SELECTOR"

    'properties of the workbook
    Public Const cCmdWorkbookDescription As String = "WORKBOOK_DESCRIPTION"
    ''' <summary>
    ''' These two carry GET_ texts that match Commands.Workbook.cGetWorkbookFileExtension and
    ''' cGetWorkbookFilesize, while cCmdWorkbookDescription above has no GET_ prefix.
    ''' </summary>
    Public Const cCmdWorkbookFileExtension As String = "GET_WORKBOOK_FILE_EXT"
    Public Const cCmdWorkbookFileSize As String = "GET_WORKBOOK_FILE_SIZE"


    Public Const cCMDRemoveFilter As String = "REMOVE_FILTER"

    Public Const cCMDSetWorkbookProperties As String = "SET_WORKBOOK_PROPERTIES"

    ''' <summary>
    ''' cCMDNothing is the seven-letter text "NOTHING", not the Visual Basic Nothing value.
    ''' </summary>
    Public Const cCMDNothing As String = "NOTHING"

    Public Const cCMDSetAttribute As String = "SET_ATTRIBUTE"

    ''' <summary>
    ''' "SET_HIERARCHY" is a prefix of "SET_HIERARCHY_STATE", so compare whole values.
    ''' Commands.Hierarchy repeats both texts.
    ''' </summary>
    Public Const cCMDSetHierarchyState As String = "SET_HIERARCHY_STATE"

    Public Const cCMDSetHierarchy As String = "SET_HIERARCHY"

    Public Const cCMDSetSuppression As String = "SET_SUPPRESSION"

    Public Const cCMDSetSelectorType As String = "SET_SELECTOR_TYPE"

    ''' <summary>
    ''' "SET_FILTER" is a prefix of "SET_FILTER_USER_INPUT", so the two commands need an exact
    ''' comparison.
    ''' </summary>
    Public Const cCMDSetFilter As String = "SET_FILTER"
    Public Const cCMDSetFilterFromUserInput As String = "SET_FILTER_USER_INPUT"

    Public Const cCMDSetPresentation As String = "SET_PRESENTATION"

    Public Const cCMDSetProperties As String = "SET_PROPERTIES"

    Public Const cParameterSignPresentation As String = "SIGN_PRESENTATION"



    'Command types
    Public Const cCMDSwitchAxes As String = "SWITCH_AXES"

    Public Const cCMDExchange As String = "EXCHANGE"

    Public Const cCMDBack As String = "BACK"

    Public Const cCMDProcessVariableScreen As String = "PROCESS_VARIABLE_SCREEN"

    Public Const cCMDReset As String = "RESET"

    Public Const cCMDForward As String = "FORWARD"

    Public Const cCMDSetDrillState As String = "SET_DRILL_STATE"

    'Value check and submit
    Public Const cCMDValueCheck As String = "VALUE_CHECK"

    Public Const cCMDGetMembers As String = "GET_MEMBERS"

#Region "Parameter definitions"

    ''' <summary>
    ''' The axis values are single characters. cAxisS is one space, which Trim reduces to an empty
    ''' string, so a trimmed value no longer matches it. Parameters.Axis.Values repeats all three.
    ''' </summary>
    Public Const cAxisX As String = "X"
    Public Const cAxisY As String = "Y"
    Public Const cAxisS As String = " "

    Public Const cParameterNumberOfDisplayedValues As String = "MAX_DISPLAY_VALUE"
    Public Const cParameterExcelName As String = "EXCEL_NAME"
    Public Const cParameterStatus As String = "STATUS"
    Public Const cParameterSetStatus As String = "SET_STATUS"

    Public Const cParameterPlanId As String = "PLAN_ID"

    Public Const cParameterSessionId As String = "SESSION_ID"

    Public Const cParameterArea As String = "AREA"

    'Sort types
    Public Const cSortTypeKey As String = "K"
    ''' <summary>
    ''' Sorting by value uses "W", not "V". Parameters.Sort.SortType repeats these letters.
    ''' </summary>
    Public Const cSortTypeText As String = "T"
    Public Const cSortTypeValue As String = "W"
    Public Const cSortTypeSelection As String = "S"
    Public Const cSortTypeHierarchy As String = "H"

    'Sorting direction
    Public Const cSortDirAscending As String = "A"
    Public Const cSortDirDescending As String = "D"

    ''' <summary>
    ''' Parameters.Presentation.Types repeats these values. "TEXT" is also cParameterText, a
    ''' parameter name, and the short, medium and long variants end in _SH, _MD and _LG.
    ''' </summary>
    Public Const cPresentationText As String = "TEXT"
    Public Const cPresentationKey As String = "KEY"
    Public Const cPresentationTextKey As String = "TEXT_KEY"
    Public Const cPresentationKeyText As String = "KEY_TEXT"
    Public Const cPresentationNone As String = "NONE"

    Public Const cPresentationKeyTextShort As String = "KEY_TEXT_SH"
    Public Const cPresentationShortText As String = "TEXT_SH"
    Public Const cPresentationTextKeyShort As String = "TEXT_KEY_SH"

    Public Const cPresentationKeyTextMedium As String = "KEY_TEXT_MD"
    Public Const cPresentationMediumText As String = "TEXT_MD"
    Public Const cPresentationTextKeyMedium As String = "TEXT_KEY_MD"

    Public Const cPresentationKeyTextLong As String = "KEY_TEXT_LG"
    Public Const cPresentationLongText As String = "TEXT_LG"
    Public Const cPresentationTextKeyLong As String = "TEXT_KEY_LG"

    'Text Types
    Public Const cTextTypeShort As String = "SHORT"
    ''' <summary>
    ''' Parameters.Text.TextType repeats these text types. The middle length is "MIDDLE" here, while
    ''' the presentation variants above use _MD.
    ''' </summary>
    Public Const cTextTypeMiddle As String = "MIDDLE"
    Public Const cTextTypeLong As String = "LONG"
    Public Const cTextTypeDefault As String = "DEFAULT"

#End Region

    'RECIEVER
    Public Const cRecieverDataProviders As String = "DATA_PROVIDERS"
    ''' <summary>
    ''' Parameters.Receivers.Types repeats these receiver values. "DATA_PROVIDER" is also
    ''' cParameterDataProviderName, and "DATA_PROVIDERS" differs from it only by the trailing S, so
    ''' a prefix test cannot tell them apart.
    ''' </summary>
    Public Const cRecieverDataProvider As String = "DATA_PROVIDER"
    Public Const cRecieverConnections As String = "CONNECTIONS"
    Public Const cRecieverConnection As String = "CONNECTION"
    Public Const cRecieverItems As String = "ITEMS"
    ''' <summary>
    ''' The HELPWINDOW_ receivers run the word after the prefix together.
    ''' "HELPWINDOW_VARIABLESCREEN" therefore contains no "VARIABLE_SCREEN" and never equals
    ''' cDialogVariableScreen.
    ''' </summary>
    Public Const cReceiverOpenQuery As String = "HELPWINDOW_OPENQUERY"
    Public Const cReceiverContextMenu As String = "HELPWINDOW_CONTEXTMENU"
    Public Const cReceiverSelector As String = "HELPWINDOW_SELECTOR"
    Public Const cReceiverVariableScreen As String = "HELPWINDOW_VARIABLESCREEN"


    Public Const cParameterQueryDefinition As String = "QUERY_DEFINITION"

    'Boolean flags
    Public Const cBoolTrue As String = "X"
    Public Const cBoolFalse As String = ""

    'Context menu entries
    Public Const cMenuCustom As String = "CUSTOM"
    ''' <summary>
    ''' The menu codes are strings, many with leading zeros, and must stay strings: "033" turned
    ''' into the number 33 and back becomes "33", which matches nothing here. Some codes are shared:
    ''' "503" by cMenuCharacteristicProperties and cMenuValueProperties, "310" by cMenuFilterOnAxis
    ''' and cMenuFilterValueOnAxis, and "308" by cMenuEnhanced and cVisMenuEnhanced.
    ''' </summary>
    Public Const cMenuBack As String = "033"
    Public Const cMenuBackToStart As String = "034"
    Public Const cMenuBookmark As String = "309"
    Public Const cMenuBookmarkWithData As String = "315"
    Public Const cMenuCalculateResult As String = "L02"
    Public Const cMenuCalculateValue As String = "L03"
    Public Const cMenuCharacteristicProperties As String = "503"
    Public Const cMenuCumulateValue As String = "L04"
    Public Const cMenuCurrencyConversion As String = "035"
    Public Const cMenuDocumentCreate As String = "DOCCREATE"
    Public Const cMenuDisplayDocument As String = "DOCDISPLAY"
    Public Const cMenuDrillDown As String = "052"
    Public Const cMenuDrillUpGIS As String = "DrillupGIS"
    Public Const cMenuEnhanced As String = "308"
    Public Const cMenuExchangeObjects As String = "053"
    Public Const cMenuExport As String = "500"
    Public Const cMenuFilter As String = "141"
    Public Const cMenuFilterChart As String = "FilterChart"
    Public Const cMenuFilterDrillDown As String = "140"
    Public Const cMenuFilterOnAxis As String = "310"
    Public Const cMenuFilterOnAxisChart As String = "FilterAxisChart"
    Public Const cMenuRefresh As String = "Refresh"
    Public Const cMenuForward As String = "278"
    Public Const cMenuHierarchyDrill As String = "216"
    Public Const cMenuHierarchyNodeExpand As String = "293"
    Public Const cMenuHierarchyNodeCollapse As String = "294"
    ''' <summary>
    ''' "L24" and "L25" are separate codes from cMenuHierarchyState ("HIERSTATE") and
    ''' cMenuHierarchyNodeDrill ("HIERNODEDRILL").
    ''' </summary>
    Public Const cMenuHierarchyStateActivate As String = "L24"
    Public Const cMenuHierarchyNodeDrill As String = "HIERNODEDRILL"
    Public Const cMenuHierarchyState As String = "HIERSTATE"
    Public Const cMenuHierarchyStateDeactivate As String = "L25"
    Public Const cMenuQueryProperties As String = "504"
    Public Const cMenuRemoveDrillDown As String = "191"
    Public Const cMenuRemoveFilter As String = "273"
    Public Const cMenuRRI As String = "RRI"
    Public Const cMenuSimple As String = "307"
    Public Const cMenuFilterValueOnAxis As String = "310"
    Public Const cMenuSelectFilter As String = "L30"
    Public Const cMenuSort As String = "185"
    Public Const cMenuSwitchAxis As String = "312"
    Public Const cMenuValueProperties As String = "503"
    Public Const cMenuDrillDownRow As String = "L28"
    Public Const cMenuDrillDownCol As String = "L29"
    Public Const cMenuSortUp As String = "059"
    Public Const cMenuSortUpKey As String = "186"
    Public Const cMenuSortUpText As String = "188"
    Public Const cMenuSortDown As String = "060"
    Public Const cMenuSortDownKey As String = "187"
    Public Const cMenuSortDownText As String = "189"
    Public Const cMenuF4 As String = "F4"
    ''' <summary>
    ''' cMenuValueCheck and cMenuValueSubmit use mixed case. Visual Basic's default binary
    ''' comparison is case-sensitive, so "ValueCheck" does not equal "VALUECHECK", and it is also
    ''' different from cCMDValueCheck ("VALUE_CHECK").
    ''' </summary>
    Public Const cMenuValueCheck As String = "ValueCheck"
    Public Const cMenuValueSubmit As String = "ValueSubmit"

    Public Const cParameterFlatList As String = "FLAT_LIST"
    Public Const cNavKeyfDef As String = "C13"

    Public Const cDialogStateCanceled As String = "CANCELED"
    Public Const cDialogStateOkay As String = "OKAY"

    Public Const cResultSuppressionAlways As String = "ALWAYS"
    Public Const cResultSuppressionNever As String = "NEVER"
    Public Const cResultSuppressionConditional As String = "CONDITIONAL"

    Public Const cClassicStyle As String = "CLASSIC"
    ''' <summary>
    ''' cCustomStyle holds "CUSTOM", the same text as cMenuCustom.
    ''' </summary>
    Public Const cCustomStyle As String = "CUSTOM"
    Public Const cParameterNavblockStyle As String = "NAV_BLOCK_STYLE"

    ''' <summary>
    ''' The visibility and position codes share the numbering of the cMenu codes, and "308" appears
    ''' in both sets.
    ''' </summary>
    Public Const cVisMenuInvisible As String = "097"
    Public Const cVisMenuAlways As String = "096"
    Public Const cVisMenuEnhanced As String = "308"
    Public Const cPosMenuTop As String = "275"
    Public Const cPosMenuBottom As String = "276"
    Public Const cMenuDrillAcross As String = "DRILLACROSS"

    Public Const cAnalyzerLimitDef As String = "ANALYZER_LIMIT_DEF"
    Public Const cAnalyzerLimitMax As String = "ANALYZER_LIMIT_MAX"
    Public Const cCellLimitDp As String = "CELL_LIMIT_DP"
    Public Const cCellLimitValue As String = "CELL_LIMIT_VALUE"

    ''' <summary>
    ''' Parameters.ClipMode.cX and cY repeat these two texts, and the clip mode values exist only in
    ''' that class.
    ''' </summary>
    Public Const cParameterClipModeX As String = "CLIPMODEX"
    Public Const cParameterClipModeY As String = "CLIPMODEY"

    ''' <summary>
    ''' The read modes are whole phrases with spaces and a letter in parentheses, repeated in
    ''' Parameters.ReadMode.Modes. The letters Q, D and M are the texts of cQueryData,
    ''' cDimensionData and cMasterData, but a one-letter code never equals any of these phrases.
    ''' </summary>
    Public Const cReadModePostedValues As String = "Posted values (Q)"
    Public Const cReadModeDimensionTable As String = "Dimension table (D)"
    Public Const cReadModeMasterdata As String = "Masterdata table (M)"

    'Variants
    Public Const cSaveAndReuseVarFlagDP As String = "SAVENREUSE"
    Public Const cParameterAppName As String = "APPNAME"
    Public Const cParameterAppType As String = "APPTYPE"
    ''' <summary>
    ''' "GET_VARIANT" is a prefix of "GET_VARIANT_CATALOG", and "SET_VARIANT" is a prefix of
    ''' "SET_VARIANT_VALUES", so the variant commands need exact comparisons.
    ''' </summary>
    Public Const cCmdGetVariantCatalog As String = "GET_VARIANT_CATALOG"
    Public Const cCmdGetVariant As String = "GET_VARIANT"
    Public Const cCmdSaveVariant As String = "SAVE_VARIANT"
    Public Const cCmdDeleteVariant As String = "DELETE_VARIANT"
    Public Const cCmdChangeVariant As String = "CHANGE_VARIANT"
    Public Const cCmdCheckEditVariant As String = "CHECK_EDIT_VARIANT"
    Public Const cCmdGetDefaultVariant As String = "GET_DEFAULT_VARIANT"
    Public Const cCmdSetDefaultVariant As String = "SET_DEFAULT_VARIANT"
    Public Const cCmdVariants As String = "VARIANTS"
    Public Const cCmdSetVariantValues As String = "SET_VARIANT_VALUES"
    Public Const cParameterObjNm As String = "OBJNM"
    Public Const cParameterTLOGO As String = "TLOGO"
    Public Const cParameterStartVariant As String = "START_VARIANT"
    Public Const cCmdSetVariant As String = "SET_VARIANT"
    ''' <summary>
    ''' cVariantPersPrefix is five characters, an exclamation mark followed by PERS. A StartsWith
    ''' test against it must include the exclamation mark.
    ''' </summary>
    Public Const cVariantPersPrefix As String = "!PERS"

    'Variables
    Public Const cParameterSubCmd As String = "SUBCMD"
    Public Const cProcessVariables As String = "PROCESS_VARIABLES"
    Public Const cVariableSetValues As String = "SET_VALUE"
    Public Const cGetF4Parameters As String = "VAR_GET_F4_PARAMETERS"
    ''' <summary>
    ''' VAR_SUBMIT and VAR_CHECK are different strings from cCMDValueCheck ("VALUE_CHECK") and from
    ''' the menu codes ValueCheck and ValueSubmit.
    ''' </summary>
    Public Const cVariableSubmit As String = "VAR_SUBMIT"
    Public Const cVariableCheck As String = "VAR_CHECK"
    ''' <summary>
    ''' cVarId ("VAR_ID") and cVarIDNoUS ("VARID") differ only by the underscore and are separate
    ''' texts.
    ''' </summary>
    Public Const cVarId As String = "VAR_ID"
    Public Const cVarSign As String = "VAR_SIGN"
    Public Const cVarValueNodeIobjName As String = "VAR_NODE_IOBJNM"
    Public Const cVarValueLowExt As String = "VAR_VALUE_LOW_EXT"
    Public Const cVarValueHighExt As String = "VAR_VALUE_HIGH_EXT"
    Public Const cVarOperator As String = "VAR_OPERATOR"
    Public Const cVarValueExt As String = "VAR_VALUE_EXT"
    Public Const cParameterReqNo As String = "REQUEST_NO"
    Public Const cParameterMeltVariables As String = "MELT_VARIABLES"
    Public Const cParameterUseVarsFromWb As String = "USE_VARS_FROM_WB"
    Public Const cParameterForceRefresh As String = "FORCE_REFRESH"
    Public Const cVarIDNoUS As String = "VARID"
    Public Const cVarPers As String = "VAR_PERS_VAR"
    Public Const cVarDelPers As String = "VAR_DEL_VAR"
    Public Const cVarPersName As String = "PERS_VAR_NAME"
    ''' <summary>
    ''' cFilterValLowExt holds the same "FILTER_VALUE_LOW_EXT" as cParameterFilterValueLowExt and
    ''' Parameters.Filter.cValueLowExt.
    ''' </summary>
    Public Const cFilterValLowExt As String = "FILTER_VALUE_LOW_EXT"
    Public Const cVarLines As String = "VAR_LINES"
    ''' <summary>
    ''' cRequired is "X", the same text as Bool.cTrue and DrillState.cOff.
    ''' </summary>
    Public Const cRequired As String = "X"
    ''' <summary>
    ''' cVarName and cVarValue repeat cParameterVarName and cParameterVarValue.
    ''' </summary>
    Public Const cVarName As String = "VAR_NAME"
    Public Const cVarValue As String = "VAR_VALUE"
    Public Const cDoVarScreenSerialization As String = "DO_SERIALIZATION"
    Public Const cExcludeVarFromVariant As String = "EXCLUDE_VAR"
    Public Const cExcludeVarFromDP As String = "EXCLUDE_DP"

    'Variable types
    Public Const cCharacteristicValueVariable As String = "1"
    ''' <summary>
    ''' The variable types are the digit strings "1" to "5". Compare them as strings and not as
    ''' numbers, so that a value of "01" is not taken for "1".
    ''' </summary>
    Public Const cHierarchyNodeVariable As String = "2"
    Public Const cTextVariable As String = "3"
    Public Const cFormulaVariable As String = "4"
    Public Const cHierarchyVariable As String = "5"

    'Data types
    Public Const cPostingperiodYYYYMM As String = "ACCP"
    ''' <summary>
    ''' The data type codes are upper-case strings of three or four letters (RAW and DEC have
    ''' three), so padding or slicing to a fixed width has to allow for both lengths.
    ''' </summary>
    Public Const cCharacterString As String = "CHAR"
    Public Const cClient As String = "CLNT"
    Public Const cCurrencyKey As String = "CUKY"
    Public Const cCurrencyField As String = "CURR"
    Public Const cDateField As String = "DATS"
    Public Const cAmountField As String = "DEC"
    Public Const cFloatingPointNumber As String = "FLTP"
    Public Const cOneByteInteger As String = "INT1"
    Public Const cTwoByteInteger As String = "INT2"
    Public Const cFourByteInteger As String = "INT4"
    Public Const cLanguagekey As String = "LANG"
    Public Const cLongCharacterString As String = "LCHR"
    Public Const cCharStringWithNum As String = "NUMC"
    Public Const cPrecision As String = "PREC"
    Public Const cQuantityField As String = "QUAN"
    Public Const cRaw As String = "RAW"
    Public Const cByteString As String = "RSTR"
    Public Const cShortCharString As String = "SSTR"
    Public Const cCharStringVarLength As String = "STRG"
    Public Const cTimeField As String = "TIMS"
    Public Const cUnit As String = "UNIT"

    'Selection types
    Public Const cParSelSinglevalue As String = "P"
    ''' <summary>
    ''' The selection letters overlap other groups. "S" is also cSortTypeSelection and
    ''' cSingFigShortText, "T" is also cSortTypeText and cTrex, "P" is cPlanning, and "Q" is
    ''' cQueryData, so only the parameter that carries a letter decides its meaning.
    ''' </summary>
    Public Const cParSelSelOpt As String = "S"
    Public Const cParSelMultipleSingle As String = "M"
    Public Const cParSelInterval As String = "I"
    Public Const cParSelTable As String = "T"
    Public Const cParSelQuery As String = "Q"

    'Entry types
    Public Const cEntTypMandatory As String = "1"
    ''' <summary>
    ''' Among the entry types, mandatory is "1" and optional "0". The constants are not listed in
    ''' the numeric order of their texts.
    ''' </summary>
    Public Const cEntTypOptional As String = "0"
    Public Const cEntTypMandatoryIniNotAllowed As String = "2"

    ''' <summary>
    ''' "#NV" and "#NU" are ordinary string constants that begin with "#". They differ in their last
    ''' letter only.
    ''' </summary>
    Public Const cNotExistsValue As String = "#NV"
    Public Const cNotUniqueValue As String = "#NU"
    ''' <summary>
    ''' cDefaultRangeSnR has the form of the part of an Excel reference that follows a sheet name:
    ''' the "!" separator and the absolute cell address $C$239. It becomes a full reference only
    ''' with a sheet name in front of it.
    ''' </summary>
    Public Const cDefaultRangeSnR As String = "!$C$239"

    ''' <summary>
    ''' SingleFigure repeats these letters. cSingFigBlank is one space and, like cAxisS, no longer
    ''' matches after Trim.
    ''' </summary>
    Public Const cSingFigBlank As String = " "
    Public Const cSingFigExtKey As String = "E"
    Public Const cSingFigIntKey As String = "I"
    Public Const cSingFigShortText As String = "S"
    Public Const cSingFigLongText As String = "L"
    Public Const cSingFigMediumText As String = "M"
    Public Const cSingFigAttribute As String = "A"

    ''' <summary>
    ''' SelectOptions.Signs repeats these signs. "E" and "I" are also cSingFigExtKey and
    ''' cSingFigIntKey.
    ''' </summary>
    Public Const cSignExcluding As String = "E"
    Public Const cSignIncluding As String = "I"

    ''' <summary>
    ''' SelectOptions.Operators repeats most of these codes but not AL, AG, NA and HL, which appear
    ''' only here and through BExChaResOptionEnum. cOperatorFixedValue is "EQ", the same as
    ''' cOperatorEqual, so BExChaResOptionEnum.EQ and BExExcOperatorEnum.EQ send the same text.
    ''' </summary>
    Public Const cOperatorEqual As String = "EQ"
    Public Const cOperatorNotEqual As String = "NE"
    Public Const cOperatorGreater As String = "GT"
    Public Const cOperatorLesser As String = "LT"
    Public Const cOperatorLesserOrEqual As String = "LE"
    Public Const cOperatorGreaterOrEqual As String = "GE"
    Public Const cOperatorBetween As String = "BT"
    Public Const cOperatorNotBetween As String = "NB"
    ''' <summary>
    ''' The top and bottom operators come in pairs that differ in their first letter: TC and BC, TS
    ''' and BS, TP and BP.
    ''' </summary>
    Public Const cOperatorTopN As String = "TC"
    Public Const cOperatorBottomN As String = "BC"
    Public Const cOperatorTopSum As String = "TS"
    Public Const cOperatorBottomSum As String = "BS"
    Public Const cOperatorTopPercent As String = "TP"
    Public Const cOperatorBottomPercent As String = "BP"
    Public Const cOperatorEverything As String = "AL"
    Public Const cOperatorTotalsOnly As String = "AG"
    Public Const cOperatoreEverythingExceptTotals As String = "NA"
    Public Const cOperatorFixedValue As String = "EQ"
    Public Const cOperatorLevel As String = "HL"
    ''' <summary>
    ''' Each cOperatorText constant holds the same text as the cParameterOperator constant with the
    ''' same ending; for example, cOperatorTextSQRT and cParameterOperatorSQRT are both "SQRT".
    ''' </summary>
    Public Const cOperatorTextEXP As String = "EXP"
    Public Const cOperatorTextLOG As String = "LOG"
    Public Const cOperatorTextLOG10 As String = "LOG10"
    Public Const cOperatorTextNODIM As String = "NODIM"
    Public Const cOperatorTextSQRT As String = "SQRT"
    Public Const cOperatorTextABS As String = "ABS"
    Public Const cOperatorTextCEIL As String = "CEIL"
    Public Const cOperatorTextFLOOR As String = "FLOOR"
    Public Const cOperatorTextFRAC As String = "FRAC"
    Public Const cOperatorTextMIN0 As String = "MIN0"
    Public Const cOperatorTextMAX0 As String = "MAX0"
    Public Const cOperatorTextSIGN As String = "SIGN"
    Public Const cOperatorTextTRUNC As String = "TRUNC"
    Public Const cOperatorTextSIN As String = "SIN"
    Public Const cOperatorTextSINH As String = "SINH"
    Public Const cOperatorTextCOS As String = "COS"
    Public Const cOperatorTextCOSH As String = "COSH"
    Public Const cOperatorTextTAN As String = "TAN"
    Public Const cOperatorTextTANH As String = "TANH"
    Public Const cOperatorTextASIN As String = "ASIN"
    Public Const cOperatorTextACOS As String = "ACOS"
    Public Const cOperatorTextATAN As String = "ATAN"
    Public Const cOperatorTextDATE As String = "DATE"
    Public Const cOperatorTextTIME As String = "TIME"
    Public Const cOperatorTextNDIV0 As String = "NDIV0"
    Public Const cOperatorTextNOERR As String = "NOERR"
    ''' <summary>
    ''' SelectOptions.Operators.cContainsPattern repeats cOperatorContainsPattern ("CP").
    ''' </summary>
    Public Const cOperatorContainsPattern As String = "CP"

    Public Const cCMDSetResultPosition As String = "SET_RESULT_POSITION"
    Public Const cParameterResultPosition As String = "RESULT_POSITION"

    ''' <summary>
    ''' TextElements repeats these texts. ROLLUPTIME, ROLLUP_TIME and ROLLUP_DATE are three
    ''' different strings, and ROLLUPTIME is also cParameterRollupTime.
    ''' </summary>
    Public Const cTextElementAuthor As String = "AUTHOR"
    Public Const cTextElementInfocube As String = "INFOCUBE"
    Public Const cTextElementModtime As String = "MODTIME"
    Public Const cTextElementModuser As String = "MODUSER"
    Public Const cTextElementReptname As String = "REPTNAME"
    Public Const cTextElementReptxtlg As String = "REPTXTLG"
    Public Const cTextElementRolluptime As String = "ROLLUPTIME"
    Public Const cTextElementRollup_time As String = "ROLLUP_TIME"
    Public Const cTextElementRollup_date As String = "ROLLUP_DATE"
    Public Const cTextElementSrdate As String = "SRDATE"
    Public Const cTextElementSyuser As String = "SYUSER"
    Public Const cTextElementSyuzeit As String = "SYUZEIT"

    ''' <summary>
    ''' These one-letter codes overlap other groups. "A" is also cSingFigAttribute and
    ''' cSortDirAscending, "D" is also cSortDirDescending, and "M" is also cSingFigMediumText.
    ''' </summary>
    Public Const cMasterData As String = "M"
    Public Const cDimensionData As String = "D"
    Public Const cQueryData As String = "Q"
    Public Const cPlanning As String = "P"
    Public Const cAttribute As String = "A"
    Public Const cTrex As String = "T"


    ''' <summary>
    ''' Unlike the nested classes after it, ConType is not NotInheritable. Its only constructor is
    ''' private, so it cannot be created from outside its own body.
    ''' </summary>
    Public Class ConType


        ''' <summary>
        ''' The codes are the strings "1" to "4". The same digits serve as variable types and as
        ''' ObjectPositioning.Placement values, so the digit alone does not show its group.
        ''' </summary>
        Public Const cCondition As String = "1"
        Public Const cException As String = "2"
        Public Const cFilter As String = "3"
        Public Const cLocaCalculation As String = "4"
        ''' <summary>
        ''' This empty private constructor is the class's only constructor, so New ConType()
        ''' compiles only inside ConType.
        ''' </summary>
        Private Sub New()

        End Sub
    End Class

    'Commands 
    Public NotInheritable Class Commands

        ''' <summary>
        ''' Commands.cSort equals cCMDSort. The nested classes group command texts, most of which
        ''' also exist as top-level cCMD or cCmd constants; Workbook, Query and Planning also hold
        ''' some that do not.
        ''' </summary>
        Public Const cSort As String = "SORT"

        'Workbooks
        Public NotInheritable Class Workbook
            Public Const cOpenWorkbook As String = "OPEN_WORKBOOK"
            Public Const cSaveNewWorkbook As String = "SAVE_NEW_WORKBOOK"
            Public Const cSaveExistingWorkbook As String = "SAVE_EXISTING_WORKBOOK"

            ''' <summary>
            ''' cGetWorkbookID and cGetWorkbookContent carry GET_ prefixes that cCMDWorkbookID and
            ''' cCMDWorkbookContent lack.
            ''' </summary>
            Public Const cGetWorkbookID As String = "GET_WORKBOOK_ID"
            Public Const cGetWorkbookContent As String = "GET_WORKBOOK_CONTENT"


            ''' <summary>
            ''' cGetWorkbookDescription is "WORKBOOK_DESCRIPTION" without GET_. It matches
            ''' cCmdWorkbookDescription, not cCMDGetWorkbookDescription.
            ''' </summary>
            Public Const cGetWorkbookDescription As String = "WORKBOOK_DESCRIPTION"
            Public Const cGetWorkbookFilesize As String = "GET_WORKBOOK_FILE_SIZE"
            Public Const cGetWorkbookFileExtension As String = "GET_WORKBOOK_FILE_EXT"

            ''' <summary>
            ''' cGetWorkbookProperties and cRemovePersonalizedWorkbook have no top-level
            ''' counterpart; the nearest text, cCMDSetWorkbookProperties, begins SET_.
            ''' </summary>
            Public Const cGetWorkbookProperties As String = "GET_WORKBOOK_PROPERTIES"

            Public Const cGetDefaultWorkbook As String = "DEFAULT_WORKBOOK"

            Public Const cRemovePersonalizedWorkbook As String = "REMOVE_PERSONALIZED_WORKBOOK"
        End Class

        'DataProvider
        Public NotInheritable Class DataProvider
            Public Const cSetDataProvider As String = "SET_DATA_PROVIDER"
            Public Const cRemoveDataProvider As String = "REMOVE_DATA_PROVIDER"
            Public Const cResetDataProvider As String = "RESET_DATA_PROVIDER"
        End Class

        'Query View
        Public NotInheritable Class Query
            ''' <summary>
            ''' cGetViews ("GET_QUERY_VIEWS") has no top-level counterpart.
            ''' </summary>
            Public Const cGetViews As String = "GET_QUERY_VIEWS"

        End Class

        'Hierarchy 
        Public NotInheritable Class Hierarchy
            ''' <summary>
            ''' These two hold the same texts as cCMDSetHierarchyState and cCMDSetHierarchy, and the
            ''' shorter one is a prefix of the longer.
            ''' </summary>
            Public Const cSetHierarchyState As String = "SET_HIERARCHY_STATE"
            Public Const cSetHierarchy As String = "SET_HIERARCHY"
        End Class

        'Planning
        Public NotInheritable Class Planning
            Public Const cExecutePlanningFunction As String = "EXECUTE_PLANNING_FUNCTION"
            Public Const cExecutePlanningSequence As String = "EXECUTE_PLANNING_SEQUENCE"
            ''' <summary>
            ''' cRefreshArea has no top-level counterpart. cResetAreas, despite its plural name,
            ''' holds "RESET_AREA", the same as cCMDResetArea.
            ''' </summary>
            Public Const cRefreshArea As String = "REFRESH_AREA"
            Public Const cResetAreas As String = "RESET_AREA"
        End Class

        'Formula
        Public NotInheritable Class Formula
            ''' <summary>
            ''' The same texts as cCmdSetFormula and cCmdCheckFormula.
            ''' </summary>
            Public Const cSetFormula As String = "SET_FORMULA"
            Public Const cCheckFormula As String = "CHECK_FORMULA"
        End Class

        'Drag And Drop
        Public NotInheritable Class DragAndDrop
            ''' <summary>
            ''' The same texts as cCMDAllowDragAndDrop, cCMDDisableDragAndDrop and
            ''' cCMDToggleDragAndDrop.
            ''' </summary>
            Public Const cAllowDragAndDrop As String = "ALLOW_DRAGDROP"
            Public Const cDisableDragAndDrop As String = "DISABLE_DRAGDROP"
            Public Const cToggleDragAndDrop As String = "TOGGLE_DRAGDROP"

        End Class


    End Class ' commands

    ''' <summary>
    ''' Parameters groups parameter names and their value sets into nested classes. Most texts
    ''' repeat top-level constants, but Workbook and Range hold some that differ or exist only here.
    ''' </summary>
    Public NotInheritable Class Parameters

        Public NotInheritable Class Command
            ''' <summary>
            ''' The same texts as cParameterCmd, cParameterCommandName, cParameterCommandIndex,
            ''' cParameterCommandValue and cParameterCommandRangeAddress.
            ''' </summary>
            Public Const cCmd As String = "CMD"
            Public Const cName As String = "COMMAND_NAME"
            Public Const cIndex As String = "COMMAND_INDEX"
            Public Const cValue As String = "COMMAND_VALUE"
            Public Const cRangeAddress As String = "COMMAND_RANGE_ADDRESS"

        End Class


        'Workbook
        Public NotInheritable Class Workbook
            ''' <summary>
            ''' cWorkbookNAME matches cParameterApplicationName, and cWorkbookPersonalize exists
            ''' only here. cWorkbookFilesize and cWorkbookFileExtension are different strings from
            ''' cParameterWorkbookFilesize and cParameterWorkbookFileExtension.
            ''' </summary>
            Public Const cWorkbook As String = "WORKBOOK"
            Public Const cWorkbookID As String = "WORKBOOK_ID"
            Public Const cWorkbookNAME As String = "WORKBOOK_NAME"
            Public Const cWorkbookFilesize As String = "WORKBOOK_FILE_SIZE"
            Public Const cWorkbookFileExtension As String = "WORKBOOK_FILE_EXT"
            Public Const cWorkbookPassword As String = "WORKBOOK_PASSWORD"
            Public Const cWorkbookTitle As String = "WORKBOOK_TITLE"
            Public Const cWorkbookRole As String = "WORKBOOK_ROLE"
            Public Const cWorkbookMode As String = "WORKBOOK_MODE"
            Public Const cWorkbookHide As String = "HIDE_WORKBOOK"
            Public Const cWorkbookPersonalize As String = "WORKBOOK_PERSONALIZE"

            ''' <summary>
            ''' The file extensions are two-digit strings from "00" to "03", not extension texts.
            ''' Keep the leading zero when comparing.
            ''' </summary>
            Public NotInheritable Class WorkbookFileExtension
                Public Const cXLS As String = "00"
                Public Const cXLSM As String = "01"
                Public Const cXLSB As String = "02"
                Public Const cXLSX As String = "03"
            End Class
        End Class

        'Data provider
        Public NotInheritable Class DataProvider
            Public Const cId As String = "DATA_PROVIDER_ID"
            Public Const cName As String = "DATA_PROVIDER"
            Public Const cTargetDataProvider As String = "TARGET_DATA_PROVIDER"
            Public Const cReadDataProvider As String = "READ_DATA_PROVIDER"
            Public Const cCopyDataProvider As String = "COPY_DP"
            Public Const cFilterDataProvider As String = "DATA_PROVIDER_FILTER"

        End Class

        'Query
        Public NotInheritable Class Query

            ''' <summary>
            ''' cFilterBy, cSelectOwnViews, cSelectBookmarkViews and cAssignedView exist only here.
            ''' </summary>
            Public Const cQuery As String = "QUERY"
            Public Const cQueryGenUniID As String = "GENUNIID"
            Public Const cFilterBy As String = "FILTER_BY"
            Public Const cSelectOwnViews As String = "SELECT_OWN_VIEWS"
            Public Const cSelectBookmarkViews As String = "SELECT_BOOKMARK_VIEWS"
            Public Const cAssignedView As String = "ASSIGNED_VIEW"

            'filter by 
            Public NotInheritable Class FilterBy
                ''' <summary>
                ''' The FilterBy values are "DIMENSION" and "VIEW". "DIMENSION" is also the text of
                ''' cParameterDimension.
                ''' </summary>
                Public Const cDimension As String = "DIMENSION"
                Public Const cView As String = "VIEW"
            End Class
        End Class

        'InfoProvider
        Public NotInheritable Class InfoProvider
            ''' <summary>
            ''' "INFOCUBE" is also cParameterInfoCube, cTextElementInfocube and
            ''' TextElements.cInfocube.
            ''' </summary>
            Public Const cInfoCube As String = "INFOCUBE"
        End Class

        'Message handling
        Public NotInheritable Class Messages
            ''' <summary>
            ''' The same texts as cParameterMSGID through cParameterMSGV4.
            ''' </summary>
            Public Const cMSGID As String = "MSGID"
            Public Const cMSGNO As String = "MSGNO"
            Public Const cMSGV1 As String = "MSGV1"
            Public Const cMSGV2 As String = "MSGV2"
            Public Const cMSGV3 As String = "MSGV3"
            Public Const cMSGV4 As String = "MSGV4"

        End Class

        'Basic operators 
        Public NotInheritable Class Operators
            ''' <summary>
            ''' Only the basic subset is here: OPERATOR, + * -, EXP, LOG, LOG10, SQRT, NODIM, ** /
            ''' and =. The remaining operator texts exist only as top-level constants.
            ''' </summary>
            Public Const cOperator As String = "OPERATOR"
            Public Const cPlus As String = "+"
            Public Const cTimes As String = "*"
            Public Const cMinus As String = "-"
            Public Const cEXP As String = "EXP"
            Public Const cLOG As String = "LOG"
            Public Const cLOG10 As String = "LOG10"
            Public Const cSQRT As String = "SQRT"
            Public Const cNODIM As String = "NODIM"
            Public Const cPOWER As String = "**"
            Public Const cBy As String = "/"
            Public Const cEqual As String = "="

        End Class


        'Planning functions
        Public NotInheritable Class Planning
            ''' <summary>
            ''' The same texts as cParameterPlanningFunctionName and cParameterPlanningSequenceName.
            ''' </summary>
            Public Const cPlanningFunctionName As String = "PLANNING_FUNCTION_NAME"
            Public Const cPlanningSequenceName As String = "PLANNING_SEQUENCE_NAME"

        End Class

        'Hierarchy values
        Public NotInheritable Class Hierarchy
            ''' <summary>
            ''' The same texts as cParameterHierarchyName, cParameterHierarchyVersion and
            ''' cParameterHierarchyDate.
            ''' </summary>
            Public Const cName As String = "HIERARCHY_NAME"
            Public Const cVersion As String = "HIERARCHY_VERSION"
            Public Const cHierarchyDate As String = "HIERARCHY_DATE"
        End Class

        'Sort
        Public NotInheritable Class Sort
            Public Const cSortType As String = "SORT_TYPE"
            Public Const cSortObject As String = "ATTRINM"
            Public Const cSortDirection As String = "SORT_DIRECTION"

            Public NotInheritable Class SortType
                ''' <summary>
                ''' The same letters as the top-level cSortType constants, with "W" for value
                ''' sorting.
                ''' </summary>
                Public Const cKey As String = "K"
                Public Const cText As String = "T"
                Public Const cValue As String = "W"
                Public Const cSelection As String = "S"
                Public Const cHierarchy As String = "H"
            End Class

            Public NotInheritable Class SortDirection
                Public Const cAscending As String = "A"
                Public Const cDescending As String = "D"
            End Class
        End Class

        'Filter
        Public NotInheritable Class Filter
            ''' <summary>
            ''' The same texts as the top-level cParameterFilter constants.
            ''' </summary>
            Public Const cValue As String = "FILTER_VALUE"
            Public Const cValueLow As String = "FILTER_VALUE_LOW"
            Public Const cValueHigh As String = "FILTER_VALUE_HIGH"
            Public Const cSign As String = "FILTER_SIGN"
            Public Const cOperator As String = "FILTER_OPERATOR"
            Public Const cValueExt As String = "FILTER_VALUE_EXT"
            Public Const cValueLowExt As String = "FILTER_VALUE_LOW_EXT"
            Public Const cValueHighExt As String = "FILTER_VALUE_HIGH_EXT"
            Public Const cIObjnm As String = "FILTER_IOBJNM"
            ''' <summary>
            ''' cCollapse matches cParameterFilterCollapse, not the shorter cParameterFilterCollaps.
            ''' </summary>
            Public Const cCollapse As String = "FILTER_COLLAPSE"

            Public Const cNodeIObjnm As String = "FILTER_NODE_IOBJNM"
        End Class

        Public NotInheritable Class Formula
            ''' <summary>
            ''' cFormula here is a parameter name. OperandType.cFormula below holds the same
            ''' "FORMULA" as a value.
            ''' </summary>
            Public Const cFormula As String = "FORMULA"
            Public Const cId As String = "FORMULA_ID"
            Public Const cDescription As String = "FORMULA_DESCRIPTION"
            Public Const cStructure As String = "FORMULA_STRUCTURE"
            Public Const cStep As String = "FORMULA_STEP"

            Public Const cOperator As String = "FORMULA_OPERATOR"
            Public Const cOperant1 As String = "FORMULA_OPERANT_1"
            Public Const cOperant2 As String = "FORMULA_OPERANT_2"
            Public Const cOperandType1 As String = "FORMULA_OPERANT_TYPE_1"
            Public Const cOperandType2 As String = "FORMULA_OPERANT_TYPE_2"


            Public NotInheritable Class OperandType
                ''' <summary>
                ''' The same texts as cOperandTypeElement, cOperandTypeConstant, cOperantTypeFormula
                ''' and cOperandTypeNull.
                ''' </summary>
                Public Const cElement As String = "ELEMENT"
                Public Const cConstant As String = "CONSTANT"
                Public Const cFormula As String = "FORMULA"
                Public Const cNull As String = "NULL"
            End Class

        End Class

        'Axis
        Public NotInheritable Class Axis
            Public Const cParameterAxis As String = "AXIS"

            Public NotInheritable Class Values
                Public Const cX As String = "X"
                Public Const cY As String = "Y"
                ''' <summary>
                ''' cS is a single space, like cAxisS, and it no longer matches after Trim.
                ''' </summary>
                Public Const cS As String = " "
            End Class

        End Class

        'range
        Public NotInheritable Class Range
            Public Const cRange As String = "RANGE"
            ''' <summary>
            ''' The range parameters from cAddress to cHeight exist only here. cAddress is
            ''' "RANGE_ADRESS", a different string from cParameterCommandRangeAddress.
            ''' </summary>
            Public Const cAddress As String = "RANGE_ADRESS"
            Public Const cTop As String = "RANGE_TOP"
            Public Const cLeft As String = "RANGE_LEFT"
            Public Const cWidth As String = "RANGE_WIDTH"
            Public Const cHeight As String = "RANGE_HEIGHT"
        End Class

        Public NotInheritable Class ClipMode
            Public Const cX As String = "CLIPMODEX"
            Public Const cY As String = "CLIPMODEY"
            ''' <summary>
            ''' The clip mode values exist only here. "SCROLL" is a prefix of "SCROLLKEEPLEAD", so
            ''' compare whole values.
            ''' </summary>
            Public Const cClipModeClip As String = "CLIP"
            Public Const cClipModeScroll As String = "SCROLL"
            Public Const cClipModeFullsize As String = "FULLSIZE"

            Public Const cClipModeScrollKeepLead As String = "SCROLLKEEPLEAD"
        End Class

        Public NotInheritable Class ObjectPositioning
            Public Const cPlacement As String = "PLACEMENT"

            Public NotInheritable Class Placement
                ''' <summary>
                ''' PLACEMENT and its digit values exist only here. "1" to "3" are also ConType
                ''' codes and variable types.
                ''' </summary>
                Public Const cParameterMoveSize As String = "1"
                Public Const cParameterMoveDontSize As String = "2"
                Public Const cParameterDontMoveSize As String = "3"
            End Class
        End Class

        'shapes
        Public NotInheritable Class Shape
            ''' <summary>
            ''' The same texts as cParameterShapeName, cParameterShapeCommand and
            ''' cParameterShapeType.
            ''' </summary>
            Public Const cName As String = "SHAPE_NAME"
            Public Const cCommand As String = "SHAPE_COMMAND"
            Public Const cShapeType As String = "SHAPE_TYPE"
        End Class


        Public NotInheritable Class Text

            Public Const cText As String = "TEXT"
            Public Const cTextType As String = "TEXTTYPE"

            Public NotInheritable Class TextType
                ''' <summary>
                ''' The same texts as the top-level cTextType constants.
                ''' </summary>
                Public Const cTextShort As String = "SHORT"
                Public Const cTextMiddle As String = "MIDDLE"
                Public Const cTextLong As String = "LONG"
                Public Const cTextDefault As String = "DEFAULT"
            End Class

        End Class

        Public NotInheritable Class Presentation

            Public Const cPresentation As String = "PRESENTATION"

            Public NotInheritable Class Types

                ''' <summary>
                ''' The same texts as the top-level cPresentation constants.
                ''' </summary>
                Public Const cText As String = "TEXT"
                Public Const cKey As String = "KEY"
                Public Const cTextKey As String = "TEXT_KEY"
                Public Const cKeyText As String = "KEY_TEXT"
                Public Const cNone As String = "NONE"

                Public Const cKeyTextShort As String = "KEY_TEXT_SH"
                Public Const cShortText As String = "TEXT_SH"
                Public Const cTextKeyShort As String = "TEXT_KEY_SH"

                Public Const cKeyTextMedium As String = "KEY_TEXT_MD"
                Public Const cMediumText As String = "TEXT_MD"
                Public Const cTextKeyMedium As String = "TEXT_KEY_MD"

                Public Const cKeyTextLong As String = "KEY_TEXT_LG"
                Public Const cLongText As String = "TEXT_LG"
                Public Const cTextKeyLong As String = "TEXT_KEY_LG"
            End Class

        End Class

        'Receiver
        Public NotInheritable Class Receivers

            ''' <summary>
            ''' cReceiver holds "RECIEVER", the same as cParameterReciever.
            ''' </summary>
            Public Const cReceiver As String = "RECIEVER"

            Public NotInheritable Class Types
                ''' <summary>
                ''' The same texts as the top-level cReciever and cReceiver values.
                ''' </summary>
                Public Const cDataProviders As String = "DATA_PROVIDERS"
                Public Const cDataProvider As String = "DATA_PROVIDER"
                Public Const cConnections As String = "CONNECTIONS"
                Public Const cConnection As String = "CONNECTION"
                Public Const cItems As String = "ITEMS"
                Public Const cOpenQuery As String = "HELPWINDOW_OPENQUERY"
                Public Const cContextMenu As String = "HELPWINDOW_CONTEXTMENU"
                Public Const cSelector As String = "HELPWINDOW_SELECTOR"
                Public Const cVariableScreen As String = "HELPWINDOW_VARIABLESCREEN"
            End Class

        End Class

        Public NotInheritable Class ReadMode

            Public Const cReadMode As String = "READ_MODE"

            Public NotInheritable Class Modes
                ''' <summary>
                ''' The same phrases as cReadModePostedValues, cReadModeDimensionTable and
                ''' cReadModeMasterdata.
                ''' </summary>
                Public Const cPostedValues As String = "Posted values (Q)"
                Public Const cDimensionTable As String = "Dimension table (D)"
                Public Const cMasterdata As String = "Masterdata table (M)"
            End Class

        End Class

    End Class
    'Paramterers

    Public NotInheritable Class Bool
        ''' <summary>
        ''' cTrue is "X", the same text as cBoolTrue, cRequired and DrillState.cOff.
        ''' </summary>
        Public Const cTrue As String = "X"
        Public Const cFalse As String = ""
    End Class

    'Select options 
    Public NotInheritable Class SelectOptions
        Public NotInheritable Class Signs
            ''' <summary>
            ''' The same letters as cSignExcluding and cSignIncluding.
            ''' </summary>
            Public Const cExcluding As String = "E"
            Public Const cIncluding As String = "I"
        End Class

        Public NotInheritable Class Operators
            Public Const cEqual As String = "EQ"
            Public Const cNotEqual As String = "NE"
            Public Const cGreater As String = "GT"
            Public Const cLesser As String = "LT"
            Public Const cLesserOrEqual As String = "LE"
            Public Const cGreaterOrEqual As String = "GE"
            Public Const cBetween As String = "BT"
            Public Const cNotBetween As String = "NB"
            Public Const cContainsPattern As String = "CP"
            Public Const cTopN As String = "TC"
            Public Const cBottomN As String = "BC"
            Public Const cTopSum As String = "TS"
            Public Const cBottomSum As String = "BS"
            Public Const cTopPercent As String = "TP"
            Public Const cBottomPercent As String = "BP"

            ''' <summary>
            ''' SelectOptions.Operators also carries five of the formula operator texts, with the
            ''' same values as the cOperatorText constants.
            ''' </summary>
            Public Const cTextEXP As String = "EXP"
            Public Const cTextLOG As String = "LOG"
            Public Const cTextLOG10 As String = "LOG10"
            Public Const cTextNODIM As String = "NODIM"
            Public Const cTextSQRT As String = "SQRT"
        End Class
    End Class

    Public NotInheritable Class TextElements
        ''' <summary>
        ''' The same texts as the top-level cTextElement constants.
        ''' </summary>
        Public Const cAuthor As String = "AUTHOR"
        Public Const cInfocube As String = "INFOCUBE"
        Public Const cModtime As String = "MODTIME"
        Public Const cModuser As String = "MODUSER"
        Public Const cReptname As String = "REPTNAME"
        Public Const cReptxtlg As String = "REPTXTLG"
        Public Const cRolluptime As String = "ROLLUPTIME"
        Public Const cRollup_time As String = "ROLLUP_TIME"
        Public Const cRollup_date As String = "ROLLUP_DATE"
        Public Const cSrdate As String = "SRDATE"
        Public Const cSyuser As String = "SYUSER"
        Public Const cSyuzeit As String = "SYUZEIT"
    End Class

    Public NotInheritable Class SingleFigure
        ''' <summary>
        ''' The same letters as the top-level cSingFig constants; cBlank is a single space.
        ''' </summary>
        Public Const cBlank As String = " "
        Public Const cExtKey As String = "E"
        Public Const cIntKey As String = "I"
        Public Const cShortText As String = "S"
        Public Const cLongText As String = "L"
        Public Const cMediumText As String = "M"
        Public Const cAttribute As String = "A"
    End Class

    Public NotInheritable Class DrillState
        ''' <summary>
        ''' cNone is a single space. cOff is "X", the same as Bool.cTrue. cExpanded and cCollapsed
        ''' equal cSymbolType_Expanded and cSymbolType_Collapsed. cLeaf "L" is also cSingFigLongText
        ''' and cListGeometry.
        ''' </summary>
        Public Const cNone As String = " "
        Public Const cOff As String = "X"
        Public Const cLeaf As String = "L"
        Public Const cExpanded As String = "E"
        Public Const cCollapsed As String = "C"
        Public Const cUhrydrill As String = "U"
    End Class

End Class

''' <summary>
''' The operators of exception terms, as the texts the server takes.
''' </summary>
Friend NotInheritable Class BExExcOperatorEnum
    ''' <summary>
    ''' Each member is a Const set from a BExConstants constant, so a change there changes this
    ''' class's text at the next build. The class is Friend, so only this assembly can use it.
    ''' </summary>
    Public Const BT As String = BExConstants.cOperatorBetween
    Public Const NB As String = BExConstants.cOperatorNotBetween
    Public Const EQ As String = BExConstants.cOperatorEqual
    Public Const NE As String = BExConstants.cOperatorNotEqual
    Public Const LT As String = BExConstants.cOperatorLesser
    Public Const LE As String = BExConstants.cOperatorLesserOrEqual
    Public Const GT As String = BExConstants.cOperatorGreater
    Public Const GE As String = BExConstants.cOperatorGreaterOrEqual
End Class

''' <summary>
''' The options of exception restrictions on characteristics, as the texts the server takes.
''' </summary>
Friend NotInheritable Class BExChaResOptionEnum
    ''' <summary>
    ''' AL, AG, NA and HL appear only here and among the top-level cOperator constants. EQ here
    ''' resolves to cOperatorFixedValue, which holds the same "EQ" as cOperatorEqual.
    ''' </summary>
    Public Const AL As String = BExConstants.cOperatorEverything
    Public Const AG As String = BExConstants.cOperatorTotalsOnly
    Public Const NA As String = BExConstants.cOperatoreEverythingExceptTotals
    Public Const EQ As String = BExConstants.cOperatorFixedValue
    Public Const HL As String = BExConstants.cOperatorLevel
End Class
