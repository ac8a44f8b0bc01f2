Namespace Lwcp.Templates.Generic.Engine.Vmix
    ''' <summary>
    ''' A submixer of a Vmixer template, which seeds the updates of its inputs.
    ''' </summary>
    Public Interface ISubmixer
        Sub SeedUpdates(ByRef target As ILwcpRoot)
    End Interface
End Namespace
