' Button-panel template on ButtonModUser17 whose constructor passes the module id and False to the
' base. Seeding sends the Rcp17Ss supv seeds and then runs the shared ModUserBase seeding for the
' same panel.
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic.ButtonPanel

Namespace Lwcp.Templates.Specific
    Public Class Rcp17Ss : Inherits ButtonModUser17

#Region "Constructors"
        Sub New(moduleId As String)
            MyBase.New(moduleId, False)
        End Sub
#End Region

#Region "Methods"
        Overrides Sub SeedUpdates(ByRef target As ILwcpRoot)
            SeedUpdates(target, Me)
        End Sub

        Overloads Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ButtonAccess As Rcp17Ss)
            Dim supv As DataRoot.Generic.supv = New DataRoot.Specific.Rcp17Ss.supv

            For Each seed As String In supv.GetSeeds
                target.SeedUpdate(seed)
            Next

            ' Runs after the panel-specific supv seeds, so those reach the target first.
            ModUserBase.SeedUpdates(target, ButtonAccess)
        End Sub
#End Region

    End Class

End Namespace
