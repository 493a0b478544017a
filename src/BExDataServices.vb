''' <summary>
''' Declares value-type records that XmlSerializer maps to and from XML, plus three Friend records
''' that only group table objects from the communication library. BExDeSer_Page is the main root: it
''' holds data providers, items, messages and properties, and each BExDeSer_DataProvider carries a
''' BExDeSer_Request (dimensions, members, conditions, factors, attributes, cells, drill,
''' properties, variables, state) and a BExDeSer_Result (grid, ranges, texts, symbols). A field with
''' no attribute is read and written under its own name, so renaming a field, or changing an element
''' or item name, changes which XML is accepted. Fields absent from incoming XML keep their
''' defaults: Nothing for strings and arrays, 0 for Integers, False for Booleans.
''' </summary>
Public Structure BExDeSer_Cel
	Public ELTUID1 As String
	Public ELTUID2 As String
	Public NUM_SCALE As String
	Public NUM_PREC As String
	Public EMPHASIS As String
	Public PLEVEL As String
	Public CUMUL As String
	Public LAGGR As String
	Public NSUBR As String
	Public FLAT_POSIT As String
	Public FLAT_S_POSIT As String
	Public FLAT_S_TYP As String
	Public FLAT_S_DIR As String
	''' <summary>
	''' KID is an Integer, so it is always written and reads as 0 when the element is absent;
	''' IsNullable:=False cannot make a value type optional.
	''' </summary>
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public KID As Integer
End Structure


''' <summary>
''' Appears as the RSR_XLS_S_KID items of BExDeSer_Request.KID; its ELTUID1, ELTUID2 and KID fields
''' carry the same names as those in BExDeSer_Cel.
''' </summary>
Public Structure BExDeSer_KID
	Public ELTUID1 As String
	Public ELTUID2 As String
	Public KID As Integer
	Public INPUTABLE As String

End Structure


''' <summary>
''' Serialized as RRX_RANGES items under RESULT/RANGES; the four Integer coordinates read as 0 when
''' absent, and only CONTENT and VBFORMAT can be Nothing.
''' </summary>
Public Structure BExDeSer_Ranges
	Public X1 As Integer
	Public Y1 As Integer
	Public X2 As Integer
	Public Y2 As Integer
	Public CONTENT As String
	Public VBFORMAT As String
End Structure

''' <summary>
''' Items of the request's DRILL array, each written as an RRX_DRILL element.
''' </summary>
Public Structure BExDeSer_Drill
	Public POSIT As String
	Public IOBJNM As String
	Public CHAVL As String
	Public NIOBJNM As String
	Public HIENM As String
	Public VERSION As String
	Public DRILLSTATE As String
	Public DRILL_IOBJNM As String
End Structure


''' <summary>
''' Items of the request's ATR array, each written as an RRX_ATR element.
''' </summary>
Public Structure BExDeSer_Atr
	Public IOBJNM As String
	Public ATTRINM As String
	Public ATTRITXT As String
	Public POSIT As String
	Public HIDDEN As String
	Public IOBJPRSNT As String
	Public FLAT_POSIT As String
	Public FLAT_S_POSIT As String
	Public FLAT_S_TYP As String
	Public FLAT_S_DIR As String
	Public ELTUID As String
End Structure

