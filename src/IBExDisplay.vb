''' <summary>
''' Lets a display implementation present the given variables container and report a Boolean
''' outcome.
''' </summary>
Public Interface IBExDisplay
    Function ShowVariableScreen(ByVal iVariableContainer As variables.BExVariables) As Boolean
End Interface
