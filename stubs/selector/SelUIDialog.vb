' Stand-in for the outside value-help selector dialog: a plain Windows Forms dialog that lists
' the values of a characteristic and returns the picked ones in Selections.
Imports com.sap.bi.et.selector.api

Namespace com.sap.bi.et.selector.BExSelectorDialog

    Public Class SelUIDialog

        Public Shared Property IsNonExisitngMasterDataValuesSupported As Boolean

        Public Property SelectorContext As ISelContext

        Public Property Selections As ISelFullSelectedValues

        ''' <summary>
        ''' Shows the dialog; True when the user confirmed it.
        ''' </summary>
        Public Function ShowSelector() As Boolean
            Throw New NotImplementedException("The value-help dialog is not written yet.")
        End Function
    End Class

End Namespace