''' <summary>
''' Items of the request's MEM array, each written as an RSR_XLS_S_MEM element.
''' </summary>
Public Structure BExDeSer_Mem
	Public IOBJNM As String
	Public CHAVL As String
	Public CHAVLTXT As String
	Public POSIT As String
	Public HIDDEN As String
	Public MEM_TYPE As String
	Public PARENT As String
	Public DRILLSTATE As String
	Public HASDEFAULTDOCU As String
	Public MAPNAME As String

	''' <summary>
	''' The BASED_ON fields are left out of the output entirely while Nothing, and stay Nothing when
	''' the incoming XML lacks them.
	''' </summary>
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public BASED_ON_TLOGO As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public BASED_ON_OBJNM As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public BASED_ON_COMPID As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public BASED_ON_TEXT As String

End Structure

''' <summary>
''' Largest request record, serialized as RRX_XLS_DIM items under REQUEST/DIM; besides its flat
''' string fields it nests three arrays, TLevels, HRYS and HRY_TYPES, each with its own wrapper and
''' item names.
''' </summary>
Public Structure BExDeSer_Dim
	Public IOBJNM As String
	Public IOBJTXT As String
	Public SUMABLE As String
	Public IS_STRUCTURE As String
	Public AXIS As String
	Public POSIT As String
	Public CHAVL_EXT As String
	Public CHAVL_TXT As String
	Public CHAVL As String
	Public NODE_IOBJNM As String
	Public CUMUL As String
	Public PLEVEL As String
	Public NOSUMS As String
	Public IOBJPRSNT As String
	Public STRT_LVL As String
	Public HRY_ACTIVE As String
	Public HIENM As String
	Public VERSION As String
	Public DATETO As String
	Public S_TYP As String
	Public S_OBJ As String
	Public S_DIR As String
	Public S_ELTUID1 As String
	Public S_ELTUID2 As String
	Public HS_TYP As String
	Public HS_OBJ As String
	Public HS_DIR As String
	Public HS_ELTUID1 As String
	Public HS_ELTUID2 As String
	Public HPLEVEL As String
	Public NODEID As String
	Public COND_NR As String
	Public CONTAINS_KYF As String
	Public GISTP As String
	Public GISATTRINM As String
	Public ACTIVE_SELECTION As String
	Public ACTIVE_CONDITION As String
	Public HRY_NODE_POSIT As String
	Public HIENMFLAG As String
	Public VERSIONFLAG As String
	Public DATETOFLAG As String
	Public FLAT_POSIT As String
	Public FLAT_S_POSIT As String
	Public FLAT_S_TYP As String
	Public FLAT_S_DIR As String
	Public ALEAFNODSP As String
	Public ALEAFNODCH As String
	Public SPOC As String
	Public ELTUID As String
	Public FLAG1 As String
	Public FLAG2 As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public FLAG3 As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public THJT As String
	Public FLAG4 As String
	Public FLAG5 As String

	''' <summary>
	''' The TLEVELS wrapper holds RSHIELVT items; a Nothing array writes no wrapper at all, while a
	''' zero-length array writes an empty TLEVELS element.
	''' </summary>
	<System.Xml.Serialization.XmlArray("TLEVELS")> _
	<System.Xml.Serialization.XmlArrayItem("RSHIELVT")> _
	Public TLevels() As BExDeSer_TLevel

	''' <summary>
	''' Integers, so an absent MAXTLEVEL or MINTLEVEL reads as 0 rather than Nothing.
	''' </summary>
	Public MAXTLEVEL As Integer
	Public MINTLEVEL As Integer

	''' <summary>
	''' HRYS and HRY_TYPES follow the same wrapper-and-item pattern as TLEVELS, with the item names
	''' RSR_XLS_S_HRY and RRX_HRY_TYPES.
	''' </summary>
	<System.Xml.Serialization.XmlArray("HRYS")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_S_HRY")> _
	Public HRYS() As BExDeSer_Hrys

	<System.Xml.Serialization.XmlArray("HRY_TYPES")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_HRY_TYPES")> _
	Public HRY_TYPES() As BExDeSer_NodeType

	''' <summary>
	''' HIESID is the only Integer among the trailing optional fields, so it is always written, as 0
	''' when unset; the string fields after it are omitted while Nothing.
	''' </summary>
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public HIESID As Integer
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public SVER As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public TXTSHFL As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public TXTMDFL As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public TXTLGFL As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public RS_ACCESS_MODE As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public SELECTION_MODE As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public MEMBER_ACCESS_MODE As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public HIER_DIS As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public DETAIL_ON_SELECTION As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public HIERACTTP As String
End Structure

''' <summary>
''' Consumed by BExMemberSetValue, whose constructor takes LOW_EXT as the key and LOWTXT as the text
''' and also passes the whole record to its base constructor.
''' </summary>
Public Structure BExDeSer_Value
	Public SIGN As String
	Public OPT As String
	Public LOW As String
	Public LOW_EXT As String
	Public HIGH As String
	Public HIGH_EXT As String
	Public LOWTXT As String
	Public LOWTXT_LEN As String
	Public LOWTXT_TP As String
	Public HIGHTXT As String
	Public HIGHTXT_LEN As String
	Public HIGHTXT_TP As String

End Structure

''' <summary>
''' Items of the request's FAC array, each written as an RRX_FAC element; every field is a string,
''' so any of them can be Nothing after reading.
''' </summary>
Public Structure BExDeSer_Fac
	Public ELTUID As String
	Public IOBJNM As String
	Public ATTRINM As String
	Public TERM As String
	Public FACTOR As String
	Public FACTORTYPE As String
	Public SELOPTLINE As String
	Public SIGN As String
	Public OPT As String
	Public LOW As String
	Public HIGH As String
	Public LOWEXT As String
	Public HIGHEXT As String
	Public LOWFLAG As String
	Public SHIFTLOW As String
	Public HIGHFLAG As String
	Public SHIFTHIGH As String
	Public LOWTXTLG As String
	Public HIGHTXTLG As String
	Public WAERS As String
	Public MEEHT As String
	Public HIENM As String
	Public HIENMFLAG As String
	Public HIETXTLG As String
	Public VERSION As String
	Public VERSIONFLAG As String
	Public DATETO As String
	Public DATETOFLAG As String
	Public DATETOEXT As String
	Public CHAPRSNT As String
	Public ALERTLEVEL As String
End Structure

''' <summary>
''' Items of the request's CON array, each written as an RRX_CON element.
''' </summary>
Public Structure BExDeSer_Con
	Public ELTUID As String
	Public DESCRIPTION As String
	Public ACTIVE As String
	Public CONTYPE As String
	Public EXCABSREL As String
	Public IOBJNM As String
	''' <summary>
	''' Square brackets escape the Visual Basic keyword Static, so the field, and therefore its XML
	''' element, can be named STATIC.
	''' </summary>
	Public [STATIC] As String
	Public EXC_NO_DISP_CELL As String
	Public EXC_DISP_TUPLE As String
	Public EXC_AFT_LISTCALC As String
	Public COND_DISP_SUB_RESULTS As String
	Public COND_DISP_OTHERS As String
