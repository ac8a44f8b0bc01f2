Namespace Routers.Virtual.IOs
    ''' <summary>
    ''' A virtual router input built on base inputs.
    ''' </summary>
    Public Interface IVirtualSource
        Inherits IVirtualIo, ISource
    End Interface
End Namespace
