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

''' <summary>
''' The class COM hosts create by its ProgId. It hunts over its list of core servers and, on each
''' connection made, puts a PCP emulator on that connection, with the host as the emulator's PCP
''' client: SendPcpMessageToCore takes PCP text in, MessageToClient gives the emulator's replies.
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComSourceInterfaces(GetType(IPcpConnectorEvents))>
<Guid("5447B4F2-2B19-457E-AE93-C0A55241DF10")>
<ProgId("SeltaVo.PcpConnector")>
Public Class PcpConnector
    Implements IPcpConnectorMethods

    Public Event ConnectedChanged As ConnectedChangedDelegate
    Public Event HuntSwitched As HuntSwitchedDelegate
    Public Event MessageToClient As MessageToClientDelegate
    Public Event DebugMessage As DebugMessageDelegate

    Private WithEvents m_Manager As New ServerConnectionManager()
    Private WithEvents m_Emulator As PCPConversion.PathfinderClassicEmulator
    Private WithEvents m_Client As PcpClientCom
    Private m_UserName As String = String.Empty

    Public Sub AddServerToHunt(serverIp As String) Implements IPcpConnectorMethods.AddServerToHunt
        m_Manager.AddServer(serverIp)
    End Sub

    Public Sub RemoveServerFromHunt(serverIp As String) Implements IPcpConnectorMethods.RemoveServerFromHunt
        m_Manager.RemoveServer(serverIp)
    End Sub

    Public Sub ClearServerHuntList() Implements IPcpConnectorMethods.ClearServerHuntList
        m_Manager.ClearServerHuntList()
    End Sub

    Public Sub StartHunting(username As String, password As String) Implements IPcpConnectorMethods.StartHunting
        m_UserName = username
        m_Manager.StartHunting(username, password)
    End Sub

    Public Sub StopHunting() Implements IPcpConnectorMethods.StopHunting
        m_Manager.StopHunting()
    End Sub

    Public Sub SendPcpMessageToCore(message As String) Implements IPcpConnectorMethods.SendPcpMessageToCore
        Dim client As PcpClientCom = m_Client
        If client IsNot Nothing Then client.ReceiveText(message)
    End Sub

    Public Sub ShutDown() Implements IPcpConnectorMethods.ShutDown
        m_Manager.Dispose()
        DropEmulator()
    End Sub

    Public Sub StartConnect(ip As String, username As String, password As String) Implements IPcpConnectorMethods.StartConnect
        m_UserName = username
        m_Manager.StartConnect(ip, username, password)
    End Sub

    Public Sub Disconnect() Implements IPcpConnectorMethods.Disconnect
        m_Manager.Disconnect()
    End Sub

    Public Sub ForceNextHunt() Implements IPcpConnectorMethods.ForceNextHunt
        m_Manager.HandleFailure(True)
    End Sub

    ''' <summary>
    ''' The emulator's home is set only in its constructor, so each connection gets its own emulator
    ''' and PCP client. This runs before the connection starts reading, so the emulator sees the
    ''' reply to the manager's login.
    ''' </summary>
    Private Sub m_Manager_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles m_Manager.ConnectedChanged
        DropEmulator()
        If e.Connected Then
            Dim client As New PcpClientCom()
            m_Client = client
            m_Emulator = New PCPConversion.PathfinderClassicEmulator(TryCast(e.Client, Sap2.ISapClient))
            m_Emulator.AddClient(client)
        End If
        RaiseEvent ConnectedChanged(e.Connected)
    End Sub

    Private Sub DropEmulator()
        Dim emulator = m_Emulator
        m_Emulator = Nothing
        m_Client = Nothing
        If emulator IsNot Nothing Then emulator.Dispose()
    End Sub

    ''' <summary>
    ''' After the login the emulator asks for the user's security, syncs, and asks whether the
    ''' server is ready for clients; a refused login moves the hunt to the next server.
    ''' </summary>
    Private Sub m_Emulator_LoginAcceptedChanged(sender As Object, e As PCPConversion.LoginAcceptedEventArgs) Handles m_Emulator.LoginAcceptedChanged
        Dim emulator = TryCast(sender, PCPConversion.PathfinderClassicEmulator)
        If e.Accepted AndAlso emulator IsNot Nothing Then
            emulator.RequestUserSecurity(If(m_UserName = String.Empty, "NoAccess", m_UserName))
            emulator.StartSync()
            emulator.SyncReadyForClientsState()
        ElseIf Not e.Accepted Then
            m_Manager.HandleFailure()
        End If
    End Sub

    Private Sub m_Emulator_ReadyStateChanged(sender As Object, e As Sap2.ReadyStateChangedEventArgs) Handles m_Emulator.ReadyStateChanged
        If e.ReadyState Then m_Manager.SyncSucceeded()
    End Sub

    ''' <summary>
    ''' A server that is not ready for clients is a failed sync: the hunt moves on.
    ''' </summary>
    Private Sub m_Emulator_ReadyForClientsChanged(sender As Object, e As PCPConversion.ReadyForClientsEventArgs) Handles m_Emulator.ReadyForClientsChanged
        If Not e.ReadyForClientsState Then m_Manager.HandleFailure()
    End Sub

    Private Sub m_Emulator_NeedRaiseDebugMessage(sender As Object, e As PCPConversion.DebugMessageEventArgs) Handles m_Emulator.NeedRaiseDebugMessage
        RaiseEvent DebugMessage(e.Message)
    End Sub

    Private Sub m_Manager_NeedRaiseDebugMessage(sender As Object, e As PCPConversion.DebugMessageEventArgs) Handles m_Manager.NeedRaiseDebugMessage
        RaiseEvent DebugMessage(e.Message)
    End Sub

    Private Sub m_Manager_HuntSwitched(sender As Object, e As HuntSwitchedEventArgs) Handles m_Manager.HuntSwitched
        RaiseEvent HuntSwitched(e.Ip, e.Name)
    End Sub

    Private Sub m_Client_SendPcpMessageText(sender As Object, e As PCPConversion.SendPcpMessageTextEventArgs) Handles m_Client.SendPcpMessageText
        RaiseEvent MessageToClient(e.PcpMessageText)
    End Sub
End Class
