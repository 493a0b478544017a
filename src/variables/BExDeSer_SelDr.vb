' Maps a selection description read from XML. It holds scalar codes and SIDs, a list of equal
' SIDs, a node description with its own node list, a range block of SID-based rows, and table
' references. Each nested structure mirrors one element, with wrapper and item names set by the
' attributes.
Imports System.Xml.Serialization

Namespace variables
Public Structure BExDeSer_SelDr
    Public FEMS As String
    Public CHANM As String
    ''' <summary>
    ''' Integer fields such as CHANMID and SID need numeric text, and anything else makes
    ''' XmlSerializer fail.
    ''' </summary>
    Public CHANMID As Integer
    Public SID As Integer
    Public SELTYP As String
    Public CUM_USED As String
    Public NCUM_USED As String
    Public FEMSN As String
    Public FDIBFL As String
    Public CONSTSEL As String
    Public STRUC As String
    Public LOCK As String
    <XmlArray("EQSID"), XmlArrayItem("RRSI_TS_EQSID")> _
    Public EqSids() As BExDeSer_Sids
    ''' <summary>
    ''' Being structures, these two fields cannot be Nothing. An absent NODEDR or RANGE element
    ''' leaves them filled with default values.
    ''' </summary>
    <XmlElement("NODEDR")> Public RSDD_SX_NODEDR As BExDeSer_NodeDescription
    <XmlElement("RANGE")> Public RSDD_SX_RANGE As BExDeSer_Range
    <XmlArray("TABLDR"), XmlArrayItem("RSDD_T_TABLDR")> _
    Public TableDr() As BExDeSer_TablDr
End Structure

Public Structure BExDeSer_Sids
    Public RSSID As Integer
End Structure

Public Structure BExDeSer_NodeDescription
    Public HIESID As Integer
    Public SVER As String
    Public RESOLVE As String
    Public HIEUNIQUE As String
    Public BUFL As String
    Public MAXLEVEL As Integer
    Public RETURNL_C As Integer
    Public EXCL As String
    <XmlArray("NODEDR"), XmlArrayItem("RSDD_TS_NODEDR")> _
    Public NodeDrs() As BExDeSer_NodeDr
End Structure

Public Structure BExDeSer_NodeDr
    Public SNID As Integer
    Public NODELEVEL As Integer
    Public SID As Integer
    Public RETURNLEVEL As Integer
    Public HIESID As Integer
    Public SVER As Integer
    Public FLAG As String
End Structure

Public Structure BExDeSer_Range
    Public KEYFL1 As String
    ''' <summary>
    ''' This RANGE array sits inside the outer RANGE element, one level deeper, under the same
    ''' element name.
    ''' </summary>
    <XmlArray("RANGE"), XmlArrayItem("RRRANGESID")> _
    Public Range() As BExDeSer_RangeSID
End Structure

Public Structure BExDeSer_RangeSID
    Public SIGN As String
    Public OPT As String
    Public LOW As String
    Public HIGH As String
    Public SIDLOW As Integer
    Public SIDHIGH As Integer
    Public LOWFLAG As String
    Public HIGHFLAG As String
    Public KEYFL As String
End Structure

Public Structure BExDeSer_TablDr
    Public TABLNM As String
    Public TABFIELD As String
    Public KEYFL As String
End Structure
End Namespace
