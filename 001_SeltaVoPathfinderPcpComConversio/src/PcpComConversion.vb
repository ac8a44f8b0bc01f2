' Keeps one SAP connection to a core server chosen from a hunt list of IP addresses, and defines
' the delegates that PcpConnector raises to COM hosts. StartHunting stores the credentials and
' calls NextHunt, which drops the current client, picks the next address and calls StartConnect.
' Once the client reports connected, the manager sends a login. SyncSucceeded then starts a ping
' and a response watchdog, and refusal, timeout, loss or watchdog expiry lead back into NextHunt.
' A ReaderWriterLockSlim guards the client and most of the hunt flags, which timer threads and
' client event threads share.
Imports SeltaVo.Pathfinder.Lwcp
Imports System.Net
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Timers
Imports SeltaVo.Core.Extensions
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp.Constants
Imports SeltaVo.Pathfinder.PCPConversion
Imports System.Runtime.InteropServices

''' <summary>
''' The delegates pass plain values rather than sender and argument pairs, matching the signatures
''' of the COM event interface.
''' </summary>
Public Delegate Sub ConnectedChangedDelegate(connected As Boolean)
Public Delegate Sub DebugMessageDelegate(message As String)
Public Delegate Sub HuntSwitchedDelegate(ip As String, name As String)
Public Delegate Sub MessageToClientDelegate(message As String)

