Imports SeltaVo.Pathfinder.Lwcp.DataRoot
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel

Namespace Lwcp.Templates.Generic.ButtonPanel
''' <summary>
''' Builds a MOD_USER holding numbered buttons and an optional display, and seeds their updates
''' under the module's Id.
''' </summary>
Public MustInherit Class ModUserBase
    Implements IModUserTemplate

    Protected m_UserMod As MOD_USER
    ''' <summary>
    ''' Returns a reference to the UserModule the updates were generated for.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModUser() As MOD_USER Implements IModUserTemplate.ModUser
        Get
            Return m_UserMod
        End Get
        Set(value As MOD_USER)
            m_UserMod = value
        End Set
    End Property

    Public Sub New(ByVal moduleId As String, ByVal buttonCount As Integer, ByVal addDisplay As Boolean)
        '  Setup the initial ButtonAccess
        m_UserMod = New MOD_USER(moduleId)
        ' Button ids run from 1 to buttonCount. A count of 0 or less adds no buttons.
        For buttonId As Integer = 1 To buttonCount
            '  Click/Down/Up IF only
            m_UserMod.ObjectChildren.TryAdd(New BUT(buttonId.ToString), Nothing)
        Next

        If addDisplay Then
            '  Now add a DISP object
            m_UserMod.ObjectChildren.TryAdd(New DISP, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SeedUpdates(ByRef target As ILwcpRoot) Implements IModUserTemplate.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal ButtonAccess As IModUserTemplate)
        Dim Button As BUT
        Dim DISP As DISP
        ' Seeds are emitted in ObjectChildren enumeration order.
        For Each child As ILwcpObject In ButtonAccess.ModUser.ObjectChildren
            ' An exact type match is used, so subclasses of BUT or DISP and any other children are
            ' skipped.
            If child.GetType Is GetType(BUT) Then
                Button = child
                ' Every button and display seed is keyed by the owning module's Id.
                For Each seed As String In Button.GetSeeds(ButtonAccess.ModUser.Id)
                    target.SeedUpdate(seed)
                Next
            ElseIf child.GetType Is GetType(DISP) Then
                DISP = child
                For Each seed As String In DISP.GetSeeds(ButtonAccess.ModUser.Id)
                    target.SeedUpdate(seed)
                Next
            End If
        Next
    End Sub
End Class
End Namespace
