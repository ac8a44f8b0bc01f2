' Declares what a connected PCP client offers. It has an Id and raises events when a PCP command
' arrives and when the connection drops. It sends outgoing PcpCommand objects. It keeps, per
' client, the router ids and user panel names marked open, which callers add, remove and query.
Imports SeltaVo.Pathfinder.PCPConversion.Command
Imports SeltaVo.Pathfinder.PCPConversion.Events
Imports SeltaVo.Pathfinder.Security.Clients
Namespace Clients
    Public Interface IPcpClient

        ReadOnly Property Id() As String

        Event Disconnected As EventHandler(Of DisconnectedEventArgs)
        Event ReceivedPcpCommand As EventHandler(Of ReceivedPcpMessageEventArgs)

        Sub SendPcpCommand(ByVal command As PcpCommand)

        Sub AddOpenRouter(ByVal routerId As Integer)
        Sub RemoveOpenRouter(ByVal routerId As Integer)

#Region "User Panels"

        Sub AddOpenUserPanel(ByVal panelName As String)
        Sub RemoveUserPanel(ByVal panelName As String)
        Function PanelIsOpen(ByVal panelName As String) As Boolean

#End Region

        Function IsRouterOpen(ByVal routerId As Integer) As Boolean

        Function GetAllOpenRouterIds() As IList(Of Integer)
    End Interface




End Namespace
