' Models the text elements of a workbook: named entries such as variables, filters and constants,
' each with a caption and a value. BExTextElement wraps one deserialised record and maps its
' one-letter type and value-type codes to enums. It also uses BExAPITexts to build a localised
' display label. BExTextElements builds the list either directly from deserialised records or from
' an ABAP table, where a value split over several rows is joined back into one element.
' GetStaticFilterText then finds a filter's value by the end of its ID.
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSR_XLS_RFC

#Region "BExTextElement"

''' <summary>
''' represents a textelement, like variable, text, filter
''' </summary>
Public Class BExTextElement
    Private pTxtElement As BExDeSer_TextElements

#Region "Enums"
    ''' <summary>
    ''' indicates the type of the textsymbol
    ''' </summary>
    Public Enum BExSymbolType
        Variable
        Filter
        Constant
    End Enum

    ''' <summary>
    ''' indicates whether the value is shown as key or as text
    ''' </summary>
    Public Enum BExValueType
        Undefined
        Key
        Text
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the raw type code, unlike SymbolType, which maps unknown codes to Filter.
    ''' </summary>
    Public ReadOnly Property [Type]() As String
        Get
            Return pTxtElement.SYM_TYPE
        End Get
    End Property

    Public ReadOnly Property [TimeDependent]() As String
        Get
            Return pTxtElement.SYM_TIMEDEP
        End Get
    End Property

    Public ReadOnly Property [ID]() As String
        Get
            Return pTxtElement.SYM_NAME
        End Get
    End Property

    Public ReadOnly Property [NextRecordNumber]() As String
        Get
            Return pTxtElement.SYM_FS
        End Get
    End Property

    Public ReadOnly Property [BeginGroup]() As String
        Get
            Return pTxtElement.SYM_BEGIN_GROUP
        End Get
    End Property

    Public ReadOnly Property [Caption]() As String
        Get
            Return pTxtElement.SYM_CAPTION
        End Get
    End Property

    ''' <summary>
    ''' Builds "Caption (type/value kind)" from the localised texts. For example, caption "Region"
    ''' with type "V" and value type "T" gives "Region (Variable/Text)" in English.
    ''' </summary>
    Public ReadOnly Property DisplayString() As String
        Get
            Select Case ValueType
                Case BExValueType.Key
                    Select Case SymbolType
                        Case BExSymbolType.Constant
                            Return Caption & " (" & BExAPITexts.Constant & "/" & BExAPITexts.Key & ")"
                        Case BExSymbolType.Filter
                            Return Caption & " (" & BExAPITexts.Filter & "/" & BExAPITexts.Key & ")"
                        Case BExSymbolType.Variable
                            Return Caption & " (" & BExAPITexts.Variable & "/" & BExAPITexts.Key & ")"
                    End Select

                Case BExValueType.Text
                    Select Case SymbolType
                        Case BExSymbolType.Constant
                            Return Caption & " (" & BExAPITexts.Constant & "/" & BExAPITexts.Text & ")"
                        Case BExSymbolType.Filter
                            Return Caption & " (" & BExAPITexts.Filter & "/" & BExAPITexts.Text & ")"
                        Case BExSymbolType.Variable
                            Return Caption & " (" & BExAPITexts.Variable & "/" & BExAPITexts.Text & ")"
                    End Select
            End Select
            Return pTxtElement.SYM_CAPTION
        End Get
    End Property

    Public ReadOnly Property SymbolType() As BExSymbolType
        Get
            ' Only "F", "C" and "V" are recognised; any other code, including an empty one, is
            ' treated as Filter.
            Select Case pTxtElement.SYM_TYPE
                Case "F"
                    Return BExSymbolType.Filter
                Case "C"
                    Return BExSymbolType.Constant
                Case "V"
                    Return BExSymbolType.Variable
                Case Else
                    Return BExSymbolType.Filter

            End Select

        End Get
    End Property

    Public ReadOnly Property ValueType() As BExValueType
        Get
            ' "V" means the value is shown as a key, while "T" and every other code give Text, so
            ' this property never returns Undefined.
            Select Case pTxtElement.SYM_VALUE_TYPE
                Case "V"
                    Return BExValueType.Key
                Case "T"
                    Return BExValueType.Text
                Case Else
                    Return BExValueType.Text
            End Select
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return pTxtElement.SYM_VALUE
        End Get
    End Property

    ''' <summary>
    ''' Called by BExTextElements to append the continuation rows of a value that was split over
    ''' several rows.
    ''' </summary>
    Friend Sub SetValue(ByVal iValue As String)
        pTxtElement.SYM_VALUE = iValue
    End Sub

    Public ReadOnly Property OutputLength() As String
        Get
            Return pTxtElement.SYM_OUTPUTLEN
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' fill the object from a BExDeSerTextElement
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iTxtElement As BExDeSer_TextElements)
        pTxtElement = iTxtElement
    End Sub

    Friend ReadOnly Property TextElement() As BExDeSer_TextElements
        Get
            Return pTxtElement
        End Get
    End Property

    Friend Function Serialize() As BExDeSer_TextElements
        Return pTxtElement
    End Function