End Structure

''' <summary>
''' Each array uses a wrapper element named by XmlArray holding item elements named by XmlArrayItem;
''' a Nothing array writes no wrapper, and a wrapper missing from the input leaves the array
''' Nothing.
''' </summary>
Public Structure BExDeSer_Request
	<System.Xml.Serialization.XmlArray("DIM")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_XLS_DIM")> _
	Public Dimensions() As BExDeSer_Dim

	<System.Xml.Serialization.XmlArray("MEM")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_S_MEM")> _
	Public Members() As BExDeSer_Mem

	<System.Xml.Serialization.XmlArray("CON")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_CON")> _
	Public Conditions() As BExDeSer_Con

	<System.Xml.Serialization.XmlArray("FAC")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_FAC")> _
	Public Factors() As BExDeSer_Fac

	<System.Xml.Serialization.XmlArray("ATR")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_ATR")> _
	Public Attributes() As BExDeSer_Atr

	<System.Xml.Serialization.XmlArray("CEL")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_CEL")> _
	Public Cells() As BExDeSer_Cel

	<System.Xml.Serialization.XmlArray("DRILL")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_DRILL")> _
	Public Drill() As BExDeSer_Drill

	<System.Xml.Serialization.XmlArray("PRPTIES")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_PROPERTIES")> _
	Public Properties() As BExDeSer_Properties

	<System.Xml.Serialization.XmlArray("VAR")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_VAR")> _
	Public Var() As BExDeSer_Var

	''' <summary>
	''' HANDLE has no attribute and is written as a plain HANDLE element.
	''' </summary>
	Public HANDLE As String

	''' <summary>
	''' STATE is a structure and can never be Nothing, so a STATE element is always written, even
	''' when every field inside it is unset.
	''' </summary>
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public STATE As BExDeSer_State

	''' <summary>
	''' The wrapper name RECIEVER and the item name RSR_XLS_S_RECIEVER must match the incoming
	''' spelling exactly; BExDeSer_Recievers uses the same item name for its list.
	''' </summary>
	<System.Xml.Serialization.XmlArray(ElementName:="RECIEVER", IsNullable:=False)> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_S_RECIEVER")> _
	Public Reciever() As BExDeSer_Reciever

	''' <summary>
	''' Written only when the array is not Nothing; items are RSR_XLS_S_KID elements holding
	''' BExDeSer_KID records.
	''' </summary>
	<System.Xml.Serialization.XmlArray(ElementName:="KID", IsNullable:=False)> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_S_KID")> _
	Public KID() As BExDeSer_KID

