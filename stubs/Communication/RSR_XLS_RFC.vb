' Stand-in for the RFC connector's generated proxy types of the function group RSR_XLS_RFC
' (an outside assembly that cannot be had here): the row structures and their tables, with
' the fields the library reads and writes; a mass row is the row of one data provider, numbered.
' The proxy calls themselves are in RsrXlsRfcProxy.vb.
Namespace com.sap.bi.et.Communication.RSR_XLS_RFC

    Public Class BICS_PROV_MESSAGE
        Public Msgid As String
        Public Msgno As String
        Public Msgty As String
        Public Text As String
        Public Msgv1 As String
        Public Msgv2 As String
        Public Msgv3 As String
        Public Msgv4 As String
    End Class
    Public Class BICS_PROV_T_MESSAGE
        Inherits System.Collections.Generic.List(Of BICS_PROV_MESSAGE)
    End Class

    Public Class RSSTA_S_EVENTINPUT
        Public Eventid As String
        Public Evtime As Decimal
        Public Evcount As Integer
        Public Objname As String
        Public Handletp As String
        Public Handleid As String
    End Class
    Public Class RSSTA_S_EVENTINPUTTable
        Inherits System.Collections.Generic.List(Of RSSTA_S_EVENTINPUT)
    End Class

    Public Class RRS_NET_S_DELTA
        Public Id As Integer
        Public Value As String
    End Class
    Public Class RRS_NET_S_DELTATable
        Inherits System.Collections.Generic.List(Of RRS_NET_S_DELTA)
    End Class

    Public Class RSR_NET_S_DP
        Public Dpno As Short
        Public Dpname As String
        Public Max_X As Integer
        Public Max_Y As Integer
        Public Editable As String
    End Class
    Public Class RSR_NET_S_DPTable
        Inherits System.Collections.Generic.List(Of RSR_NET_S_DP)
    End Class

    Public Class RRX_XLS_GRID
        Public X As Integer
        Public Y As Integer
        Public Row As Integer
        Public Column As Integer
        Public Data As String
        Public Content As String
        Public Tlevel As String
        Public Drillstate As String
        Public Icon_Shift As String
        Public Datacelltype As String
        Public Chavl_Ext As String
        Public Iobjnm As String
        Public Iobjnm_Column As String
        Public Iobjnm_Row As String
        Public Node_Iobjnm As String
        Public Eltuid1 As String
        Public Eltuid2 As String
        Public Input As String
        Public Valtype As String
    End Class
    Public Class RRX_XLS_GRIDTable
        Inherits System.Collections.Generic.List(Of RRX_XLS_GRID)
    End Class

    Public Class RRX_RANGES
        Public X1 As Integer
        Public Y1 As Integer
        Public X2 As Integer
        Public Y2 As Integer
        Public Content As String
        Public Vbformat As String
    End Class
    Public Class RRX_RANGESTable
        Inherits System.Collections.Generic.List(Of RRX_RANGES)
    End Class

    Public Class RRX_TEXT
        Public Txtid As String
        Public Fs As String
        Public Txt As String
    End Class
    Public Class RRX_TEXTTable
        Inherits System.Collections.Generic.List(Of RRX_TEXT)
    End Class

    Public Class RSR_XLS_SYMBOLS
        Public X As Integer
        Public Y As Integer
        Public Position As Integer
        Public Type As String
        Public Axis As String
        Public Node_Posit As String
        Public Tlevel As String
        Public Txtid As String
        Public Txtindex As String
        Public Icon_Shift As String
        Public Url As String
    End Class
    Public Class RSR_XLS_SYMBOLSTable
        Inherits System.Collections.Generic.List(Of RSR_XLS_SYMBOLS)
    End Class

    Public Class RRX_TXT_SYMBOLS
        Public Sym_Type As String
        Public Sym_Timedep As String
        Public Sym_Name As String
        Public Sym_Fs As String
        Public Sym_Begin_Group As String
        Public Sym_Caption As String
        Public Sym_Value_Type As String
        Public Sym_Value As String
        Public Sym_Outputlen As String
    End Class
    Public Class RRX_TXT_SYMBOLSTable
        Inherits System.Collections.Generic.List(Of RRX_TXT_SYMBOLS)
    End Class

    Public Class RSR_NET_GRID_CHA_S
        Public X As Integer
        Public Y As Integer
        Public Data_S As Integer
        Public Iobjnm_S As Integer
        Public Iobjnm_Column_S As Integer
        Public Iobjnm_Row_S As Integer
        Public Attrinm_S As Integer
        Public Content As String
        Public Tlevel As String
        Public Drillstate As String
        Public Icon_Shift As String
        Public Datacelltype As String
        Public Valtype As String
    End Class
    Public Class RSR_NET_GRID_CHA_STable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_CHA_S)
    End Class

    Public Class RSR_NET_GRID_CHAVL_S
        Public X As Integer
        Public Y As Integer
        Public Row As Integer
        Public Column As Integer
        Public Data_S As Integer
        Public Chavl_Ext_S As Integer
        Public Iobjnm_S As Integer
        Public Node_Iobjnm_S As Integer
        Public Content As String
        Public Tlevel As String
        Public Drillstate As String
        Public Icon_Shift As String
        Public Datacelltype As String
        Public Valtype As String
    End Class
    Public Class RSR_NET_GRID_CHAVL_STable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_CHAVL_S)
    End Class

    Public Class RSR_NET_GRID_DATA_S
        Public X As Integer
        Public Y As Integer
        Public Row As Integer
        Public Column As Integer
        Public Kid As Integer
        Public Data As Decimal
        Public Content As String
        Public Input As String
        Public Isstring As String
        Public Valtype As String
        Public Num_Prec As String
        Public Num_Scale As String
    End Class
    Public Class RSR_NET_GRID_DATA_STable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_DATA_S)
    End Class

    Public Class RSR_NET_GRID_ERROR_S
        Public X As Integer
        Public Y As Integer
        Public Data_S As Integer
        Public Content As String
        Public Datacelltype As String
    End Class
    Public Class RSR_NET_GRID_ERROR_STable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_ERROR_S)
    End Class

    Public Class RSR_NET_GRID_FORMAT_S
        Public X As Integer
        Public Y As Integer
        Public Data_S As Integer
        Public Content As String
        Public Datacelltype As String
    End Class
    Public Class RSR_NET_GRID_FORMAT_STable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_FORMAT_S)
    End Class

    Public Class RSR_NET_GRID_DATA_MASS
        Inherits RSR_NET_GRID_DATA_S
        Public Dpno As Short
    End Class
    Public Class RSR_NET_GRID_DATA_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_DATA_MASS)
    End Class

    Public Class RSR_NET_GRID_CHA_MASS
        Inherits RSR_NET_GRID_CHA_S
        Public Dpno As Short
    End Class
    Public Class RSR_NET_GRID_CHA_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_CHA_MASS)
    End Class

    Public Class RSR_NET_GRID_CHAVL_MASS
        Inherits RSR_NET_GRID_CHAVL_S
        Public Dpno As Short
    End Class
    Public Class RSR_NET_GRID_CHAVL_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_CHAVL_MASS)
    End Class

    Public Class RSR_NET_GRID_FORMAT_MASS
        Inherits RSR_NET_GRID_FORMAT_S
        Public Dpno As Short
    End Class
    Public Class RSR_NET_GRID_FORMAT_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_FORMAT_MASS)
    End Class

    Public Class RSR_NET_GRID_ERROR_MASS
        Inherits RSR_NET_GRID_ERROR_S
        Public Dpno As Short
    End Class
    Public Class RSR_NET_GRID_ERROR_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_NET_GRID_ERROR_MASS)
    End Class

    Public Class RRX_RANGES_MASS
        Inherits RRX_RANGES
        Public Dpno As Short
    End Class
    Public Class RRX_RANGES_MASSTable
        Inherits System.Collections.Generic.List(Of RRX_RANGES_MASS)
    End Class

    Public Class RRX_TEXT_MASS
        Inherits RRX_TEXT
        Public Dpno As Short
    End Class
    Public Class RRX_TEXT_MASSTable
        Inherits System.Collections.Generic.List(Of RRX_TEXT_MASS)
    End Class

    Public Class RSR_XLS_SYMBOLS_MASS
        Inherits RSR_XLS_SYMBOLS
        Public Dpno As Short
    End Class
    Public Class RSR_XLS_SYMBOLS_MASSTable
        Inherits System.Collections.Generic.List(Of RSR_XLS_SYMBOLS_MASS)
    End Class

    Public Class RRX_TXT_SYMBOLS_MASS
        Inherits RRX_TXT_SYMBOLS
        Public Dpno As Short
    End Class
    Public Class RRX_TXT_SYMBOLS_MASSTable
        Inherits System.Collections.Generic.List(Of RRX_TXT_SYMBOLS_MASS)
    End Class

End Namespace
