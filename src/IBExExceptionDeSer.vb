''' <summary>
''' this interface has to be used by the ConnectorManager
''' 
''' </summary>
Public Interface IBExExceptionDeSer
    ''' <summary>
    ''' Both properties are read-only here, so callers through this interface can read the request
    ''' and factors but not replace them.
    ''' </summary>
    ReadOnly Property Request() As BExRequest
    ReadOnly Property Factors() As BExFactors

    ''' <summary>
    ''' Sets the change flag of the parent BExDataProvider manage to true
    ''' </summary>
    ''' <remarks>1. To avoid possible crashes while a quick shut down, if in the meanwhile 2 or more BExDataProviders were instantiated.</remarks>
    Sub SetChanged()
End Interface