Public Class UtilityMethods
    ''' <summary>
    ''' Reads the local time with its offset and formats it with the ToSapDateTimeString extension.
    ''' </summary>
    Public Function GetFormattedNow() As String
        Dim lDateTimeOffset = DateTimeOffset.Now

        Return lDateTimeOffset.ToSapDateTimeString()
    End Function
End Class

''' <summary>
''' Owns the current SapClient and the hunt state; PcpConnector drives it and reacts to its events.
''' </summary>
Friend Class ServerConnectionManager
    Implements IDisposable

    ''' <summary>
    ''' A read lock guards getters and a write lock guards changes. With Timeout.Infinite each
    ''' TryEnter call waits until it holds the lock, so the guarded branches run unless the call
    ''' throws.
    ''' </summary>
    Private m_ThreadLocker As ReaderWriterLockSlim = New ReaderWriterLockSlim()

    ''' <summary>
    ''' Because of WithEvents, assigning a new client moves the handlers below onto it, and clearing
    ''' the field detaches them.
    ''' </summary>
    Private WithEvents m_Connection As SapClient

    ''' <summary>
    ''' Gives a snapshot taken under the read lock; it is Nothing between Disconnect and the next
    ''' StartConnect.
    ''' </summary>
    ReadOnly Property Client As SapClient
        Get
            Dim lRet As SapClient = Nothing
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                lRet = m_Connection
                m_ThreadLocker.ExitReadLock()
            End If
            Return lRet
        End Get
    End Property

    ReadOnly Property Connected As Boolean
        Get
            Dim lRet = False
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                If m_Connection IsNot Nothing Then
                    lRet = m_Connection.Connected
                Else
                    lRet = False
                End If
                m_ThreadLocker.ExitReadLock()
            End If
            Return lRet
        End Get
    End Property

    ''' <summary>
    ''' True from the start of a hunt until SyncSucceeded, StopHunting or an empty hunt list clears
    ''' it.
    ''' </summary>
    Private m_IsHunting As Boolean
    ReadOnly Property IsHunting As Boolean
        Get
            Dim lRet = False
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                lRet = m_IsHunting
                m_ThreadLocker.ExitReadLock()
            End If
            Return lRet
        End Get
    End Property

    Private m_UserName As String
    Private m_Password As String

    ''' <summary>
    ''' Keyed by the text given to AddServer, with the parsed address as the value; the hunt order
    ''' sorts on the parsed address's string form.
    ''' </summary>
    Private cm_ServerHuntList As ConcurrentDictionary(Of String, IPAddress) = _
        New ConcurrentDictionary(Of String, IPAddress)()

    ''' <summary>
    ''' Set once by Dispose; it stops the ConnectedChanged and HuntSwitched events and keeps failure
    ''' handlers from starting another hunt.
    ''' </summary>
    Private m_Disposing As Boolean

    ''' <summary>
    ''' Taken from the host part of the client's remote endpoint URI; empty when there is no client.
    ''' </summary>
    ReadOnly Property CurrentIp As String
        Get
            Dim lRet = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                If m_Connection IsNot Nothing Then
                    lRet = m_Connection.RemoteEndpointUri.Host
                Else
                    lRet = String.Empty
                End If
                m_ThreadLocker.ExitReadLock()
            End If
            Return lRet
        End Get
    End Property

    Private m_HuntEnabled As Boolean
    ''' <summary>
    ''' Gates NextHunt and every failure path, so clearing it stops further reconnect attempts.
    ''' </summary>
    Property HuntEnabled As Boolean
        Get
            Dim lRet = False
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                lRet = m_HuntEnabled
                m_ThreadLocker.ExitReadLock()
            End If
            Return lRet
        End Get
        Set(value As Boolean)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_HuntEnabled = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every 15 seconds it submits a Get on "Devices#0" with "Ping" to keep traffic flowing.
    ''' </summary>
    Private WithEvents m_PingTimer As Timers.Timer

    ''' <summary>
    ''' A 60-second watchdog: any received message restarts it, and if it elapses the connection is
    ''' treated as failed.
    ''' </summary>
    Private WithEvents m_PingResponseTimer As Timers.Timer


    Public Event ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs)
    Public Event HuntSwitched(sender As Object, e As HuntSwitchedEventArgs)
    Public Event NeedRaiseDebugMessage(sender As Object, e As DebugMessageEventArgs)

    ''' <summary>
    ''' Suppressed while disposing; debug messages below are raised even then.
    ''' </summary>
    Private Sub OnConnectedChanged(e As ConnectedChangedEventArgs)
        If Not m_Disposing Then
            RaiseEvent ConnectedChanged(Me, e)
        End If
    End Sub

    Private Sub OnHuntSwitched(e As HuntSwitchedEventArgs)
        If Not m_Disposing Then
            RaiseEvent HuntSwitched(Me, e)
        End If
    End Sub

    Private Sub OnNeedRaiseDebugMessage(message As String)
        RaiseEvent NeedRaiseDebugMessage(Me, New DebugMessageEventArgs(message))
    End Sub

    ''' <summary>
    ''' Both timers start disabled; only SyncSucceeded turns them on.
    ''' </summary>
    Sub New()
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_Connection = Nothing
            m_IsHunting = False
            m_UserName = String.Empty
            m_Password = String.Empty
            m_Disposing = False
            m_HuntEnabled = False
            m_PingTimer = New Timers.Timer(15000)
            m_PingResponseTimer = New Timers.Timer(60000) ' 1 Minute
            m_PingTimer.Enabled = False
            m_PingResponseTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Sub New(serverList As String)
        Me.New()
        For Each ip As String In serverList.Split(","c).ToList()
            AddServer(ip)
        Next
    End Sub

    ''' <summary>
    ''' Toggling Enabled restarts the 60-second countdown. Any message counts, not just ping
    ''' replies, and only while the watchdog is already running.
    ''' </summary>
    Private Sub m_Connection_MessageRx(sender As Object, e As IMessageReceivedEventArgs) Handles m_Connection.MessageRx
        If m_PingResponseTimer.Enabled Then
            m_PingResponseTimer.Enabled = False
            m_PingResponseTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' On connect it logs in with the stored credentials, using "NoAccess" for an empty name or
    ''' password. On disconnect it only stops the timers; the refused, timed-out and lost handlers
    ''' decide whether to hunt on.
    ''' </summary>
    Private Sub m_Connection_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles m_Connection.ConnectedChanged
        If e.Connected = True Then
            Dim username = String.Empty
            Dim password = String.Empty
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                username = m_UserName
                password = m_Password
                m_ThreadLocker.ExitWriteLock()
            End If
            If username = String.Empty Then
                username = "NoAccess"
            End If
            If password = String.Empty Then
                password = "NoAccess"
            End If
            Dim loginMessage = New SapMessage(SapMessage.Operations.Login, username, {password}.ToList(), Nothing)
            m_Connection.Submit_Message(loginMessage)
        Else
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
        End If
        OnConnectedChanged(e)
    End Sub


    ''' <summary>
    ''' The refused, timed-out and lost handlers share one pattern: log, stop both timers, then try
    ''' the next server if hunting is enabled and the manager is not being disposed.
    ''' </summary>
    Private Sub m_Connection_Connection_Refused(sender As Object, e As EventArgs) Handles m_Connection.Connection_Refused
        OnNeedRaiseDebugMessage("ServerConnection_ConnectedRefused")
        m_PingResponseTimer.Enabled = False
        m_PingTimer.Enabled = False
        If Not m_Disposing AndAlso HuntEnabled Then
            NextHunt(False)
        End If
    End Sub

    Private Sub m_Connection_Connection_Timedout(sender As Object, e As EventArgs) Handles m_Connection.Connection_Timedout
        OnNeedRaiseDebugMessage("ServerConnection_TimedOut")
        m_PingResponseTimer.Enabled = False
        m_PingTimer.Enabled = False
        If Not m_Disposing AndAlso HuntEnabled Then
            NextHunt(False)
        End If
    End Sub

    Private Sub m_Connection_Connection_Lost(sender As Object, e As EventArgs) Handles m_Connection.Connection_Lost
        OnNeedRaiseDebugMessage("ServerConnection_Lost")
        m_PingResponseTimer.Enabled = False
        m_PingTimer.Enabled = False
        If Not m_Disposing AndAlso HuntEnabled Then
            NextHunt(False)
        End If
    End Sub

    ''' <summary>
    ''' No message arrived for 60 seconds after sync; HandleFailure checks HuntEnabled before moving
    ''' on.
    ''' </summary>
    Private Sub m_PingResponseTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_PingResponseTimer.Elapsed
        OnNeedRaiseDebugMessage("PingNoResponseTimeout")
        m_PingResponseTimer.Enabled = False
        HandleFailure()
    End Sub

    Private Sub m_PingTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_PingTimer.Elapsed
        OnNeedRaiseDebugMessage("Ping")
        m_Connection.Submit_Message(New SapMessage(SapMessage.Operations.[Get], "Devices#0", {"Ping"}, Nothing))
    End Sub

    ''' <summary>
    ''' m_HuntCount indexes the sorted hunt list and grows by one per attempt. m_HuntIsAscending
    ''' picks the direction once per instance, at random, so that instances do not all start on the
    ''' same server.
    ''' </summary>
    Private m_HuntIsRunning As Boolean = False
    Private m_HuntRequested As Boolean = False
    Private m_HuntCount As Integer = 0
    Private m_HuntIsAscending As Boolean
    Private m_HuntIsAscendingSeeded As Boolean = False

    ''' <summary>
    ''' When force is False, a full pass over the list is followed by a 15-second pause. The pause
    ''' uses Thread.Sleep, which blocks whichever timer or client event thread called in.
    ''' </summary>
    Private Sub NextHunt(Optional force As Boolean = False)
        OnNeedRaiseDebugMessage("NextHuntCalled")

        If Not m_HuntIsAscendingSeeded Then
            m_HuntIsAscendingSeeded = True
            Dim r = New Random()
            Dim re = r.NextDouble()
            m_HuntIsAscending = re > 0.5
        End If

        Dim client2Dispose As SapClient = Nothing
        Dim lCouldNotExitLock = False

        ' Only one NextHunt runs at a time. A call that finds one already running stops both
        ' timers and leaves the running one to hunt again once it is done.
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            If Not m_HuntIsRunning Then
                m_HuntIsRunning = True
            Else
                lCouldNotExitLock = True
                m_HuntRequested = True
            End If
            m_ThreadLocker.ExitWriteLock()
        End If

        ' Only the call that set m_HuntIsRunning hunts; a disabled hunt still falls through to
        ' clear the flag below.
        If HuntEnabled AndAlso Not lCouldNotExitLock Then
            OnNeedRaiseDebugMessage("NextHuntStarted")

            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                If (m_Connection IsNot Nothing) Then
                    client2Dispose = m_Connection
                End If

                m_ThreadLocker.ExitWriteLock()
            End If

            ' Errors from disconnecting the old client are swallowed so the hunt still reaches the
            ' next server.
            If (client2Dispose IsNot Nothing) AndAlso
               client2Dispose.Connection.LastConnectionState <> ConnectionStates.Closed Then
                Try
                    client2Dispose.DisconnectBlocking()
                Catch ex As Exception
                End Try
            End If

            m_IsHunting = True

            ' Example with three servers: counts 0, 1 and 2 connect, the fourth call sees 3,
            ' pauses 15 seconds, then wraps to 0 below.
            If (m_HuntCount >= cm_ServerHuntList.Count) AndAlso m_HuntCount > 0 AndAlso Not force Then
                OnHuntSwitched(New HuntSwitchedEventArgs("Paused", "Hunt Paused"))
                System.Threading.Thread.Sleep(15000)
            End If

            Dim huntList As List(Of IPAddress) = cm_ServerHuntList.Values.OrderBy(Function(item) item.ToString()).ToList()
            If m_HuntIsAscending Then
                huntList.Reverse()
            End If

            If huntList.Count > 0 Then
                If m_HuntCount >= huntList.Count Then
                    m_HuntCount = 0
                End If

                StartConnect(huntList(m_HuntCount), m_UserName, m_Password)
            Else
                ' With no servers, hunting ends without a connection attempt; the count still
                ' rises to 1 below.
                m_HuntCount = 0
                If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                    m_IsHunting = False

                    m_ThreadLocker.ExitWriteLock()
                End If
            End If
            m_HuntCount += 1
        End If

        ' Cleared by the call that set it, on every path including when hunting was disabled, so
        ' later calls are not locked out. A call that found a hunt running leaves it set.
        Dim huntAgain = False
        ' Hands back the run flag. If another failure arrived meanwhile, it hunts once more on
        ' this thread.
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            If Not lCouldNotExitLock Then
                m_HuntIsRunning = False
                huntAgain = m_HuntRequested
                If huntAgain Then m_HuntRequested = False
            End If
            m_ThreadLocker.ExitWriteLock()
        End If
        OnNeedRaiseDebugMessage("NextHuntFunctionCompleted")
        If huntAgain Then NextHunt(False)
    End Sub

    ''' <summary>
    ''' Stops the timers and hunts on; force skips the end-of-pass pause, which is how ForceNextHunt
    ''' reaches the next server at once.
    ''' </summary>
    Public Sub HandleFailure(Optional force As Boolean = False)
        If Not m_Disposing AndAlso HuntEnabled Then
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            NextHunt(force)
        End If
    End Sub

    ''' <summary>
    ''' The connection is accepted, so hunting ends and the ping and watchdog take over failure
    ''' detection.
    ''' </summary>
    Public Sub SyncSucceeded()
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_IsHunting = False
            m_PingTimer.Enabled = True
            m_PingResponseTimer.Enabled = True
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
#Region "Hunt"
    ''' <summary>
    ''' Ignores duplicate keys and text that does not parse as an IP address.
    ''' </summary>
    Public Sub AddServer(ip As String)
        Dim ipad As IPAddress = Nothing
        If Not cm_ServerHuntList.ContainsKey(ip) AndAlso IPAddress.TryParse(ip, ipad) Then
            cm_ServerHuntList.TryAdd(ip, ipad)
        End If
    End Sub

    ''' <summary>
    ''' Removing the server that is currently connected does not close that connection.
    ''' </summary>
    Public Sub RemoveServer(ip As String)
        Dim ipad As IPAddress = Nothing
        If cm_ServerHuntList.ContainsKey(ip) Then
            cm_ServerHuntList.TryRemove(ip, ipad)
        End If
    End Sub

    Public Sub ClearServerHuntList()
        cm_ServerHuntList.Clear()
    End Sub
