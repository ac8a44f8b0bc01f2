Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.PCPConversion.Routers
Imports SeltaVo.Pathfinder.PCPConversion.Scenes
Imports SeltaVo.Pathfinder.PCPConversion.UserPanels

''' <summary>
''' The routers, scenes and user panels the emulator has synced, and the PCP replies built from
''' them.
''' </summary>
Public Class PfsDataRoot

    Public ReadOnly Property Routers As New ConcurrentDictionary(Of Integer, IRouter)
    Public ReadOnly Property Scenes As New ConcurrentDictionary(Of String, Scene)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Panels As New ConcurrentDictionary(Of String, IUserPanel)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The routing devices, by their part of the object path ("AxiaRoutingAudioDevice#1").
    ''' </summary>
    Public ReadOnly Property Devices As New ConcurrentDictionary(Of String, SapDevices.IPcpSapDevice)(StringComparer.OrdinalIgnoreCase)

    Public Function GetRouter(routerId As Integer) As IRouter
        Dim router As IRouter = Nothing
        Routers.TryGetValue(routerId, router)
        Return router
    End Function

    Public Function Get_hdrSToC_PatchNames(routerId As Integer) As PcpCommand
        Dim router As IRouter = GetRouter(routerId)
        Return If(router Is Nothing, Nothing, router.Get_hdrSToC_PatchNames())
    End Function

    Public Function Get_hdrSToC_PatchStats(routerId As Integer) As PcpCommand
        Dim router As IRouter = GetRouter(routerId)
        Return If(router Is Nothing, Nothing, router.Get_hdrSToC_PatchStats())
    End Function

    ''' <summary>
    ''' The names of the scenes that route on the router, joined by the item separator.
    ''' </summary>
    Public Function Get_hdrSToC_SceneChangeList(routerId As Integer) As PcpCommand
        Dim names = From s As Scene In Scenes.Values Where s.GetRouterId = routerId Select s.SceneName Order By SceneName
        Return New PcpCommand(PcpServerToClientCommands.hdrSToC_SceneChangeList, routerId, 0, 0, String.Join(PcpCommand.sm_End255, names))
    End Function

    ''' <summary>
    ''' One PanelProperty command per property, data "panel␟property␟value"; with includeControls
    ''' also one per control property, data "panel␟control␟property␟value".
    ''' </summary>
    Public Function GetCurrentPanelPropertyPcpMessages(panelName As String, includeControls As Boolean) As IList(Of PcpCommand)
        Dim result As New List(Of PcpCommand)
        Dim panel As IUserPanel = Nothing
        If Panels.TryGetValue(panelName, panel) Then
            For Each p As UserPanelProperty In panel.Properties
                result.Add(New PcpCommand(PcpServerToClientCommands.hdrSToC_PanelProperty, String.Join(PcpCommand.sm_End255, panel.Name, p.Name, p.Value)))
            Next
            If includeControls Then
                For Each c As Controls.IUserControl In panel.GetAllControls
                    For Each p As UserPanelProperty In c.Properties
                        result.Add(New PcpCommand(PcpServerToClientCommands.hdrSToC_PanelProperty, String.Join(PcpCommand.sm_End255, panel.Name, c.Name, p.Name, p.Value)))
                    Next
                Next
            End If
        End If
        Return result
    End Function

End Class
