Imports System.Collections.Generic
Imports com.sap.bi.et.common

    
''' <replaceable>
''' A condition can be applied during the actualisation of the bex analyzer either on the client or on the server.
''' Two BEx elements are associated with the condition: the condition list and the condition for details see <see cref="BExRequestElements.Conditions"/>
''' The condition provides the function to restrict or restrict the result set by Top N reduction, value reduction or Above/Below average reduction.
''' For detailed information see <see cref="BExFactor"/>.
''' </replaceable>
Public Class BExCondition
    Implements IBExExceptionDeSer

#Region "Private Members"
    Private pActive As BExConditionState
    Private pAllCharacteristics As Boolean
    Private pDescription As String
    Private pDimensions As BExConditionCharacteristics
    Private pELTUID As String
    Private pFactors As BExFactors
    Private pRequest As BExRequest
    Private pStatic As Boolean


    ''' <summary>
    ''' Der State wird bei einer Abfrage doppelt zurückgegeben. Der eine steht im DES Con-Objekt, der
    ''' andere unter der Dynamischen DeSer_ConItems_Table-Grid>ACTIVE.
    ''' </summary>
    ''' <remarks>
    ''' Inhalt bedeutet:
    ''' " ": Condition inactiv.
    ''' "X": Condition active (calculation on the client).
    ''' "L": Condition is provided in the cube list (calculation occurs in the server). The calculation is in this case considered as list geometry.
    ''' "C": Condition is provided in the cube list, but the condition is usually inactive. The calculation is in this case considered as list geometry.
    ''' "V": Condition is provided in the cube list, and an exception is onalyzable for the condition.
    ''' </remarks>
    Private pCon As BExDeSer_Con
    ''' <summary>
    ''' Raw condition rows of this element, kept for Serialize. Later edits to Characteristics do
    ''' not change these rows and reach the server only through UpdateToServer.
    ''' </summary>
    Private pChaCon As BExDeSer_Con()
    ''' <summary>
    ''' Decides what UpdateToServer sends. SetChanged always resets it to SetCondition.
    ''' </summary>
    Private pActivity As BExConditionActivity
    ''' <summary>
    ''' UpdateToServer sends nothing while this is False. It is cleared after loading and after a
    ''' successful send.
    ''' </summary>
    Private pChanged As Boolean
#End Region

#Region "Properties"
    ''' <replaceable>
    ''' Defines wheter the ecxception is active, inactive or cube side. For detailed information 
    ''' see <see cref="BExConditionState"/>
    ''' </replaceable>
    Property Active() As BExConditionState
        Get
            Return pActive
        End Get
        Set(ByVal Value As BExConditionState)
            pActive = Value
            SetChanged()
        End Set
    End Property

    Property AllCharacteristics() As Boolean
        Get
            Return pAllCharacteristics
        End Get
        Set(ByVal Value As Boolean)
            pAllCharacteristics = Value
            SetChanged()
        End Set
    End Property

    ''' <replaceable>
    ''' Returns enternal Key of condition
    ''' </replaceable>
    ReadOnly Property ElementUId() As String
        Get
            Return pELTUID
        End Get
    End Property

    ReadOnly Property Request() As BExRequest Implements IBExExceptionDeSer.Request
        Get
            Return pRequest
        End Get
    End Property

    ''' <summary>
    ''' Legt fest, ob die Condition statisch ist
    ''' </summary>
    ''' <value>
    ''' The condition statements get validated on Const.STATIC Flag. Which has following content:
    ''' "X": The condition is static und it will NOT be reset when the request is initialized
    '''      for the data cached mode.
    ''' " ": The condition is dynamic and it will be lost if the request is initialized.
    ''' </value>
    ReadOnly Property [Static]() As Boolean
        Get
            ' Needs pCon, which only CreateFromDeSer assigns. Any STATIC value other than "X" or
            ' "" returns False.
            Select Case pCon.STATIC
                Case "X"
                    Return True
                Case ""
                    Return False
            End Select
        End Get
    End Property

    Property Text() As String
        Get
            Return pCon.DESCRIPTION
        End Get
        Set(ByVal Value As String)
            pCon.DESCRIPTION = Value
            SetChanged()
        End Set
    End Property

    ReadOnly Property Characteristics() As BExConditionCharacteristics
        Get
            Return pDimensions
        End Get
    End Property

    ''' <summary>
    ''' Keys are InfoObject names, with "" for all characteristics, "1ROW" and "1COLUMN".
    ''' </summary>
    ReadOnly Property CharacteristicsList() As ICollection
        Get
            Return pDimensions.CharacteristicList()
        End Get
    End Property

    ReadOnly Property Factors() As BExFactors Implements IBExExceptionDeSer.Factors
        Get
            Return pFactors
        End Get
    End Property
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves pDimensions, pFactors and pCon as Nothing until CreateFromDeSer fills them.
    ''' </summary>
    Friend Sub New(ByVal iRequest As BExRequest)
        pRequest = iRequest
    End Sub

    Friend Sub New(ByVal iRequest As BExRequest, ByVal iEltuid As String)
        'Wenn ein BExCondition-Objekt mit einer ElementUId kreiert wird, dann wird automatisch eine 
        'BExConditionCharacteristic-Liste erzeugt (alle Chars) Somit funktioniert das Löschen
        'einer Condition immer.
        pRequest = iRequest
        ' pDimensions must exist before NewCharacteristic runs. NewCharacteristic("") sets
        ' AllCharacteristics through its setter, so a new condition starts out changed with
        ' activity SetCondition.
        pELTUID = iEltuid
        pDimensions = New BExConditionCharacteristics(Me)
        pDimensions.NewCharacteristic("")
        pFactors = New BExFactors(Me)
    End Sub

#End Region

#Region "Friend Methods"

    Friend Sub CreateFromDeSer(ByVal iDeSerCon As BExDeSer_Con, ByRef iCon() As BExDeSer_Con, ByRef iFac() As BExDeSer_Fac, ByVal iEltuid As String)
        Dim iConItem As BExDeSer_Con

        pELTUID = iEltuid
        pDescription = iDeSerCon.DESCRIPTION

        ' Throws on an unknown ACTIVE code. By then pELTUID and pDescription are already set.
        SetConditionState(iDeSerCon)

        'Abfrage, on die Condition statisch oder dynamisch ist.
        If iDeSerCon.STATIC = "" Then
            pStatic = True
        Else
            pStatic = False
        End If

        ' Starts empty, without the default "" entry the two-argument constructor adds. Only the
        ' rows below fill it.
        pDimensions = New BExConditionCharacteristics(Me)

        Dim iChaCon As New ArrayList()
        For Each iConItem In iCon
            If iConItem.ELTUID = iEltuid Then
                iChaCon.Add(iConItem)

                ' An empty IOBJNM row stands for all characteristics.
                If iConItem.IOBJNM = "" Then
                    pAllCharacteristics = True
                End If

                pDimensions.NewCharacteristic(iConItem.IOBJNM)
            End If
        Next

        pFactors = New BExFactors(Me)
        pFactors.CreateFromDeSer(iFac, Me.pELTUID)

        pCon = iDeSerCon
        pChaCon = CType(iChaCon.ToArray(GetType(BExDeSer_Con)), BExDeSer_Con())
        ' Must stay last. NewCharacteristic and the property setters above call SetChanged, and
        ' this reset keeps a freshly loaded condition from being sent back to the server.
        pChanged = False
    End Sub

    ''' <summary>
    ''' Only valid after CreateFromDeSer, because pChaCon is Nothing otherwise and
    ''' ArrayList.AddRange rejects Nothing.
    ''' </summary>
    Friend Sub Serialize(ByVal iCon As ArrayList, ByVal iFac As ArrayList)
        iCon.AddRange(pChaCon)
        iFac.AddRange(pFactors.FacList)
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Sends the state at once, whatever pChanged is. pActive is not updated.
    ''' </summary>
    Public Sub SetActive(ByVal iValue As Boolean)
        Dim p As New BExParameter
        Dim NewActive As String

        If iValue Then
            NewActive = "X"
        Else
            NewActive = ""
        End If

        p.Add("CMD", "SET_CONDITION_STATE")
        p.Add("CONDITION_ID", ElementUId)
        p.Add("DATA_PROVIDER", Request.DataProvider.Name)
        p.Add("ACTIVE", NewActive)
        p.Add("WORKBOOK_NAME", Request.DataProvider.Application.Name)
        Request.DataProvider.Application.Process(p)
    End Sub
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Any change makes the pending activity SetCondition again.
    ''' </summary>
    Friend Sub SetChanged()
        pChanged = True

        pActivity = BExConditionActivity.SetCondition
    End Sub

    Private Sub IBExExceptionDeSer_SetChanged() Implements IBExExceptionDeSer.SetChanged
        SetChanged()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Codes: "" is Inactive, "X" Active, "L" ListGeometry, "C" Rivalry, "V" Variable. Anything
    ''' else throws.
    ''' </summary>
    Private Sub SetConditionState(ByVal iDeSerCon As BExDeSer_Con)
        Select Case iDeSerCon.ACTIVE
            Case "L"
                pActive = BExConditionState.ListGeometry
            Case "X"
                pActive = BExConditionState.Active
            Case ""
                pActive = BExConditionState.Inactive
                Return
            Case "C"
                pActive = BExConditionState.Rivalry
            Case "V"
                pActive = BExConditionState.Variable
            Case Else
                Throw New Exception("InvalidConditionState")
        End Select
    End Sub

#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' td is the parameter row. Header fields go on row 0, and characteristics and factors are each
    ''' numbered from row 1.
    ''' </summary>
    Public Sub UpdateToServer()
        'Die GUID (Exception-ID) eignet sich so eindeutig, dass sie für den cube-Fall die td-Nummer ersetzen kann.
        Dim p As New BExParameter
        Dim td As Integer
        Dim Cond As BExConditionCharacteristic
        Dim strActive As String
        Dim CharText As String = ""


        If pChanged = False Then
            Return
        End If

        Select Case pActivity
            Case BExConditionActivity.SetCondition
                td = 0
                p.Add("CMD", td, "SET_CONDITION")
                p.Add("CONDITION_ID", td, Me.ElementUId)
                p.Add("DATA_PROVIDER", td, Me.Request.DataProvider.Name)
                p.Add("DESCRIPTION", td, pCon.DESCRIPTION)

                ' Only Active is sent as "X". ListGeometry, Rivalry and Variable are sent as "".
                Select Case pActive
                    Case BExConditionState.Active
                        strActive = "X"
                    Case BExConditionState.Inactive
                        strActive = ""
                    Case Else
                        strActive = ""
                End Select

                p.Add("ACTIVE", td, strActive)
                ' An Independent entry writes ALL_IOBJNM on row 0 and uses no numbered row.
                ' Hashtable order decides which rows the entries get.
                td = 1
                For Each Cond In pDimensions
                    If Cond.InfoObject = BExConditionCharacteristic.BExConditionInfoObject.Independent Then
                        p.Add("ALL_IOBJNM", 0, "X")
                    Else
                        Select Case Cond.InfoObject
                            Case BExConditionCharacteristic.BExConditionInfoObject.Independent
                                CharText = ""
                            Case BExConditionCharacteristic.BExConditionInfoObject.AlongRows
                                CharText = "1ROW"
                            Case BExConditionCharacteristic.BExConditionInfoObject.AlongColumns
                                CharText = "1COLUMN"
                            Case BExConditionCharacteristic.BExConditionInfoObject.CharCombination
                                ' CharCombination sends the dimension's InfoObject name, so
                                ' Dimension must be set for this case.
                                CharText = Cond.Dimension.InfoObject
                        End Select
                        p.Add("IOBJNM", td, CharText)
                        td += 1
                    End If
                Next

                ' Factor rows reuse the row numbers of the characteristic rows under different
                ' field names.
                td = 1
                For Each Fac As BExFactor In pFactors
                    If Fac.Member1 IsNot Nothing Then
                        p.Add("STRUCTURE_MEMBER_1", td, Fac.Member1.ElementUID)
                    End If

                    If Fac.Member2 IsNot Nothing Then
                        p.Add("STRUCTURE_MEMBER_2", td, Fac.Member2.ElementUID)
                    End If

                    Dim FacOperator As String = ""

                    Select Case Fac.Operator
                        Case BExFactor.BExFactorOperator.Between
                            FacOperator = "BT"
                        Case BExFactor.BExFactorOperator.NotBetween
                            FacOperator = "NB"
                        Case BExFactor.BExFactorOperator.Equal
                            FacOperator = "EQ"
                        Case BExFactor.BExFactorOperator.NotEqual
                            FacOperator = "NE"
                        Case BExFactor.BExFactorOperator.Lesser
                            FacOperator = "LT"
                        Case BExFactor.BExFactorOperator.LesserOrEqual
                            FacOperator = "LE"
                        Case BExFactor.BExFactorOperator.Greater
                            FacOperator = "GT"
                        Case BExFactor.BExFactorOperator.GreaterOrEqual
                            FacOperator = "GE"
                        Case BExFactor.BExFactorOperator.TopN
                            FacOperator = "TC"
                        Case BExFactor.BExFactorOperator.BottomN
                            FacOperator = "BC"
                        Case BExFactor.BExFactorOperator.TopPercent
                            FacOperator = "TP"
                        Case BExFactor.BExFactorOperator.BottomPercent
                            FacOperator = "BP"
                        Case BExFactor.BExFactorOperator.TopSum
                            FacOperator = "TS"
                        Case BExFactor.BExFactorOperator.BottomTotal
                            FacOperator = "BS"
                    End Select

                    p.Add("OPERATOR", td, FacOperator)
                    ' High and Low must not be Nothing. An empty string is sent as its length, so
                    ' "" goes out as "0".
                    If Fac.High.Length > 0 Then
                        p.Add("VALUE_HIGH", td, Fac.High)
                    Else
                        p.Add("VALUE_HIGH", td, Fac.High.Length.ToString())
                    End If

                    If Fac.Low.Length > 0 Then
                        p.Add("VALUE_LOW", td, Fac.Low)
                    Else
                        p.Add("VALUE_LOW", td, Fac.Low.Length.ToString())
                    End If

                    td += 1
                Next

            ' Removal needs only the condition id and the data provider.
            Case BExConditionActivity.DeleteCondition
                td = 0
                p.Add("CMD", td, "REMOVE_CONDITION")
                p.Add("CONDITION_ID", td, Me.ElementUId)
                p.Add("DATA_PROVIDER", td, Me.Request.DataProvider.Name)
        End Select

        ' The workbook name goes on row 0 for both commands.
        td = 0
        p.Add("WORKBOOK_NAME", td, Request.DataProvider.Application.Name)
        Me.Request.DataProvider.Application.Process(p)
        ' Cleared only after Process returns. If Process throws, the condition stays changed and a
        ' later call sends it again.
        pChanged = False
    End Sub

    ''' <summary>
    ''' SetChanged resets the activity to SetCondition, so DeleteCondition must be assigned after
    ''' it.
    ''' </summary>
    Friend Sub Delete()
        SetChanged()
        pActivity = BExConditionActivity.DeleteCondition
        Me.UpdateToServer()
    End Sub
#End Region

#Region "Public Enums"
    ''' <summary>
    ''' Rivalry corresponds to server code "C" and Variable to "V".
    ''' </summary>
    Public Enum BExConditionState
        Inactive
        Active
        ListGeometry
        Rivalry
        Variable
    End Enum

    Enum BExConditionActivity
        SetCondition
        DeleteCondition
    End Enum
#End Region

End Class
