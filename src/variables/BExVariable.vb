' Serves as the base for BEx variables by wrapping one deserialized variable definition and
' turning its letter and numeric codes into enums. A variable is built in two steps. The
' constructor creates an empty BExValues bound to this object. CreateInternal then stores the
' definition through the overridable Create and asks the BExValues to load the matching value
' records. Every definition-backed property reads pVarDef, so none of them works before Create has
' run; the code translators throw on any code they do not know, and GetValueAsText joins the text
' of all held values.
Imports com.sap.bi.et.analyzer.api.interop
Imports com.sap.bi.et.selector.api


Namespace variables


    Public MustInherit Class BExVariable
        ''' <summary>
        ''' Definition record stored by Create and read by the definition-backed properties.
        ''' </summary>
        Protected pVarDef As BExDeSer_VariableDefinition
        ''' <summary>
        ''' Value collection created in the constructor and replaceable through setBExValues.
        ''' </summary>
        Protected pVarValue As BExValues
        ''' <summary>
        ''' Ordering number assigned through SetRank and exposed as Rank; it stays 0 until it is
        ''' set.
        ''' </summary>
        Protected pVarRank As Integer
        ''' <summary>
        ''' Flag exposed as IsDirty; within this class only its setter writes it.
        ''' </summary>
        Private pDirty As Boolean

        ''' <summary>
        ''' Enum values run one below the VARTYP codes: VarType maps "1" to CharacteristicValue (0)
        ''' and so on up to "5" to Hiearchy (4), and VarTypeConstant maps back.
        ''' </summary>
        Public Enum VariableType
            CharacteristicValue = 0
            HierarchyNode = 1
            Text = 2
            Formula = 3
            Hiearchy = 4
        End Enum

        ''' <summary>
        ''' Enum values are independent of the VPARSEL letters; ParameterSelection and
        ''' ParameterSelectionConstant translate between them, e.g. "M" to MultipleValue (3) and
        ''' back.
        ''' </summary>
        Public Enum VariableParameterSelection
            SingleValue = 0
            SelectOption = 1
            Interval = 2
            MultipleValue = 3
            ValueSet = 4
            PreQuery = 5
        End Enum

        ''' <summary>
        ''' Numeric values do not follow the ENTRYTP codes: EntryType maps "1" to MandatoryEntry (0)
        ''' and "0" to OptionalEntry (1).
        ''' </summary>
        Public Enum VariableEntryType
            MandatoryEntry = 0
            OptionalEntry = 1
            MandatoryInitialNotAllowed = 2
        End Enum

        Public Enum VariablePersonalization
            NotPersonalized = 0
            Query = 1
            Variable = 2
            Template = 3
        End Enum

        Public Enum VariableDisplay
            Blank = 0
            ExternalKey = 1
            InternalKey = 2
            ShortText = 3
            MediumText = 4
            LongText = 5
            Attribute = 6
        End Enum

        Public Enum VariableProcessingType
            UserEntry = 0
            ReplacementPath = 1
            CustomerExit = 2
            SAPExit = 3
            Authorization = 4
        End Enum

        ''' <summary>
        ''' Names for the four-letter DATATP codes that VarDataType recognizes; the enum's own
        ''' numbers come from declaration order and are not the codes.
        ''' </summary>
        Public Enum DataType

            PostingPeriodYYYYMM
            CharacterString
            Client
            CurrencyKey
            CurrencyField
            DateField
            AmountField
            FloatingPoint
            OneByteInteger
            TwoByteInteger
            FourByteInteger
            LanguageKey
            LongCharString
            CharStringWithNum
            Precision
            QuantityField
            Raw
            ByteString
            ShortCharString
            CharStringVarLength
            TimeField
            Unit


        End Enum

        ''' <summary>
        ''' Protected, so only subclasses construct. The values collection exists from here on, but
        ''' its list and pVarDef stay unset until CreateInternal runs.
        ''' </summary>
        Protected Sub New()
            pVarValue = New BExValues(Me)
        End Sub

        ''' <summary>
        ''' BExValues reads this to match value records, and VarKey reads it too; like the other
        ''' definition reads, it fails if Create has not yet stored a definition.
        ''' </summary>
        Public ReadOnly Property Handle() As String
            Get
                Return pVarDef.VAR_ID.HANDLE
            End Get
        End Property

        Public ReadOnly Property QueryTitle() As String
            Get
                Return pVarDef.QTITLE
            End Get
        End Property

        Public ReadOnly Property VarType() As VariableType
            Get
                ' Any code outside "1" to "5" throws, and that also aborts
                ' BExValues.VariableValueFactory and AddValue, since both read this property.
                Select Case pVarDef.VARTYP
                    Case "1"
                        Return VariableType.CharacteristicValue
                    Case "2"
                        Return VariableType.HierarchyNode
                    Case "3"
                        Return VariableType.Text
                    Case "4"
                        Return VariableType.Formula
                    Case "5"
                        Return VariableType.Hiearchy
                    Case Else
                        Throw New Exception("InvalidVariableType:" & pVarDef.VARTYP)
                End Select
            End Get
        End Property

        Public ReadOnly Property ParameterSelection() As VariableParameterSelection
            Get
                ' Accepts the letter codes P, S, I, M, T and Q, and anything else throws.
                ' BExValues has no wrapper for PreQuery, so such a variable collects no values.
                Select Case pVarDef.VPARSEL
                    Case "P"
                        Return VariableParameterSelection.SingleValue
                    Case "S"
                        Return VariableParameterSelection.SelectOption
                    Case "I"
                        Return VariableParameterSelection.Interval
                    Case "M"
                        Return VariableParameterSelection.MultipleValue
                    Case "T"
                        Return VariableParameterSelection.ValueSet
                    Case "Q"
                        Return VariableParameterSelection.PreQuery
                    Case Else
                        Throw New Exception("Invalid ParameterSelection")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Default property, so indexing a variable with a VariableType yields its VARTYP code,
        ''' e.g. Text gives "3"; for valid input the result does not depend on the stored
        ''' definition.
        ''' </summary>
        Default Public ReadOnly Property VarTypeConstant(ByVal iVariableType As VariableType) As String
            Get
                Select Case iVariableType
                    Case VariableType.CharacteristicValue
                        Return "1"
                    Case VariableType.HierarchyNode
                        Return "2"
                    Case VariableType.Text
                        Return "3"
                    Case VariableType.Formula
                        Return "4"
                    Case VariableType.Hiearchy
                        Return "5"
                    Case Else
                        Throw New Exception("InvalidVariableType: " & pVarDef.VARTYP)

                End Select

            End Get
        End Property

        ''' <summary>
        ''' Inverse of ParameterSelection, e.g. ValueSet gives "T".
        ''' </summary>
        Public ReadOnly Property ParameterSelectionConstant(ByVal iVariableParameterSelection As VariableParameterSelection) As String
            Get
                Select Case iVariableParameterSelection
                    Case VariableParameterSelection.SingleValue
                        Return "P"
                    Case VariableParameterSelection.SelectOption
                        Return "S"
                    Case VariableParameterSelection.Interval
                        Return "I"
                    Case VariableParameterSelection.MultipleValue
                        Return "M"
                    Case VariableParameterSelection.ValueSet
                        Return "T"
                    Case VariableParameterSelection.PreQuery
                        Return "Q"
                    Case Else
                        Throw New Exception("Invalid ParameterSelection")
                End Select
            End Get

        End Property

        Public ReadOnly Property EntryType() As VariableEntryType
            Get
                Select Case pVarDef.ENTRYTP
                    Case "1"
                        Return VariableEntryType.MandatoryEntry
                    Case "0"
                        Return VariableEntryType.OptionalEntry
                    Case "2"
                        Return VariableEntryType.MandatoryInitialNotAllowed
                    Case Else
                        Throw New Exception("InvalidVariableEntryType")
                End Select
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return pVarDef.VNAM
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return pVarDef.VTXT
            End Get
        End Property

        Public ReadOnly Property HelpAvailable() As String
            Get
                Return pVarDef.HELP_AVAIL
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String
            Get
                Return pVarDef.IOBJNM
            End Get
        End Property

        Public ReadOnly Property ObjectText() As String
            Get
                Return pVarDef.IOBJTXT
            End Get
        End Property

        Public ReadOnly Property OutputLength() As String
            Get
                Return pVarDef.OUTPUTLEN
            End Get
        End Property

        Public ReadOnly Property DataTyp() As String
            Get
                Return pVarDef.DATATP
            End Get
        End Property

        Public ReadOnly Property VarDataType() As DataType
            Get
                ' Matches the raw DATATP string exactly, while DataTyp returns the same field
                ' untranslated; unlisted codes throw.
                Select Case pVarDef.DATATP
                    Case "ACCP"
                        Return DataType.PostingPeriodYYYYMM
                    Case "CHAR"
                        Return DataType.CharacterString
                    Case "CLNT"
                        Return DataType.Client
                    Case "CUKY"
                        Return DataType.CurrencyKey
                    Case "CURR"
                        Return DataType.CurrencyField
                    Case "DATS"
                        Return DataType.DateField
                    Case "DEC"
                        Return DataType.AmountField
                    Case "FLTP"
                        Return DataType.FloatingPoint
                    Case "INT1"
                        Return DataType.OneByteInteger
                    Case "INT2"
                        Return DataType.TwoByteInteger
                    Case "INT4"
                        Return DataType.FourByteInteger
                    Case "LANG"
                        Return DataType.LanguageKey
                    Case "LCHR"
                        Return DataType.LongCharString
                    Case "NUMC"
                        Return DataType.CharStringWithNum
                    Case "PREC"
                        Return DataType.Precision
                    Case "QUAN"
                        Return DataType.QuantityField
                    Case "RAW"
                        Return DataType.Raw
                    Case "RSTR"
                        Return DataType.ByteString
                    Case "SSTR"
                        Return DataType.ShortCharString
                    Case "STRG"
                        Return DataType.CharStringVarLength
                    Case "TIMS"
                        Return DataType.TimeField
                    Case "UNIT"
                        Return DataType.Unit
                    Case Else
                        Throw New Exception("InvalidDataType:" & pVarDef.VARTYP)
                End Select
            End Get
        End Property

        Public ReadOnly Property Personalized() As VariablePersonalization
            Get
                ' Four cases are accepted, and anything else throws rather than falling back to
                ' NotPersonalized.
                Select Case pVarDef.PERSONALIZED
                    Case "V"
                        Return VariablePersonalization.Variable
                    Case "T"
                        Return VariablePersonalization.Template
                    Case "Q"
                        Return VariablePersonalization.Query
                    Case ""
                        Return VariablePersonalization.NotPersonalized
                    Case Else
                        Throw New Exception("Invalid personalized type in BexVariable.Personalized")
                End Select
            End Get
        End Property

        Public ReadOnly Property DynamicallyChange() As String
            Get
                Return pVarDef.DYNCHANGE
            End Get
        End Property

        Public ReadOnly Property SingleFigureDisplay1() As VariableDisplay
            Get
                ' The Blank case matches a single space only, and other unlisted codes throw.
                Select Case pVarDef.PRSNT1
                    Case " "
                        Return VariableDisplay.Blank
                    Case "E"
                        Return VariableDisplay.ExternalKey
                    Case "I"
                        Return VariableDisplay.InternalKey
                    Case "S"
                        Return VariableDisplay.ShortText
                    Case "M"
                        Return VariableDisplay.MediumText
                    Case "L"
                        Return VariableDisplay.LongText
                    Case "A"
                        Return VariableDisplay.Attribute
                    Case Else
                        Throw New Exception("Invalid SingleFigureDisplay")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Builds a fixed-width key from Name padded with spaces to 30 characters, then Handle. For
        ''' a Name of "ABC" and a two-character handle, 27 spaces are added, which gives a
        ''' 32-character key with the handle starting at position 31. A Name longer than 30
        ''' characters gives Space a negative count, which throws ArgumentException.
        ''' </summary>
        Public ReadOnly Property VarKey() As String
            Get
                Dim pVarNameLength As Integer
                Dim pVarName As String

                pVarNameLength = Len(Name)
                pVarName = Name & Space(30 - pVarNameLength) & Handle
                Return pVarName
            End Get
        End Property

        ''' <summary>
        ''' Returns the live collection, not a copy, so changes made through it affect this
        ''' variable.
        ''' </summary>
        Public ReadOnly Property VariableValues() As BExValues
            Get
                Return pVarValue
            End Get
        End Property

        Public Property IsDirty() As Boolean
            Get
                Return pDirty
            End Get
            Set(ByVal Value As Boolean)
                pDirty = Value
            End Set
        End Property

        ''' <summary>
        ''' Order matters here: Create must store the definition before VariableValueFactory runs,
        ''' because the factory reads Handle, Name, VarType and ParameterSelection from this object.
        ''' The optional object values go only to Create, where subclasses may use them.
        ''' </summary>
        Friend Overloads Sub CreateInternal(ByRef iVarDefn As BExDeSer_VariableDefinition, ByRef iVarValues As ArrayList, Optional ByRef iObjectValues As ArrayList = Nothing)
            Create(iVarDefn, iObjectValues)
            pVarValue.VariableValueFactory(Me, iVarValues)
        End Sub

        ''' <summary>
        ''' Friend, so the rank is set from inside the assembly while Rank stays read-only to
        ''' callers.
        ''' </summary>
        Friend Sub SetRank(ByVal iRank As Integer)
            pVarRank = iRank
        End Sub

        Public ReadOnly Property Rank() As Integer
            Get
                Return pVarRank
            End Get
        End Property

        Protected Overridable Overloads Sub Create(ByRef iVarDefn As BExDeSer_VariableDefinition, Optional ByRef iObjectValues As ArrayList = Nothing)
            pVarDef = iVarDefn
        End Sub

        ''' <summary>
        ''' Joins each value's text with a "; " separator by prefixing every piece and then cutting
        ''' the first two characters. Values A and B give "; A; B", which becomes "A; B", and with
        ''' no values the result stays empty. Enumeration goes through BExValues, so its list must
        ''' already exist.
        ''' </summary>
        Public Overridable Function GetValueAsText(ByRef iPresentationMode As SELTPresentation) As String
            Dim pVarValues As String = ""
            Dim oVarValue As BExValue

            For Each oVarValue In pVarValue
                pVarValues += "; " + oVarValue.GetAsText(iPresentationMode)
            Next oVarValue
            If Not pVarValues Is Nothing AndAlso pVarValues.Length > 0 Then
                pVarValues = pVarValues.Substring(2)
            End If

            Return pVarValues
        End Function

        ''' <summary>
        ''' Replaces the collection wholesale; the new collection keeps whatever owning variable it
        ''' was built with, and this call does not change that.
        ''' </summary>
        Public Sub setBExValues(ByRef iBExValues As BExValues)
            pVarValue = iBExValues
        End Sub

    End Class


End Namespace
