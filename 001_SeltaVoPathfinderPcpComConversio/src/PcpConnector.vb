Imports System.Runtime.InteropServices

''' <summary>
''' Event sink interface for COM hosts, dispatch only. Hosts bind to it by this GUID and by member
''' name.
''' </summary>
<Guid("A236C9EE-9CD3-4890-B636-3EF79A1E470F")>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IPcpConnectorEvents
    Sub ConnectedChanged(connected As Boolean)
    Sub HuntSwitched(ip As String, name As String)
    Sub MessageToClient(message As String)
    Sub DebugMessage(message As String)
End Interface

''' <summary>
''' Dual interface. Early-bound COM clients depend on the GUID and the order of its members.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<ComVisible(True)>
<Guid("ADF7BEB4-9EB5-4B58-91A0-7463F0E368D3")>
Public Interface IPcpConnectorMethods
    Sub AddServerToHunt(serverIp As String)
    Sub RemoveServerFromHunt(serverIp As String)
    Sub ClearServerHuntList()
    Sub StartHunting(username As String, password As String)
    Sub StopHunting()

    Sub SendPcpMessageToCore(message As String)

    Sub ShutDown()

    Sub StartConnect(ip As String, username As String, password As String)
    Sub Disconnect()

    Sub ForceNextHunt()
End Interface
