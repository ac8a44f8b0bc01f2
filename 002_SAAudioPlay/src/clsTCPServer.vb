' Runs a TCP server as one kind of port: a background thread opens a listener on the port number
' from the port settings, accepts clients and wraps each in a clsTCPConnector with a generated
' Long ID held in a shared collection. Each connector reports received text through
' ClientReceivedData and its closing through ClientClosed, so data and disconnects reach the base
' class tagged with the client ID. PortOpen and PortInfoChanged start or stop the server. CloseAll
' must stop the listener before joining its thread, and Listen only starts a thread while no
' listener exists.
Imports System.Threading
Imports System.Net.Sockets

Class clsTCPServer
    Inherits clsGenericPort
    Implements IDisposable

    Private WinsockListen As TcpListener
    Private threadListener As System.Threading.Thread
    Private collClients As Collection
    Private SendLock As ReaderWriterLock = New ReaderWriterLock
    Private intConnections As Integer

    Friend Event ClientConnected(ByVal lngSubID As Long)
    Friend Event ClientDisconnected(ByVal lngSubID As Long)

    Friend Overrides ReadOnly Property PortState() As String
        Get
            If Not WinsockListen Is Nothing Then
                ' For example, with three connectors in the collection this reads "TCPServer
                ' Listening - 3 Clients Connected" followed by a tab and the settings.
                PortState = "TCPServer Listening" & " - " & collClients.Count & " Clients Connected" & vbTab & PortInfo.PortSettings
            Else
                PortState = "TCPServer Not Connected" & vbTab & PortInfo.PortSettings
            End If
        End Get
    End Property

    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Dim booOpen As Boolean
        Try
            If Not WinsockListen Is Nothing Then
                booOpen = True
            End If
            ' The server restarts only when the settings text changed, and it reopens only if it
            ' was listening before, so a closed port stays closed.
            If PortInfo.PortSettings <> OldInfo.PortSettings Then
                CloseAll()
                If booOpen Then
                    Listen()
                End If
            End If
            TripPortStateChanged(PortState, PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server PortInfo Changed Error - " & Err.Description)
        End Try
    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            If WinsockListen Is Nothing Then
                PortOpen = False
            Else
                PortOpen = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Try
                If WinsockListen Is Nothing Then
                    If Value Then
                        Listen()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                    End If
                Else
                    If Not Value Then
                        CloseAll()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("TCP Server Set PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Private Sub Listen()
        Try
            If WinsockListen Is Nothing Then
                collClients = New Collection
                ' The listener itself is created on the new thread, so WinsockListen can still be
                ' Nothing for a moment after Listen returns.
                threadListener = New System.Threading.Thread(AddressOf ListenerThreadEntry)
                threadListener.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub ListenerThreadEntry()
        Try
            ' CInt throws for a setting that is not a number, which ends the thread through the
            ' outer Catch. A setting of "0" listens on 8000, and "5001" listens on 5001.
            If CInt(PortInfo.PortSettings) < 1 Then
                WinsockListen = New TcpListener(System.Net.IPAddress.Any, 8000)
            Else
                WinsockListen = New TcpListener(System.Net.IPAddress.Any, CInt(PortInfo.PortSettings))
            End If
            WinsockListen.Start()

            ' This loop ends only when AcceptTcpClient throws, which happens when CloseAll stops
            ' the listener. The Catch then lets the thread exit quietly, as it does when the port
            ' setting is no number or the port cannot be opened.
            While True
                Dim WinsockClient As System.Net.Sockets.TcpClient = WinsockListen.AcceptTcpClient()

                Try
                    Dim client As clsTCPConnector = New clsTCPConnector()
                    client.ReceivedDataCallback = AddressOf ClientReceivedData
                    client.ClosedClientReport = AddressOf ClientClosed
                    client.strEOM = PortInfo.PortEOM
                    ' The client ID is the connect time as 14 digits (24-hour clock) with a running
                    ' connection number appended, so no two clients share an ID. CLng then turns this
                    ' digit string into the Long ID.
                    Dim strID As String = Format(Now, "yyyyMMddHHmmss")
                    ' The counter cycles from 1 to 9999, so 9999 becomes 9999 Mod 9999 + 1 = 1.
                    ' The ID is therefore 15 to 18 digits long, which fits in a Long.
                    intConnections = intConnections Mod 9999 + 1
                    strID = strID & intConnections.ToString
                    client.SocketID = CLng(strID)
                    collClients.Add(client)
                    ' The receive thread starts only now, so the first data is framed, carries the
                    ' ID and can be answered.
                    client.AcceptConnection(WinsockClient)
                    ' Comparing a String with Nothing in VB treats Nothing as an empty string, so
                    ' an empty init string is not sent either.
                    If PortInfo.PortInitData <> Nothing Then
                        client.SendData(PortInfo.PortInitData)
                    End If
                    TripPortStateChanged(PortState, PortInfo.PortID)
                    RaiseEvent ClientConnected(client.SocketID)
                Catch ex As Exception
                    ' One client's failure leaves the listener taking the next.
                End Try
            End While

        Catch e As Exception
            ' A listener that did not open, or was stopped, is no longer reported as listening.
            WinsockListen = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Connectors call this through ClosedClientReport. The collection is 1-based and is walked
    ''' backward, so removing an item does not shift the indexes still to be visited.
    ''' </summary>
    Friend Sub ClientClosed(ByVal client As clsTCPConnector)
        Dim I As Integer

        Try

            If Not collClients Is Nothing Then
                SyncLock collClients
                    For I = collClients.Count To 1 Step -1
                        If collClients.Item(I) Is client Then
                            ' Collection items are Object, so Dispose is bound late on the stored
                            ' connector.
                            collClients.Item(I).Dispose()
                            collClients.Remove(I)
                            RaiseEvent ClientDisconnected(client.SocketID)
                        End If
                    Next
                End SyncLock
            End If

            TripPortStateChanged(PortState, PortInfo.PortID)

        Catch ex As Exception
            Throw New Exception("TCP Server Client Closed Error - " & Err.Description)
        End Try
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Runs the finalization work now and stops the garbage collector from running it a second
        ' time.
        Finalize()
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The order matters. Stopping the listener makes the blocked AcceptTcpClient throw so the
    ''' thread can end. Without that, the Join below would wait forever.
    ''' </summary>
    Private Sub CloseAll()
        Dim I As Integer
        ' Close everything and reset.
        If Not WinsockListen Is Nothing Then
            Try
                WinsockListen.Stop()
                WinsockListen = Nothing
            Catch exp As Exception
            End Try
        End If
        If Not collClients Is Nothing Then
            ' Disposing each connector here does not remove it through ClientClosed, so the
            ' collection is emptied directly.
            SyncLock collClients
                For I = collClients.Count To 1 Step -1
                    collClients.Item(I).Dispose()
                    collClients.Remove(I)
                Next
            End SyncLock
        End If
        If Not threadListener Is Nothing Then
            ' Waits for the listener thread so a following Listen cannot run alongside the old
            ' thread.
            threadListener.Join()
            threadListener = Nothing
        End If

        TripPortStateChanged(PortState, PortInfo.PortID)
    End Sub

    ''' <summary>
    ''' The connector passes its own SocketID, so the base class learns which client sent the text.
    ''' </summary>
    Friend Sub ClientReceivedData(ByVal strData As String, ByVal lngID As Long)
        TripDataReceived(strData, PortInfo.PortID, lngID)
    End Sub

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)

        Try
            ' If the lock cannot be taken within 500 ms this throws, and the error is rethrown as
            ' a SendData error. The Finally block releases the lock only when it is held.
            SendLock.AcquireWriterLock(500)
            Dim objClient As clsTCPConnector

            ' Any ID above zero targets a single client, and an ID with no match sends nothing.
            ' The default -1, or 0, sends to every client.
            If lngSubID > 0 Then
                For Each objClient In collClients
                    If objClient.SocketID = lngSubID Then
                        objClient.SendData(strData)
                        Exit For
                    End If
                Next
            Else
                For Each objClient In collClients
                    objClient.SendData(strData)
                Next
            End If
        Catch ex As Exception
            Throw New Exception("TCP Server SendData Error - " & Err.Description)
        Finally
            If SendLock.IsWriterLockHeld Then SendLock.ReleaseWriterLock()
        End Try

    End Sub

    Friend Function GetClientAddress(ByVal lngID As Long) As String
        Dim objClient As clsTCPConnector
        ' Returned unchanged when no connected client has the given ID.
        GetClientAddress = "0.0.0.0:0"
        For Each objClient In collClients
            If objClient.SocketID = lngID Then
                GetClientAddress = objClient.GetRemoteAddress()
                Exit For
            End If
        Next
    End Function

End Class
