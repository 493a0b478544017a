''' <summary>
''' IBExMessagePopup, BExMessagePopup
''' This interface is implemented by the wrapper
''' and passed to the BExDataProvider.
''' The BExDataProvider uses the implementation of the
''' wrapper to display a message popup.
''' </summary>
Public Interface IBExMessagePopup
    Sub ShowDialog()
    ReadOnly Property Visible() As Boolean
    ''' <summary>
    ''' Unlike Visible, DisplayAutomatically is writable, so callers can still change it after the
    ''' popup is created.
    ''' </summary>
    Property DisplayAutomatically() As Boolean
    Sub Close()
End Interface
