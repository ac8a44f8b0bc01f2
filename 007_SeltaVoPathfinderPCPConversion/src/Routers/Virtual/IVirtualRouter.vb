' Extends IRouter with a builder for the full patchbay info command and a call that clears all of
' the router's I/O.
Namespace Routers.Virtual
    Public Interface IVirtualRouter
        Inherits IRouter

        Function Get_hdrSToC_FullPBayInfo() As PcpCommand
        Sub ClearAllIos()
    End Interface
End Namespace