End Structure

''' <summary>
''' TEMP_QUERY and the four N_CHARS and N_STRUC counters are Integers and read as 0 when absent;
''' every other field is a string.
''' </summary>
Public Structure BExDeSer_State
	Public TEMP_QUERY As Integer
	Public INPUTMODE As String
	Public FLAT_LIST As String
	Public CURKZ As String
	Public SRDATE As String
	Public PERIV As String
	Public SUPPRESS_MESSAGE_LIST As String
	Public SUMPOSIT_ROWS As String
	Public SUMPOSIT_COLUMNS As String
	Public UHRY_ACTIVE_ROWS As String
	Public UHRY_ACTIVE_COLUMNS As String
	Public N_CHARS_ON_ROWS As Integer
	Public N_CHARS_ON_COLS As Integer
	Public N_STRUC_ON_ROWS As Integer
	Public N_STRUC_ON_COLS As Integer
	Public SHOW_DOCUMENTS_META As String
	Public SHOW_DOCUMENTS_MAST As String
	Public SHOW_DOCUMENTS_DATA As String
	Public STRUC1_IOBJNM As String
	Public STRUC2_IOBJNM As String
	Public STRUC1_SID_INDEX As String
	Public STRUC1_ELTSID_FIX As String
	Public STRUC2_SID_INDEX As String
	Public STRUC2_ELTSID_FIX As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public DATA_CHANGE As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public NEW_ROWS As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public INVALID As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public ISNOTDIRTY As String

	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public HAS_DYN_RRI As String
End Structure


Public Structure BExDeSer_Translation
	Public CTTNM As String
	Public TCUR As String
	Public TXTLG As String
End Structure

''' <summary>
''' MAX_X and MAX_Y are Integers, while EDITABLE is kept here as a string; the Friend records below
''' hold their Editable field as an Integer.
''' </summary>
Public Structure BExDeSer_Result
	Public MAX_X As Integer
	Public MAX_Y As Integer
	Public EDITABLE As String
	<System.Xml.Serialization.XmlArray("RANGES")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_RANGES")> _
	Public Ranges() As BExDeSer_Ranges
	<System.Xml.Serialization.XmlArray("GRID")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_XLS_GRID")> _
	Public Grid() As BExDeSer_Grid
	''' <summary>
	''' XmlElement on an array drops the wrapper, so each BExDeSer_Text is written as its own TEXT
	''' element directly inside RESULT, unlike the other arrays here.
	''' </summary>
	<System.Xml.Serialization.XmlElement("TEXT")> _
	Public Text() As BExDeSer_Text
	<System.Xml.Serialization.XmlArray("SYMBOLS")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_SYMBOLS")> _
	Public Symbols() As BExDeSer_Symbols
	<System.Xml.Serialization.XmlArray("TXT_ELEMENTS")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_TXT_SYMBOLS")> _
	Public TextElements() As BExDeSer_TextElements
	''' <summary>
	''' GRID_OFFLINE is omitted while Nothing, and each of its items is written as an element named
	''' O.
	''' </summary>
	<System.Xml.Serialization.XmlArray("GRID_OFFLINE", IsNullable:=False)> _
	<System.Xml.Serialization.XmlArrayItem("O")> _
	Public GridOffline() As BExDeSer_GridOffline
