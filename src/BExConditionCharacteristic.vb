''' <replaceable>
''' The conditon characteristic defines the valid characteristics for the condition and the appearance of the condition.
''' </replaceable>
Public Class BExConditionCharacteristic

#Region "Private Members"
    ''' <summary>
    ''' Owner notified by both setters, so it must not be Nothing.
    ''' </summary>
    Private pCondition As BExCondition
    Private pInfoobject As BExConditionInfoObject
    Private pDimension As BExDimension
#End Region

#Region "Public Enums"

    Enum BExConditionInfoObject
        ''' <summary>
        ''' Fixes the characteristic.
        ''' The values of the remaining characteristics on the rows and columns only influence 
        ''' the condition in respect to the actualization status and not concerning the result calculation. 
        ''' The condition has the same effect as a filter for the characteristic.
        ''' </summary>
        Independent

        ''' <summary>
        ''' The results are dependen on the values of the remainin characteristics.
        ''' </summary>
        AlongRows

        ''' <summary>
        ''' The results of the calculations are dependent on the remaining characteristic values.
        ''' </summary>
        AlongColumns

        ''' <summary>
        ''' The character combination restricts the condition to a concrete characteristic.
        ''' A number of characteristic members have the same key but a different text. 
        ''' To avoid this problem you can specify the conditioncharacteristic to the size by the combination group. A size is a subamount is a quantity of characteristic members which posses a common network characteristic.
        ''' </summary>
        CharCombination
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' UpdateToServer turns this into IOBJNM as "", "1ROW", "1COLUMN" or the dimension's InfoObject
    ''' name.
    ''' </summary>
    Property InfoObject() As BExConditionInfoObject
        Get
            Return pInfoobject
        End Get
        Set(ByVal Value As BExConditionInfoObject)
            pInfoobject = Value
            pCondition.SetChanged()
        End Set
    End Property

    ''' <summary>
    ''' Read by UpdateToServer only when InfoObject is CharCombination.
    ''' </summary>
    Property Dimension() As BExDimension
        Get
            Return pDimension
        End Get
        Set(ByVal Value As BExDimension)
            pDimension = Value
            pCondition.SetChanged()
        End Set
    End Property
#End Region

#Region "Constructors"
    Friend Sub New(ByVal iCondition As BExCondition)
        pCondition = iCondition
    End Sub
#End Region


End Class
