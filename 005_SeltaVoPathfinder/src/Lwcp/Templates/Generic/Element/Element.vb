Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.Templates.Generic.Element
''' <summary>
''' By default holds only a monitor module; any further modules are added through Modules.
''' </summary>
Public Class Element
    Implements ILwcpTemplate

    Protected WithEvents cm_Modules As SapObjectList(Of Modules.IElementModule) = New SapObjectList(Of Templates.Generic.Element.Modules.IElementModule)

    Public ReadOnly Property Modules As SapObjectList(Of Modules.IElementModule)
        Get
            Return cm_Modules
        End Get
    End Property

    Public Sub New()
        ' The monitor gets an empty module id, and its ElementModuleId stays 0.
        cm_Modules.TryAdd(New Modules.MonitorModule(String.Empty))
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SeedUpdates(ByRef target As ILwcpRoot) Implements ILwcpTemplate.SeedUpdates
        SeedUpdates(target, Me)
    End Sub

    ''' <summary>
    ''' Returns a List of seeds to put into the list of updates needed for a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SeedUpdates(ByRef target As ILwcpRoot, ByVal element As Element)
        ' Fresh supv and AppControl objects are built on every call, so their seeds never depend
        ' on this element's state.
        Dim supv As DataRoot.Specific.ELEMENT.supv = New DataRoot.Specific.ELEMENT.supv
        Dim AppControl As DataRoot.Specific.ELEMENT.AppControl = New DataRoot.Specific.ELEMENT.AppControl

        ' Seed order is supv, then AppControl, then each module in list order.
        For Each seed As String In supv.GetSeeds()
            target.SeedUpdate(seed)
        Next
        For Each seed As String In AppControl.GetSeeds()
            target.SeedUpdate(seed)
        Next

        For Each module_ As Modules.IElementModule In element.Modules
            module_.SeedUpdates(target)
        Next
    End Sub


End Class
End Namespace
