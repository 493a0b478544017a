''' <replaceable>
''' Representation of characteristic members in the server which are assigned to a 
''' dimension. This list contains the complete list of a characteristic.
''' This is the complemet to <see cref="BExRequestAxis.Members"/> which contains te list of 
''' selected members for axis. Be aware of the different usage of the list: according to 
''' the selected characteristic restriction operator the list only contains a subselection 
''' of the members in the server. For more information see <see cref="BExCharacteristicRestriction.CharRestrictionOperator"/>).
''' For definite identification of the characteristic members there is no possibility to set a member 
''' to the value. For serialization issues you have to assign the member key value 
''' (Not the member text!). For more information see 
''' <see cref="BExCharacteristicMember.Member"/> and <see cref="BExCharacteristicMember.MemberText"/>.
''' The server principally allows a member to be also uniquely identified by an leading text. 
''' Be aware, that not all server releases are able to assign a dimension member 
''' by the member text. The property is not able to deliver unique result if 
''' more than one member with the same leading text exist. In this case the 
''' resolve of the key does not happen.
''' Example: 
''' You can set a member of a dimension based on a leading text only 
''' if the result is unique. If not you get an exception: 
''' <example>
''' [C#]
''' banana = request.dimensions["REGION"].members.resolveKeys("BANANA");
''' if (banana == null)
'''     Trace.Write("The key could not be resolved uniquely. E.g. Banana exists both as product and supplier.");
''' else
'''     request.dimensions["PREDI"].currentMemberEx = "[" + banana + "]";
''' [Visual Basic]
''' banana = request.dimensions("REGION").members.resolve_Keys(txtToken.Text)
''' If banana = Nothing Then
'''     Trace.Write("The key could not be resolved uniquely. E.g. Banana exists both as product and supplier.")
''' Else
'''     request.dimensions("PREDI").currentMemberEx = "[" + banana + "]"
''' End If
''' </example>
''' </replaceable>
Public Class BExCharacteristicMembers
    Implements IEnumerable

    ''' <summary>
    ''' Owning dimension. ResolveKey uses it to map structure keys and to compare the input with the
    ''' dimension's filter text.
    ''' </summary>
    Private pDimension As BExDimension
    
    ''' <summary>
    ''' Evaluation of unique members  
    ''' </summary>
    Private pList As IDictionary
    ''' <summary>
    ''' Z.B Key=Berlin Value=[BERLIN], wobei Value entweder zwei werte (.., .., ) annehmendarf
    ''' </summary>
    Private pTextKey As IDictionary

    ''' <replaceable>
    ''' Returns the number of members in the list. 
    ''' It is recommended not to speculate about the count number, because with different authorisation profiles a different
    ''' number of members is displayable. 
    ''' </replaceable>
    ReadOnly Property Count() As Integer
        Get
            ' pList is created lazily, so Count is 0 until a member has been added or a lookup has
            ' run.
            If pList Is Nothing Then
                Return 0
            Else
                Return pList.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Wird für jeden Membernode hochgezählt
    ''' </summary>
    ''' <remarks>Wieert characterisitc node accessiert wird</remarks>
    Friend Sub AddCharacteristicMember(ByVal iKeyText As KeyTextTuple)
        ' Init creates pList and pTextKey together. Whenever pList exists, pTextKey exists too.
        If pList Is Nothing Then Init()

        ' pList is used as a set of internal keys with Nothing as every value. A repeated key is
        ' added only once.
        If Not pList.Contains(iKeyText.ChavlInt) Then
            pList.Add(iKeyText.ChavlInt, Nothing)
        End If

        ' A member without text is still counted and can be found by key, but never by text.
        If iKeyText.Text Is Nothing Then
            Exit Sub
        End If

        Dim KeyUnique As TextUnique
        Dim TextI As String

        ' A leading apostrophe is dropped and all CR and LF characters are removed, so "'Berlin"
        ' followed by CR LF is stored as "Berlin". ResolveKey applies the same normalisation, and
        ' both places must stay identical or text lookups miss.
        If iKeyText.Text.StartsWith("'") Then
            TextI = iKeyText.Text.Substring(1).Replace(vbLf, "").Replace(vbCr, "")
        Else
            TextI = iKeyText.Text.Replace(vbLf, "").Replace(vbCr, "")
        End If

        If pTextKey.Contains(TextI) Then
            KeyUnique = CType(pTextKey(TextI), TextUnique)
            ' The same text arriving again with the same key keeps it unique. A different key
            ' marks the text ambiguous and clears its key. Once ambiguous, a text never becomes
            ' unique again.
            If KeyUnique.ChaVl <> iKeyText.ChavlInt Then
                If KeyUnique.IsUnique = True Then
                    KeyUnique.IsUnique = False
                    KeyUnique.ChaVl = ""
                    ' TextUnique is a Structure, so the value read from the table is a copy. The
                    ' changed copy has to be stored back, or the table keeps the old state.
                    pTextKey.Remove(TextI)
                    If Not pTextKey.Contains(TextI) Then
                        pTextKey.Add(TextI, KeyUnique)
                    End If
                End If
            End If
        Else
            '1.wenn der Key nicht vorhanden ist, ist er unique
            KeyUnique.ChaVl = iKeyText.ChavlInt
            KeyUnique.IsUnique = True
            pTextKey.Add(TextI, KeyUnique)
        End If
    End Sub

    '--- Constructors ---
    Friend Sub New(ByVal iDimension As BExDimension)
        pDimension = iDimension
    End Sub

    '--- Methods ---
    Private Sub Init()
        pList = New Hashtable()
        pTextKey = New Hashtable()
    End Sub

    ''' <summary>
    ''' Matches internal keys only, never member texts.
    ''' </summary>
    Public Function Contains(ByVal iMember As String) As Boolean
        If pList Is Nothing Then Init()

        Return pList.Contains(iMember)
    End Function

    ''' <summary>
    ''' Yields DictionaryEntry items whose Key is the internal key and whose Value is Nothing.
    ''' Hashtable order is unspecified.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If pList Is Nothing Then Init()

        Return pList.GetEnumerator()
    End Function

    ''' <replaceable>
    ''' Returns the member by the external key including the leadingtext. 
    ''' </replaceable>
    ''' <param name="iString">Key which needs to be resolved</param>
    ''' <param name="cString">Repository for resolve key</param>
    ''' <returns>Kindo of result</returns>
    ''' <remarks>
    ''' <example>
    ''' [VB]
    '''     Text = "Benzin"
    '''     Key = "40"
    '''     Ext = "68C22A995A2D4496E10000000AED6A17"
    '''     Chavl = "MAT_300.40"
    ''' 
    '''     key = request.Dimensions("MATERIAL").Members.Resolve_Keys("Benzin")
    '''     key = request.Dimensions("MATERIAL").Members.Resolve_Keys("MAT_300.40")
    '''     key = request.Dimensions("MATERIAL").Members.Resolve_Keys("40 Benzin")
    '''     key = request.Dimensions("MATERIAL").Members.Resolve_Keys("MAT_300.40 Benzin")
    '''
    ''' [C#]
    '''     Text = "Benzin";
    '''     Key = "40";
    '''     Ext = "68C22A995A2D4496E10000000AED6A17";
    '''     Chavl = "MAT_300.40";
    '''
    '''     key = request.Dimensions["MATERIAL"].Members.Resolve_Keys("Benzin");
    '''     key = request.Dimensions["MATERIAL"].Members.Resolve_Keys("MAT_300.40");
    '''     key = request.Dimensions["MATERIAL"].Members.Resolve_Keys("40 Benzin");
    '''     key = request.Dimensions["MATERIAL"].Members.Resolve_Keys("MAT_300.40 Benzin");
    ''' </example>
    ''' </remarks>
    Public Function ResolveKey(ByVal iString As String, ByRef cString As String) As BExLookUp
        ' Lookup order is exact internal key, then normalised text, then the dimension's filter
        ' text at index 0. cString is left untouched only when NotExists is returned.
        If pList Is Nothing Then Init()
        Dim Textunique As TextUnique
        Dim TextI As String

        If Me.Contains(iString) Then
            'Member is direct include
            cString = iString

            Return BExLookUp.KeyReturned
        Else
            'Member should be resolve
            If iString.StartsWith("'") Then
                ' Must match the normalisation in AddCharacteristicMember.
                TextI = iString.Substring(1).Replace(vbLf, "").Replace(vbCr, "")
            Else
                TextI = iString.Replace(vbLf, "").Replace(vbCr, "")
            End If

            If pTextKey.Contains(TextI) Then
                Textunique = CType(pTextKey(TextI), TextUnique)
                If Textunique.IsUnique Then
                    cString = Textunique.ChaVl
                    ' For a structure, the stored key is mapped through the dimension's members to
                    ' its Member value before it is returned.
                    If pDimension.IsStructure = True Then
                        cString = pDimension.Members(cString).Member
                    End If
                    Return BExLookUp.TextResolved
                Else
                    'Key konnte Member nicht berechnen => gibt es mehr als 1 Key, zu diesem Wert 
                    cString = Textunique.ChaVl
                    ' An ambiguous text always has an empty key, so cString is "" here.
                    Return BExLookUp.NotUnique
                End If
            Else
                ''''Use Case, wenn Überschrift for struktur ausgewählt wurde.
                If pDimension.GetFilterText(0) = iString Then
                    ' A match on the dimension's filter text returns the fixed key "SUMME" rather
                    ' than a member key.
                    cString = "SUMME"

                    Return BExLookUp.KeyReturned
                Else
                    'Key unbekannt
                    Return BExLookUp.NotExists
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Values are numbered from 0 in declaration order, so NotUnique is also the default.
    ''' </summary>
    Public Enum BExLookUp
        NotUnique
        NotExists
        TextResolved
        KeyReturned
    End Enum

    '--- Structs ---
    Friend Structure KeyTextTuple
        Public ChavlInt As String
        Public Text As String
        Public ChavlExt As String
    End Structure

    'Unique Text als Key
    Private Structure TextUnique
        ''' <summary>
        ''' When IsUnique is False, ChaVl is always "".
        ''' </summary>
        Public ChaVl As String
        Public IsUnique As Boolean
    End Structure

End Class