End Structure

''' <summary>
''' Not mapped to XML; it groups the communication library's tables for one result and keeps MaxX,
''' MaxY and Editable as Integers, unlike the string EDITABLE in BExDeSer_Result.
''' </summary>
Friend Structure BExDeSer_ResultABAP
	Public MaxX As Integer
	Public MaxY As Integer
	Public Editable As Integer
	Public Ranges As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_RANGESTable
	Public Grid As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_XLS_GRIDTable
	Public Text As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXTTable
	Public Symbols As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_XLS_SYMBOLSTable
	Public TextElements As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TXT_SYMBOLSTable
End Structure

''' <summary>
''' The mass variant carries only tables and has no MaxX, MaxY or Editable fields; its grid is split
''' into GridData, GridCHA, GridCHAVL, GridFormat and GridError tables.
''' </summary>
Friend Structure BExDeSer_ResultABAPMass
	Public GridData As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_DATA_MASSTable
	Public GridCHA As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_CHA_MASSTable
	Public GridCHAVL As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_CHAVL_MASSTable
	Public GridFormat As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_FORMAT_MASSTable
	Public GridError As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_ERROR_MASSTable
	Public Ranges As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_RANGES_MASSTable
	Public Text As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXT_MASSTable
	Public Symbols As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_XLS_SYMBOLS_MASSTable
	Public TextElements As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TXT_SYMBOLS_MASSTable
End Structure

''' <summary>
''' Has the same size and edit fields as BExDeSer_ResultABAP, but its grid is split into five
''' separate _S tables, while Ranges, Text, Symbols and TextElements keep the non-mass table types.
''' </summary>
Friend Structure BExDeSer_ResultABAPS
	Public MaxX As Integer
	Public MaxY As Integer
	Public Editable As Integer
	Public Ranges As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_RANGESTable
	Public GridCHA As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_CHA_STable
	Public GridCHAVL As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_CHAVL_STable
	Public Griddata As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_DATA_STable
	Public GridError As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_ERROR_STable
	Public GridFormat As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_NET_GRID_FORMAT_STable
	Public Text As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TEXTTable
	Public Symbols As com.sap.bi.et.Communication.RSR_XLS_RFC.RSR_XLS_SYMBOLSTable
	Public TextElements As com.sap.bi.et.Communication.RSR_XLS_RFC.RRX_TXT_SYMBOLSTable
End Structure

''' <summary>
''' Each instance is one unwrapped TEXT element inside RESULT.
''' </summary>
Public Structure BExDeSer_Text
	Public TXTID As String
	Public FS As String
	Public TXT As String
End Structure

''' <summary>
''' Items of RESULT/TXT_ELEMENTS, each written as an RRX_TXT_SYMBOLS element.
''' </summary>
Public Structure BExDeSer_TextElements
	Public SYM_TYPE As String
	Public SYM_TIMEDEP As String
	Public SYM_NAME As String
	Public SYM_FS As String
	Public SYM_BEGIN_GROUP As String
	Public SYM_CAPTION As String
	Public SYM_VALUE_TYPE As String
	Public SYM_VALUE As String
	Public SYM_OUTPUTLEN As String
End Structure

Public Structure BExDeSer_GridOffline
	Public X As Integer
	Public Y As Integer
	Public D As String
	Public I As String
	Public C As String
	Public T As String
End Structure


