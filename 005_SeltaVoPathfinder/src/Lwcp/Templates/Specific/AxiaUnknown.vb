' Seeding template that sends only the seed strings of a newly created generic supv data root; no
' state of the passed instance is read.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic

Namespace Lwcp.Templates.Specific
    Public Class AxiaUnknown : Implements ILwcpTemplate
        Shared Sub SeedUpdates(ByRef target As ILwcpRoot, unknown As AxiaUnknown)
            Dim supv As New DataRoot.Generic.supv

            For Each seed As String In supv.GetSeeds
                target.SeedUpdate(seed)
            Next
        End Sub

        Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
            SeedUpdates(target, Me)
        End Sub
    End Class
End Namespace
