Namespace Routers.Virtual.IOs
    ''' <summary>
    ''' A virtual router output built on base outputs.
    ''' </summary>
    Public Interface IVirtualDestination
        Inherits IVirtualIo, IDestination
    End Interface
End Namespace
