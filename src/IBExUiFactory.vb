''' <summary>
''' This interface is implemented by the wrapper
''' and used by the BExDataProvider to create
''' the user interface screens.
''' </summary>
Public Interface IBExUiFactory
    ''' <summary>
    ''' This method creates the IBExMessagePopup.
    ''' </summary>
    ''' <remarks>
    ''' IBExMessagePopup, BExMessagePopup </remarks>
    Function CreateMessagePopup(ByVal iMessages As BExMessages) As IBExMessagePopup

End Interface
