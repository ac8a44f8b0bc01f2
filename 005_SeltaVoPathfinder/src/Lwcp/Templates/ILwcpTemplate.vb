' target is ByRef, so an implementation may replace the caller's root reference as well as seed
' it.
Namespace Lwcp.Templates
    Public Interface ILwcpTemplate

        Sub SeedUpdates(ByRef target As ILwcpRoot)
    End Interface
End Namespace