''' <summary>
''' NAME has no attribute and is written as NAME; REQUEST and RESULT are structures and are
''' therefore always written.
''' </summary>
Public Structure BExDeSer_DataProvider
	Public NAME As String
	<System.Xml.Serialization.XmlElement("REQUEST")> _
	Public Request As BExDeSer_Request
	<System.Xml.Serialization.XmlElement("RESULT")> _
	Public Result As BExDeSer_Result
	'Defines whether the result should be provided offline
	<System.Xml.Serialization.XmlElement(ElementName:="PROFF", IsNullable:=False)> _
	Public ProvideResultOffline As String

	''' <summary>
	''' These identifying strings are omitted while Nothing and use the element names given here,
	''' which differ from the field names.
	''' </summary>
	<System.Xml.Serialization.XmlElement(ElementName:="RQV", IsNullable:=False)> _
	Public ReferenceQueryView As String

	<System.Xml.Serialization.XmlElement(ElementName:="QUERY", IsNullable:=False)> _
	Public QueryCompID As String

	<System.Xml.Serialization.XmlElement(ElementName:="QUERY_VIEW", IsNullable:=False)> _
	Public QueryViewID As String

	<System.Xml.Serialization.XmlElement(ElementName:="QUERY_VIEW_TEXT", IsNullable:=False)> _
	Public QueryViewText As String

	<System.Xml.Serialization.XmlElement(ElementName:="INFOCUBE", IsNullable:=False)> _
	Public InfoCube As String

	<System.Xml.Serialization.XmlElement(ElementName:="GENUNIID", IsNullable:=False)> _
	Public GenUniID As String

	<System.Xml.Serialization.XmlElement(ElementName:="INFOCUBETEXT", IsNullable:=False)> _
	Public InfoCubeText As String

	''' <summary>
	''' IsNullable:=True means a Nothing CellLimit or Position is written as an empty element marked
	''' xsi:nil="true" instead of being left out, so these two elements are always present.
	''' </summary>
	<System.Xml.Serialization.XmlElement(ElementName:="CELL_LIMIT", IsNullable:=True)> _
	Public CellLimit As String

	<System.Xml.Serialization.XmlElement(ElementName:="POSITION", IsNullable:=True)> _
	Public Position As String

	''' <summary>
	''' The same S_VARIABLECONTAINER element name and type are used at page level in BExDeSer_Page.
	''' </summary>
	<System.Xml.Serialization.XmlElement("S_VARIABLECONTAINER")> _
	Public VariableContainer As variables.BExDeSer_VariableContainer

End Structure

''' <summary>
''' Items of the page's T_ITEMS array, each written as RSR_SX_ITEM with its ITEM_PROPERTY entries
''' under PROPERTIES.
''' </summary>
Public Structure BExDeSer_Item
	Public Name As String
	<System.Xml.Serialization.XmlArray("PROPERTIES")> _
	<System.Xml.Serialization.XmlArrayItem("ITEM_PROPERTY")> _
	Public Properties() As BExDeSer_ItemProp
End Structure

''' <summary>
''' Index is an Integer, so an absent Index element reads as 0.
''' </summary>
Public Structure BExDeSer_ItemProp
	Public Name As String
	Public Index As Integer
	Public Value As String
End Structure

''' <summary>
''' Shared by BExDeSer_Request (PRPTIES) and BExDeSer_Page (T_PROPERTIES); both wrappers name the
''' items RRX_PROPERTIES.
''' </summary>
Public Structure BExDeSer_Properties
	Public ID As String
	Public VALUE As String
End Structure

