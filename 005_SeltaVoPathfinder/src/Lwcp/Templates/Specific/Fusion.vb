' Engine template that adds a module list to the generic Engine and seeds a target in a fixed
' order: FUSION supv seeds, FUSION AppControl seeds, the inherited vmix and vmode engines, then
' each module. The overriding instance SeedUpdates forwards to the shared overload with itself, so
' modules already in Modules at call time are included.
Imports SeltaVo.Pathfinder.Lwcp.Templates.Generic.Element.Modules
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.Templates.Specific
    Public Class Fusion : Inherits Generic.Engine.Engine
        Protected cm_Modules As New SapObjectList(Of IElementModule)

        Public ReadOnly Property Modules As SapObjectList(Of IElementModule)
            Get
                Return cm_Modules
            End Get
        End Property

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
            SeedUpdates(target, Me)
        End Sub

        ''' <summary>
        ''' The supv and AppControl roots are created fresh on each call, so their seeds do not
        ''' depend on this engine's state.
        ''' </summary>
        Overloads Shared Sub SeedUpdates(ByRef target As ILwcpRoot, fusionEngine As Fusion)
            Dim supv As New DataRoot.Specific.FUSION.supv
            Dim engineSupv As New DataRoot.Specific.FUSION.AppControl

            For Each seed In supv.GetSeeds
                target.SeedUpdate(seed)
            Next

            For Each seed In engineSupv.GetSeeds
                target.SeedUpdate(seed)
            Next

            fusionEngine.EngineVmix.SeedUpdates(target)
            fusionEngine.EngineVmode.SeedUpdates(target)

            For Each Node As IElementModule In fusionEngine.Modules
                Node.SeedUpdates(target)
            Next
        End Sub
#End Region
    End Class
End Namespace
