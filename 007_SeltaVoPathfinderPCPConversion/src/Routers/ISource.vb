Namespace Routers
    ''' <summary>
    ''' A router input; the counterpart of IDestination.
    ''' </summary>
    Public Interface ISource
        Inherits IIO
    End Interface
End Namespace