''' <summary>
''' Items of a dimension's HRYS array; DATETO is omitted while Nothing.
''' </summary>
Public Structure BExDeSer_Hrys
	Public HIENM As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public DATETO As String
	Public VERSION As String
	Public TEXT As String

End Structure

''' <summary>
''' TLEVEL is an Integer here but a string in BExDeSer_NodeType and BExDeSer_Symbols, so the same
''' element name holds different types in each record.
''' </summary>
Public Structure BExDeSer_TLevel
	Public HIEID As String
	Public OBJVERS As String
	Public LANGU As String
	Public TLEVEL As Integer
	Public TXTSH As String
End Structure

Public Structure BExDeSer_NodeType
	Public IOBJNM As String
	''' <summary>
	''' CHANMID is the only Integer in this record and reads as 0 when absent.
	''' </summary>
	Public CHANMID As Integer
	Public IOBJTXT As String

	Public OBSOLETE As String

	Public TYP As String

	Public TLEVEL As String
	Public NTYPEID As String
	Public NCHANM As String
	Public CHAPRSNT As String
	Public OFFLAG As String
	Public REFTYPE As String

End Structure

Public Structure BExDeSer_Currency
	Public WAERS As String
	Public TXTLG As String
End Structure

''' <summary>
''' Used both by BExDeSer_Messages and by BExDeSer_Page; both name its items RSR_XLS_SX_MESSAGE.
''' </summary>
Public Structure BExDeSer_Message
	Public ZEILE As String
	Public MSGTY As String
	Public TXTNR As String
	Public ARBGB As String
	Public TEXT As String
	Public AUTHOR As String
	Public HASLONGTEXT As String
	Public MSGV1 As String
	Public MSGV2 As String
	Public MSGV3 As String
	Public MSGV4 As String
End Structure

''' <summary>
''' When serialized on its own, the root element is MEMBERS and the message list sits in T_MSG.
''' </summary>
<System.Xml.Serialization.XmlRoot("MEMBERS")> _
Public Structure BExDeSer_Messages
	<System.Xml.Serialization.XmlArray("T_MSG")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_SX_MESSAGE")> _
	Public Message() As BExDeSer_Message
End Structure

''' <summary>
''' BExDeSer_Page, BExDeSer_CurTransl and BExDeSer_RriContext all use PAGE as their root, so the
''' root name alone does not tell them apart; the type chosen for the serializer decides which child
''' elements are read.
''' </summary>
<System.Xml.Serialization.XmlRoot("PAGE")> _
Public Structure BExDeSer_Page
	''' <summary>
	''' PAGENO is an Integer, so it is always written and reads as 0 when absent.
	''' </summary>
	Public PAGENO As Integer
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public VERSION As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public REVISION As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public DESCRIPTION As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public FRONTEND_VERSION_INFO As String
	<System.Xml.Serialization.XmlArray("T_DATAPROVIDER")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_SX_DATAPROVIDER")> _
	Public DataProviders() As BExDeSer_DataProvider
	<System.Xml.Serialization.XmlArray("T_ITEMS")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_SX_ITEM")> _
	Public Items() As BExDeSer_Item
	<System.Xml.Serialization.XmlElement("S_VARIABLECONTAINER")> _
	Public VariableContainer As variables.BExDeSer_VariableContainer
	<System.Xml.Serialization.XmlArray("T_MESSAGES")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_SX_MESSAGE")> _
	Public Messages() As BExDeSer_Message
	<System.Xml.Serialization.XmlArray("T_PROPERTIES")> _
	<System.Xml.Serialization.XmlArrayItem("RRX_PROPERTIES")> _
	Public Properties() As BExDeSer_Properties
	''' <summary>
	''' A Boolean written as true or false; an absent element reads as False.
	''' </summary>
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public USE_COMPRESSION As Boolean
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public PARENTNAME As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public PARENTTYPE As String
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public BUFFER_CONTAINS_DATA As String
	'Introduced for the new EPM variables. When this flag is set, the result grid is
	'not redrawn. Values of newly added variables are not filled in, only their position
	'in the filters area and on the Variable Bar is filled
	<System.Xml.Serialization.XmlElement(IsNullable:=False)> _
	Public STATE_MODE As String
End Structure

''' <summary>
''' Holds two arrays under the PAGE root, with CURRENCY and TRANSLATION wrappers around their items.
''' </summary>
<System.Xml.Serialization.XmlRoot("PAGE")> _
Public Structure BExDeSer_CurTransl
	<System.Xml.Serialization.XmlArray("CURRENCY")> _
	<System.Xml.Serialization.XmlArrayItem("RSW0_S_CURRENCIES")> _
	Public Currencies() As BExDeSer_Currency
	<System.Xml.Serialization.XmlArray("TRANSLATION")> _
	<System.Xml.Serialization.XmlArrayItem("RSW0_S_CURRENCIECONVERSIONS")> _
	Public Translation() As BExDeSer_Translation
