' Template that does not derive from the engine: seeding sends the ELEMENT AppControl seeds first
' and then lets each module in Modules seed the target in list order.
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic.Element.Modules
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.Templates.Specific
    Public Class Qor : Implements ILwcpTemplate

        Protected WithEvents cm_Modules As New SapObjectList(Of IElementModule)

        ReadOnly Property Modules As SapObjectList(Of IElementModule)
            Get
                Return cm_Modules
            End Get
        End Property

        ''' <summary>
        ''' Only modules already in Modules when this runs are seeded; an empty list sends just the
        ''' AppControl seeds.
        ''' </summary>
        Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
            Dim ElementSeeds As New DataRoot.Specific.ELEMENT.AppControl

            For Each seed As String In ElementSeeds.GetSeeds
                target.SeedUpdate(seed)
            Next

            For Each Node As IElementModule In Modules
                Node.SeedUpdates(target)
            Next
        End Sub

    End Class
End Namespace
