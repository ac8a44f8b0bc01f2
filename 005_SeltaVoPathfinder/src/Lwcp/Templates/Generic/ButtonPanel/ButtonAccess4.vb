Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel

Namespace Lwcp.Templates.Generic.ButtonPanel
''' <summary>
''' Always holds exactly four buttons, with ids 1 to 4, and no display.
''' </summary>
Public Class ButtonAccess4
    Implements ILwcpTemplate

    Private m_Access As MOD_ACCESS

    Public Sub New(ByVal moduleId As String)
        '  Setup the initial ButtonAccess
        m_Access = New MOD_ACCESS(moduleId)
        For buttonId As Integer = 1 To 4
            '  Click/Down/Up IF only
            m_Access.ObjectChildren.TryAdd(New BUT(buttonId.ToString), Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal ButtonAccess As ButtonAccess4)
        ' Each child is converted to BUT. This holds only because the constructor adds nothing
        ' else; any other child type would throw InvalidCastException.
        For Each Button As BUT In ButtonAccess.m_Access.ObjectChildren

            ' Seeds are keyed by the access module's Id.
            For Each seed As String In Button.GetSeeds(ButtonAccess.m_Access.Id)
                target.SeedUpdate(seed)
            Next

        Next
    End Sub
End Class
End Namespace