End Structure

''' <summary>
''' Root RECIEVERS with a T_LIST wrapper; items share the RSR_XLS_S_RECIEVER name used by
''' BExDeSer_Request.
''' </summary>
<System.Xml.Serialization.XmlRoot("RECIEVERS")> _
Public Structure BExDeSer_Recievers
	<System.Xml.Serialization.XmlArray("T_LIST")> _
	<System.Xml.Serialization.XmlArrayItem("RSR_XLS_S_RECIEVER")> _
	Public Recievers() As BExDeSer_Reciever
End Structure

Public Structure BExDeSer_Reciever
	Public NODEKEY As String
	Public PARENT As String
	Public IS_FOLDER As String
	Public RECEIVER As String
	Public TYPE As String
	Public TECHNM As String
	Public TEXT As String
End Structure
''' <summary>
''' Flat strings under a PAGE root; none of its fields carries an attribute, so each is written
''' under its own name.
''' </summary>
<System.Xml.Serialization.XmlRoot("PAGE")> _
Public Structure BExDeSer_RriContext
	Public GENUNIID As String
	Public COMPID As String
	Public INFOCUBE As String
	Public TEMPLATE_ID As String
	Public PARAM_NAME As String
	Public PARAM_VALUE As String
	Public URL As String
	Public RETURN_TYPE As String
End Structure

''' <summary>
''' Root OUTPUT holding a single PARAMNM element.
''' </summary>
<System.Xml.Serialization.XmlRoot("OUTPUT")> _
Public Structure BExDeSer_GetDefaultVariantReturnType
	Public PARAMNM As String
End Structure

Public Structure BExDeSer_VarId
	Public VNAM As String
	Public HANDLE As String
End Structure

''' <summary>
''' Items of the request's VAR array, each written as an RRX_VAR element.
''' </summary>
Public Structure BExDeSer_Var
	Public VNAM As String
	Public VARTYP As String
	Public VPARSEL As String
	Public SIGN As String
	Public OPT As String
	Public LOW As String
	Public LOW_EXT As String
	Public HIGH As String
	Public HIGH_EXT As String
	Public LOWTXT As String
	Public LOWTXT_LEN As String
	Public HIGHTXT As String
	Public HIGHTXT_LEN As String
	Public HRYTXT As String
	Public HRYTXT_LEN As String
	Public VTXT As String
	Public VTXT_LEN As String
	Public HELP_AVAIL As String
	Public MSG_NR As String
	Public IOBJNM As String
	Public LOW_CMP As String
End Structure

''' <summary>
''' Items of RESULT/SYMBOLS, each written as an RSR_XLS_SYMBOLS element.
''' </summary>
Public Structure BExDeSer_Symbols
	Public X As Integer
	Public Y As Integer
	Public TYPE As String
	Public AXIS As String
	Public NODE_POSIT As String
	Public TLEVEL As String
	Public TXTID As String
	Public TXTINDEX As String
	Public ICON_SHIFT As String
	''' <summary>
	''' POSITION is an Integer with an element name equal to its field name; it is always written,
	''' as 0 when unset.
	''' </summary>
	<System.Xml.Serialization.XmlElement(ElementName:="POSITION", IsNullable:=False)> _
	Public POSITION As Integer
	''' <summary>
	''' URL is omitted from the output while Nothing.
	''' </summary>
	<System.Xml.Serialization.XmlElement(ElementName:="URL", IsNullable:=False)> _
	Public URL As String
End Structure