#End Region

#Region "Connect and Login"
    ''' <summary>
    ''' Stores credentials and enables hunting. A hunt starts only if none is running and there is
    ''' no connected client; otherwise the new credentials are used at the next login. NextHunt is
    ''' called after the lock is released because it takes the lock itself.
    ''' </summary>
    Public Sub StartHunting(username As String, password As String)
        Dim makeNextHuntCall = False
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            m_UserName = username
            m_Password = password
            m_HuntEnabled = True

            If Not m_IsHunting Then
                If m_Connection Is Nothing OrElse Not m_Connection.Connected Then
                    m_IsHunting = True
                    makeNextHuntCall = True
                End If
            End If
            m_ThreadLocker.ExitWriteLock()
        End If
        If makeNextHuntCall Then
            NextHunt(False)
        End If
    End Sub

    ''' <summary>
    ''' Disconnects only when a hunt is in progress, so an established, synced connection stays open
    ''' and only stops pinging.
    ''' </summary>
    Public Sub StopHunting()
        Dim client2Dispose As SapClient = Nothing
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_HuntEnabled = False
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            If m_IsHunting Then
                m_IsHunting = False
                If (m_Connection IsNot Nothing) Then
                    client2Dispose = m_Connection
                End If
            End If
            m_ThreadLocker.ExitWriteLock()
        End If

        If client2Dispose IsNot Nothing Then
            client2Dispose.DisconnectBlocking()
        End If
    End Sub

    ''' <summary>
    ''' Text that does not parse as an IP address is ignored without an error.
    ''' </summary>
    Public Sub StartConnect(ip As String, username As String, password As String)
        Dim ipad As IPAddress = Nothing
        If IPAddress.TryParse(ip, ipad) Then
            Me.StartConnect(ipad, username, password)
        End If
    End Sub

    ''' <summary>
    ''' Closes any old client first. The new client is stored before it connects, so its events
    ''' reach the WithEvents handlers, and it uses the default SAP port from the master settings.
    ''' </summary>
    Public Sub StartConnect(ip As IPAddress, username As String, password As String)
        m_UserName = username
        m_Password = password
        Dim newClient As SapClient = Nothing
        Disconnect()

        newClient = New SapClient(ip, File.MasterSettings.DEFAULT_SAP_PORT, Nothing)
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_Connection = newClient
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
        If newClient IsNot Nothing Then
            newClient.StartConnect()
            OnHuntSwitched(New HuntSwitchedEventArgs(ip.ToString))
        End If
    End Sub

    ''' <summary>
    ''' Disconnects outside the lock because DisconnectBlocking waits, and connection events raised
    ''' meanwhile may take the lock. The field is cleared afterwards.
    ''' </summary>
    Public Sub Disconnect()
        m_PingResponseTimer.Enabled = False
        m_PingTimer.Enabled = False
        Dim client2Dispose As SapClient = Nothing
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_PingResponseTimer.Enabled = False
            m_PingTimer.Enabled = False
            If m_Connection IsNot Nothing Then
                client2Dispose = m_Connection
            End If
            m_ThreadLocker.ExitWriteLock()
        End If

        If (client2Dispose IsNot Nothing) Then
            client2Dispose.DisconnectBlocking()
        End If

        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            If m_Connection IsNot Nothing Then
                m_Connection = Nothing
            End If
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' m_Disposing is set before StopHunting so that disconnect events neither notify listeners nor
    ''' start a new hunt. Any connection left open by a completed sync is then closed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            m_Disposing = True
            StopHunting()

            If (m_Connection IsNot Nothing) Then
                m_Connection.DisconnectBlocking()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