#End Region


    Public Sub New()
    End Sub
End Class

#End Region

#Region "BExTextElements"
''' <summary>
''' represents the symbols of a workbook (e.g. VarialbeText, Filtervalues...)
''' </summary>
Public Class BExTextElements
    Implements IEnumerable

#Region "Members"
    Private pList As IList
#End Region 'Members

#Region "Properties"
    Public ReadOnly Property Count() As Integer
        Get
            Return pList.Count
        End Get
    End Property

#End Region

#Region "Methods"

    Friend Sub New()
        pList = New ArrayList
    End Sub

    ''' <summary>
    ''' Copies all nine fields of the ABAP row one to one, without converting any value.
    ''' </summary>
    Private Shared Function ConvertToDeSer(ByVal iTextElement As RRX_TXT_SYMBOLS) As BExDeSer_TextElements
        Dim myRet As BExDeSer_TextElements

        myRet.SYM_BEGIN_GROUP = iTextElement.Sym_Begin_Group
        myRet.SYM_CAPTION = iTextElement.Sym_Caption
        myRet.SYM_FS = iTextElement.Sym_Fs
        myRet.SYM_NAME = iTextElement.Sym_Name
        myRet.SYM_OUTPUTLEN = iTextElement.Sym_Outputlen
        myRet.SYM_TIMEDEP = iTextElement.Sym_Timedep
        myRet.SYM_TYPE = iTextElement.Sym_Type
        myRet.SYM_VALUE = iTextElement.Sym_Value
        myRet.SYM_VALUE_TYPE = iTextElement.Sym_Value_Type

        Return myRet
    End Function

    ''' <summary>
    ''' fill the List of BExTextElements by an array of BExSerialized Textelements
    ''' </summary>
    Friend Sub CreateFromDeSer(ByVal iTextElements() As BExDeSer_TextElements)
        Dim myTextElement As BExTextElement
        Dim myTextElementDeSer As BExDeSer_TextElements
        ' Appends to whatever the list already holds, because nothing is cleared first.
        For Each myTextElementDeSer In iTextElements
            myTextElement = New BExTextElement
            myTextElement.CreateFromDeSer(myTextElementDeSer)
            pList.Add(myTextElement)
        Next
    End Sub

    Friend Sub CreateFromDeSerAbap(ByVal iTextElements As RRX_TXT_SYMBOLSTable)
        Dim myElement As BExTextElement
        Dim myLastElement As BExTextElement = Nothing
        Dim myAbapTextElement As RRX_TXT_SYMBOLS
        Dim myTextElementDeSer As BExDeSer_TextElements

        For Each myAbapTextElement In iTextElements
            myElement = New BExTextElement
            myTextElementDeSer = ConvertToDeSer(myAbapTextElement)
            ' A row with a non-empty begin-group field starts a new element. A row whose field is
            ' empty or Nothing (Visual Basic treats both as equal to "") continues the previous
            ' element, with its value appended after a space. For example, rows ("X", "Jan") and
            ' ("", "Feb") give one element with value "Jan Feb". The first row must start a group;
            ' otherwise myLastElement is still Nothing and SetValue throws.
            If myTextElementDeSer.SYM_BEGIN_GROUP <> "" Then
                myElement.CreateFromDeSer(myTextElementDeSer)
                myLastElement = myElement
                pList.Add(myElement)
            Else
                myLastElement.SetValue(myLastElement.Value + " " + myTextElementDeSer.SYM_VALUE)
            End If
        Next
    End Sub


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return (pList.GetEnumerator)
    End Function

    ''' <summary>
    ''' Returns the value of the first element whose raw type code is "F" and whose ID ends with
    ''' iDimension, or Nothing when none matches.
    ''' </summary>
    Public Function GetStaticFilterText(ByVal iDimension As String) As String

        Dim myTextElement As BExTextElement

        For Each myTextElement In pList
            ' Compares the raw code, so elements that SymbolType treats as filters only because
            ' their code is unknown are skipped here.
            If myTextElement.Type = "F" Then
                ' EndsWith is a case-sensitive, culture-sensitive suffix test, so "REGION" matches
                ' both "F_REGION" and "SUBREGION"; list order decides which one wins.
                If myTextElement.ID.EndsWith(iDimension) Then
                    Return myTextElement.Value
                End If
            End If
        Next
        Return Nothing
    End Function

#End Region 'Methods
End Class

#End Region
