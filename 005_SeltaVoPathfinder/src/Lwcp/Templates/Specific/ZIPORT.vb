' Engine template that changes nothing about the generic Engine: both constructors pass through
' and the SeedUpdates override only calls the base.
Namespace Lwcp.Templates.Specific
    Public Class ZIPORT : Inherits Generic.Engine.Engine

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(vmixSubmixerCount As Integer, vmodeCount As Integer)
            MyBase.New(vmixSubmixerCount, vmodeCount)
        End Sub
#End Region

#Region "Methods"
        Overrides Sub SeedUpdates(ByRef target As ILwcpRoot)
            MyBase.SeedUpdates(target)
        End Sub
#End Region
    End Class

End Namespace
