Imports com.sap.bi.et.common

''' <replaceable>
''' A characteristic restriction combines members of a characteristic using an operator. 
''' <para>There are multiple constellations how to specify values via characteristic restrictions. For detailed information see <see cref="BExCharacteristicRestriction.ChaRestrictionOperator"/></para>
''' <para>The case that the end user works with authorisations creates some extra difficulties:
''' <list>
''' <item>The names of the restricted characterstics are visible.
''' </item>
''' <item>Members inside and outside the authprofil are displayed.
''' </item>
''' </list>
''' <example> A user can see the name of the membes for a characteristic. This applies to members for which he has the authorisation and for those which he does not have the authorisation for. If he applied. If for example he wants to display the members 25 to 41 are displayable for him, even if the user see all members (25 to 41) on the screen, only the readable member (25, 29 to 32 and 37 to 41) will be displayed.
''' </example>
''' In queries which are not restricted neither outside nor inside the authorisation no effect will occur.
''' </para>
''' <para>Be aware that the server changes the value of the characteristic restriction if the total values should be displayed. 
''' An operator change for "All Values" to "All Values except Totals" or from "Total only" to "All Values" causes the server to change the value from "Sum" to "*".</para>
''' </replaceable>
Public Class BExCharacteristicRestriction


    ''' <summary>
    ''' Every setter except Value calls SetChanged on this object, so it must not be Nothing before
    ''' Operator, ValueExt or Iobjnm are set.
    ''' </summary>
    Friend Sub New(ByVal iException As BExException)
        pException = iException
    End Sub

#Region "Private Members"
    Private pValue As String

    Private pValueTxtLg As String
    Private pValueExt As String
    Private pOperator As BExChaRestrictionOperator
    Private pIobjnm As String
    Private pException As BExException

#End Region

#Region "Properties"
    Public Property Value() As String
        Get
            Return pValue
        End Get
        Set(ByVal iValue As String)
            ' Unlike the other setters, this one does not mark the exception as changed.
            pValue = iValue
        End Set
    End Property

    Public Property [Operator]() As BExChaRestrictionOperator
        Get
            Return pOperator
        End Get
        Set(ByVal Value As BExChaRestrictionOperator)
            pOperator = Value
            pException.SetChanged()
        End Set
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pValueTxtLg
        End Get
    End Property

    Public Property ValueExt() As String
        Get
            Return pValueExt
        End Get
        Set(ByVal Value As String)
            pValueExt = Value
            pException.SetChanged()
        End Set
    End Property

    Public Property Iobjnm() As String
        Get
            Return pIobjnm
        End Get
        Set(ByVal Value As String)
            pIobjnm = Value
            pException.SetChanged()
        End Set
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Fields are written directly rather than through the setters, so loading a restriction from
    ''' server data does not flag the exception as changed.
    ''' </summary>
    Public Sub CreateFromDeSer(ByRef iFacRow As BExDeSer_Fac)
        pIobjnm = iFacRow.IOBJNM
        ' A code not listed in SetChaOperator returns the enum default, so it loads as EveryThing.
        pOperator = SetChaOperator(iFacRow.OPT)
        pValueExt = iFacRow.LOWEXT
    End Sub

    ''' <summary>
    ''' Maps the server's two-letter operator code to the enum. Any other code falls through and
    ''' yields 0.
    ''' </summary>
    Private Function SetChaOperator(ByVal iOperator As String) As BExChaRestrictionOperator
        'Der Char-Operator wird in das XmlDesrialisierungsobjekt übertragen.

        Select Case iOperator
            Case "AL"
                Return BExChaRestrictionOperator.EveryThing
            Case "AG"
                Return BExChaRestrictionOperator.TotalsOnly
            Case "NA"
                Return BExChaRestrictionOperator.EverythingExceptTotals
            Case "EQ"
                Return BExChaRestrictionOperator.FixedValue
            Case "HL"
                Return BExChaRestrictionOperator.Level
        End Select
    End Function

#End Region

#Region "Public Enums"
    ''' <summary>
    ''' Values run from 0 to 4 in declaration order, so EveryThing is also the value of an unset
    ''' operator.
    ''' </summary>
    Public Enum BExChaRestrictionOperator
        ''' <summary>
        ''' Representative of all values (*).
        ''' </summary>
        EveryThing

        ''' <summary>
        ''' Can only be used if the member is of the type of structure and the total of the structure. It represents all values in the structure. Total of the structure. (MRVALGR_0CALYEAR_KYF)
        ''' </summary>
        TotalsOnly

        ''' <summary>
        ''' Total of the structure. Like everything only that the total of the structure is not included.
        ''' </summary>
        EverythingExceptTotals
        ''' <summary>
        ''' This value can only be used if one single member has been selected.
        ''' </summary>
        FixedValue

        ''' <summary>
        ''' This value represents all the members of the characteristic. The levels can assume values from 0 to 7. For more detailed information see  value = [ALN:H04]*.
        ''' </summary>
        Level
    End Enum
#End Region

End Class
