' Builds a vmix engine whose children are five-channel submixers keyed "1" up to the requested
' count. It seeds updates by handing the same target to each child submixer in turn, and the
' instance SeedUpdates only forwards to the shared overload.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic

Namespace Lwcp.Templates.Generic.Engine.Vmix
    Public Class Vmixer : Inherits DataRoot.Specific.ENGINE.VMIX : Implements ILwcpTemplate

#Region "Constructor"
        Sub New(submixerCount As Integer)
            ' A count of zero or less runs no iterations and leaves no submixers.
            For x As Integer = 1 To submixerCount
                ObjectChildren.TryAdd(New Submixer5Channel(x.ToString), Nothing)
            Next
        End Sub
#End Region

#Region "Methods"
        Shared Sub SeedUpdates(ByRef target As ILwcpRoot, mixer As Vmixer)
            For Each submixer As ISubmixer In mixer.ObjectChildren
                submixer.SeedUpdates(target)
            Next
        End Sub

        Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
            SeedUpdates(target, Me)
        End Sub
#End Region
    End Class
End Namespace
