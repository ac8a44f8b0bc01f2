Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Specific
Namespace Lwcp.Templates.Generic.Engine.Vmix
''' <summary>
''' A submixer with five inputs, with ids 1 to 5.
''' </summary>
Public Class Submixer5Channel
    Inherits DataRoot.Specific.ENGINE.[SUB]
    Implements ISubmixer

    Public Sub New(ByVal identifier As String)
        MyBase.New(identifier)
        For intputId As Integer = 1 To 5
            Me.ObjectChildren.TryAdd(New DataRoot.Specific.ENGINE.[IN](intputId.ToString))
        Next
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ISubmixer.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal submixer As Submixer5Channel)
        ' Seeds are keyed by "VMIX" instead of the submixer's own identifier.
        For Each seed As String In submixer.GetSeeds("VMIX")
            target.SeedUpdate(seed)
        Next
    End Sub
End Class
End Namespace
