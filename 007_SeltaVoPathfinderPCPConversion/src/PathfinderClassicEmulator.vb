' Bridges a SAP home connection and a set of PCP clients around one PfsInterpreter. Text from the
' home connection is parsed and used to track login, list-sync and clustering state, then handed
' to the interpreter. PCP commands from clients go through a receive queue, and outgoing commands
' through a send queue; each queue has its own worker thread and wake-up event. Router and panel
' definition changes reported by the interpreter are collected by two restartable timers, then
' pushed only to clients that have that router or panel open. Ready turns True once login and all
' five tagged sync replies have arrived. One ReaderWriterLockSlim guards the flags, the home
' connection and timer toggling.
Imports System.Threading
Imports System.Timers
Imports NLog
Imports System.Collections.Concurrent
Imports System.Linq
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.PCPConversion.Scenes
Imports SeltaVo.Pathfinder.PCPConversion.Devices
Imports SeltaVo.Pathfinder.PCPConversion.Panels
Imports SeltaVo.Pathfinder.PCPConversion.Routers
Imports SeltaVo.Pathfinder.PCPConversion.Clients
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Internal


''' <summary>
''' Exposed as a SAP object named by GetSapObjectName, with the interpreter published as its sub
''' object.
''' </summary>
<SapObject()> _
Public Class PathfinderClassicEmulator
    Inherits SeltaVo.Pathfinder.Sap2.SapObject
    Implements IDisposable, SeltaVo.Pathfinder.Sap2.IManager

    ''' <summary>
    ''' Property name matched case-insensitively in GetPropertyValueByName to return LastStarted.
    ''' </summary>
    Public Shared sm_LastStarted_PropertyName As String = "LastStarted"

    ''' <summary>
    ''' Property name matched case-insensitively in GetPropertyValueByName to return LoginAccepted.
    ''' </summary>
    Public Shared sm_LoginAccepted_PropertyName As String = "LoginAccepted"
    Public Shared sm_ReadyForClients_PropertyName As String = "ReadyForClients"
    ''' <summary>
    ''' One logger for all instances; debug lines prefix a millisecond tick count and a SND or RCV
    ''' tag.
    ''' </summary>
    Protected Shared sm_Logger As Logger = NLog.LogManager.GetLogger(GetType(PathfinderClassicEmulator).FullName)

    ''' <summary>
    ''' Backing field for Ready; read and written only under m_ThreadLocker.
    ''' </summary>
    Private m_Ready As Boolean
    ''' <summary>
    ''' Created with the default no-recursion policy, so code holding the write lock must not call
    ''' members that take the read lock, such as the property getters below.
    ''' </summary>
    Protected m_ThreadLocker As New ReaderWriterLockSlim

    Private m_ReceivePcpThread As System.Threading.Thread
    Private m_SendPcpThread As System.Threading.Thread
    ''' <summary>
    ''' Filled by Client_ReceivedPcpCommand and drained by ReceivePcpLoop on its own thread.
    ''' </summary>
    Private cm_ReceivePcpQueue As ConcurrentBoxedQueue(Of PcpMessageEventArgs)
    ''' <summary>
    ''' Filled by QueuePcpSendMessages and drained by SendPcpLoop; an entry with no client is sent
    ''' to every client.
    ''' </summary>
    Private cm_SendPcpQueue As ConcurrentBoxedQueue(Of PcpMessageEventArgs)
    ''' <summary>
    ''' Wakes SendPcpLoop when it is idle on an empty queue; a Set with no waiter stays signalled,
    ''' so the next WaitOne returns at once and no wake-up is lost.
    ''' </summary>
    Private m_SendPcpReset As AutoResetEvent
    Private m_ReceivePcpReset As AutoResetEvent
    ''' <summary>
    ''' Read by both loops under the read lock after each pass; only Dispose sets it.
    ''' </summary>
    Private m_StopThreads As Boolean
    Private m_LoginAccepted As Boolean
    Private m_ReadyForClients As Boolean
    ''' <summary>
    ''' Latest SyncProgress value from a Clustering#0 reply; empty until one arrives.
    ''' </summary>
    Private m_SyncProgress As String
    ''' <summary>
    ''' "Undefined" means no ConsolidatedNodeStates value has been seen yet;
    ''' CheckReadyForClientState waits until it changes.
    ''' </summary>
    Private m_ConsolidatedNodeStates As String

    Private m_UserSecurity As IUserSecurity

    ''' <summary>
    ''' Connected PCP clients; event handlers are attached in AddClient and detached on disconnect
    ''' or Dispose.
    ''' </summary>
    Private cm_PcpClients As IConcurrentCollection(Of IPcpClient)
    Private WithEvents m_PfsInterpreter As PfsInterpreter
    Private WithEvents m_ConnectionHome As ISapClient
    Private WithEvents m_StartSyncTimer As System.Timers.Timer
    ''' <summary>
    ''' Router ids waiting to be re-sent; used as a set, with key and value both the id.
    ''' </summary>
    Private cm_RouterDefintionChange As ConcurrentDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Panel names waiting to be re-sent; used as a set, with key and value both the name.
    ''' </summary>
    Private cm_PanelDefintionChange As ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Restarted on each router change; when it elapses, the collected routers are sent.
    ''' </summary>
    Private WithEvents m_SendDefinitionChangesTimer As Timers.Timer
    Private WithEvents m_SendPanelDefinitionChangesTimer As Timers.Timer
    Private m_LastStarted As DateTimeOffset

    ''' <summary>
    ''' Each of these five flags is set once its Done-tagged list reply arrives; CheckListSync needs
    ''' all five plus login.
    ''' </summary>
    Private m_RouterListSynced As Boolean
    Private m_DeviceListSynced As Boolean
    Private m_PanelListSynced As Boolean
    Private m_SceneListSynced As Boolean
    Private m_SecuritySynced As Boolean

    ''' <summary>
    ''' Transaction ids attached to the tagged Get requests so MessageRx can tell which list a Done
    ''' reply completes.
    ''' </summary>
    Public Const SECURITY_DATA_TRXI As Integer = 14
    Public Const DEVICE_LIST_TRXI As Integer = 15
    Public Const ROUTER_LIST_TRXI As Integer = 16
    Public Const PANEL_LIST_TRXI As Integer = 17
    Public Const SCENE_LIST_TRXI As Integer = 18
    ''' <summary>
    ''' Set first in Dispose so the On* helpers stop raising events during teardown.
    ''' </summary>
    Private m_Disposing As Boolean
    Public Event ReadyStateChanged(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.Sap2.ReadyStateChangedEventArgs) Implements SeltaVo.Pathfinder.Sap2.IManager.ReadyStateChanged
    Public Event LoginAcceptedChanged(ByVal sender As Object, ByVal e As LoginAcceptedEventArgs)
    Public Event ReadyForClientsChanged(ByVal sender As Object, ByVal e As ReadyForClientsEventArgs)
    Public Event NeedRaiseDebugMessage(ByVal sender As Object, ByVal e As DebugMessageEventArgs)

    ''' <summary>
    ''' Each On* helper raises its event only while the object is not being disposed.
    ''' </summary>
    Protected Sub OnReadyStateChanged(ByVal e As SeltaVo.Pathfinder.Sap2.ReadyStateChangedEventArgs)
        If Not m_Disposing Then
            RaiseEvent ReadyStateChanged(Me, e)
        End If
    End Sub
    Protected Sub OnLoginAccepted(ByVal accepted As Boolean)
        If Not m_Disposing Then
            RaiseEvent LoginAcceptedChanged(Me, New LoginAcceptedEventArgs(accepted))
        End If
    End Sub
    Protected Sub OnReadyForClientsChanged(ByVal readyforClientsState As Boolean)
        If Not m_Disposing Then
            RaiseEvent ReadyForClientsChanged(Me, New ReadyForClientsEventArgs(readyforClientsState))
        End If
    End Sub
    Protected Sub OnNeedRaiseDebugMessage(ByVal message As String)
        If Not m_Disposing Then
            RaiseEvent NeedRaiseDebugMessage(Me, New DebugMessageEventArgs(message))
        End If
    End Sub

    ''' <summary>
    ''' A timeout of -1 on TryEnterWriteLock waits without limit, so the field setup runs under the
    ''' write lock before either worker thread exists.
    ''' </summary>
    Public Sub New()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_UserSecurity = UserSecurityBase.GetNoAccessSecurityBase("NoAccess")
            m_ConnectionHome = Nothing
            ' Threads are created without setting IsBackground, so they are foreground threads and
            ' run until Dispose sets the stop flag.
            m_ReceivePcpThread = New System.Threading.Thread(AddressOf ReceivePcpLoop)
            m_SendPcpThread = New System.Threading.Thread(AddressOf SendPcpLoop)
            cm_ReceivePcpQueue = New ConcurrentBoxedQueue(Of PcpMessageEventArgs)
            cm_SendPcpQueue = New ConcurrentBoxedQueue(Of PcpMessageEventArgs)
            m_SendPcpReset = New AutoResetEvent(False)
            m_ReceivePcpReset = New AutoResetEvent(False)
            m_StopThreads = False
            m_LoginAccepted = False
            m_PfsInterpreter = New PfsInterpreter
            cm_PcpClients = New SAConcurrentCollection(Of IPcpClient)

            ' One-shot delay for DelayedStartSync; a Timers.Timer starts disabled, and the Elapsed
            ' handler disables it again before syncing.
            m_StartSyncTimer = New Timers.Timer(5000)
            m_Ready = False
            m_RouterListSynced = False
            m_DeviceListSynced = False
            m_PanelListSynced = False
            m_SceneListSynced = False
            m_SecuritySynced = False
            m_Disposing = False
            m_SyncProgress = String.Empty
            ' Sentinel compared literally in CheckReadyForClientState.
            m_ConsolidatedNodeStates = "Undefined"
            cm_RouterDefintionChange = New ConcurrentDictionary(Of Integer, Integer)
            cm_PanelDefintionChange = New ConcurrentDictionary(Of String, String)

            ' A 1000 ms router window and a 5000 ms panel window; both start disabled and are
            ' enabled only when a change arrives.
            m_SendDefinitionChangesTimer = New Timers.Timer(1000)
            m_SendDefinitionChangesTimer.Enabled = False
            m_SendPanelDefinitionChangesTimer = New Timers.Timer(5000)
            m_SendPanelDefinitionChangesTimer.Enabled = False

            ' Recorded once here; LastStarted only reads it.
            m_LastStarted = DateTimeOffset.Now
            m_ThreadLocker.ExitWriteLock()
        End If
        ' Started after the lock is released; with empty queues both loops go straight to WaitOne.
        m_SendPcpThread.Start()
        m_ReceivePcpThread.Start()
    End Sub

    ''' <summary>
    ''' Runs the parameterless constructor first, then stores the home connection. An
    ''' InternalClientBase connection is treated as already logged in.
    ''' </summary>
    Public Sub New(ByVal connectionHome As ISapClient)
        Me.New()

        Dim isInternal As Boolean = False

        If TryCast(connectionHome, InternalClientBase) IsNot Nothing Then isInternal = True

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_ConnectionHome = connectionHome

            'Assume Login if internal client
            If isInternal Then
                ' The field is set directly rather than through LoginAccepted, so no
                ' LoginAcceptedChanged event is raised for an internal client.
                m_LoginAccepted = True
                m_PfsInterpreter.SapLoginState = True
            End If
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Relays the interpreter's debug text through this object's own NeedRaiseDebugMessage event.
    ''' </summary>
    Private Sub m_PfsInterpreter_NeedRaiseDebugMessage(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.PCPConversion.DebugMessageEventArgs) Handles m_PfsInterpreter.NeedRaiseDebugMessage
        If Not m_Disposing Then
            OnNeedRaiseDebugMessage(e.Message)
        End If
    End Sub

    ''' <summary>
    ''' Sends current patch names and stats for each changed router to every client that has it
    ''' open. It snapshots the pending ids, removes them, and re-arms itself if more arrived
    ''' meanwhile.
    ''' </summary>
    Private Sub m_SendDefinitionChangesTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_SendDefinitionChangesTimer.Elapsed

        ' Disabled first so the auto-reset timer does not fire again while this pass runs.
        m_SendDefinitionChangesTimer.Enabled = False
        Dim l_Messages() As PcpMessageEventArgs

        Dim RouterId As List(Of Integer) = New List(Of Integer)
        Dim RouterList As Integer = 0


        Try
            ' Keys are copied before removal; an id added after the copy stays in the dictionary
            ' and is handled by the re-arm at the end.
            For Each itm As KeyValuePair(Of Integer, Integer) In cm_RouterDefintionChange
                RouterId.Add(itm.Key)
            Next

            For Each itm As Integer In RouterId
                cm_RouterDefintionChange.TryRemove(itm, RouterList)
            Next
        Catch ex As Exception
            sm_Logger.Log(NLog.LogLevel.Error, "PathfinderClassicEmulator_m_SendDefinitionChangesTimer_Elapsed Error:" & ex.Message)
        End Try

        ' Ids that GetRouter no longer resolves are dropped, because they were already removed
        ' from the pending set.
        For Each id As Integer In RouterId
            Dim l_HeaderNamesCommand As PcpCommand = Nothing
            Dim l_HeaderStatsCommand As PcpCommand = Nothing

            Dim r As IRouter = Me.PfsInterpreter.DataRoot.GetRouter(id)
            If r IsNot Nothing Then

                For Each Client As IPcpClient In cm_PcpClients
                    If Client.GetAllOpenRouterIds.Contains(id) Then

                        ' Both commands are built lazily, once per router, and the same instances
                        ' are reused for every client that has it open.
                        If l_HeaderNamesCommand Is Nothing Then

                            l_HeaderNamesCommand = Me.PfsInterpreter.DataRoot.Get_hdrSToC_PatchNames(id)
                        End If

                        If l_HeaderStatsCommand Is Nothing Then

                            l_HeaderStatsCommand = Me.PfsInterpreter.DataRoot.Get_hdrSToC_PatchStats(id)
                        End If

                        ' A new two-element array is made per client; names are enqueued before
                        ' stats for that client.
                        ReDim l_Messages(1)
                        l_Messages(0) = New PcpMessageEventArgs(l_HeaderNamesCommand, Client)
                        l_Messages(1) = New PcpMessageEventArgs(l_HeaderStatsCommand, Client)
                        QueuePcpSendMessages(l_Messages)
                    End If

                Next
            End If
        Next

        ' A non-zero count means changes came in during this pass; toggling Enabled off and on
        ' starts a fresh 1000 ms interval.
        If cm_RouterDefintionChange.Count > 0 Then
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_SendDefinitionChangesTimer.Enabled = False
                m_SendDefinitionChangesTimer.Enabled = True
                m_ThreadLocker.ExitWriteLock()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same snapshot, remove and re-arm pattern as the router handler, but for panels on a 5000 ms
    ''' window. All messages are gathered and queued in one batch.
    ''' </summary>
    Private Sub m_SendPanelDefinitionChangesTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles m_SendPanelDefinitionChangesTimer.Elapsed

        m_SendPanelDefinitionChangesTimer.Enabled = False

        Dim PanelList As List(Of String) = New List(Of String)
        Dim refReturn As String = Nothing
        Dim l_Messages As List(Of PcpMessageEventArgs) = New List(Of PcpMessageEventArgs)

        Try
            For Each itm As KeyValuePair(Of String, String) In cm_PanelDefintionChange
                PanelList.Add(itm.Key)
            Next
            For Each itm As String In PanelList
                cm_PanelDefintionChange.TryRemove(itm, refReturn)
            Next
        Catch ex As Exception
            sm_Logger.Log(NLog.LogLevel.Error, "PathfinderClassicEmulator_m_SendPanelDefinitionChangesTimer_Elapsed Error:" & ex.Message)
        End Try


        For Each s As String In PanelList
            For Each Client As IPcpClient In cm_PcpClients
                If Client.PanelIsOpen(s) Then
                    ' Unlike the router headers, the panel property messages are fetched again for
                    ' each client that has the panel open.
                    For Each pcm As PcpCommand In Me.PfsInterpreter.DataRoot.GetCurrentPanelPropertyPcpMessages(s, True)
                        l_Messages.Add(New PcpMessageEventArgs(pcm, Client))
                    Next
                End If
            Next
        Next

        ' Nothing is queued, and the send loop is not woken, when no client has a changed panel
        ' open.
        If l_Messages.Count > 0 Then
            QueuePcpSendMessages(l_Messages.ToArray)
        End If

        ' Panels added while this pass ran restart the 5000 ms window.
        If cm_PanelDefintionChange.Count > 0 Then
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_SendPanelDefinitionChangesTimer.Enabled = False
                m_SendPanelDefinitionChangesTimer.Enabled = True
                m_ThreadLocker.ExitWriteLock()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the scene change list for a router straight to each client that has it open, using the
    ''' raising thread rather than the send queue. Router ids of 0 or less are ignored.
    ''' </summary>
    Private Sub m_PfsInterpreter_SceneListChanged(sender As Object, e As SceneListChangedEventArgs) Handles m_PfsInterpreter.SceneListChanged
        Dim RouterId As Integer = e.AddedOrRemoved.GetRouterId
        Dim l_SceneListCommand As PcpCommand = Nothing



        If RouterId > 0 Then
            For Each Client As IPcpClient In cm_PcpClients

                For Each i As Integer In Client.GetAllOpenRouterIds
                    If i = RouterId Then

                        If l_SceneListCommand Is Nothing Then

                            ' Built only when the first matching client is found, so no command is
                            ' built when no client has the router open.
                            l_SceneListCommand = Me.PfsInterpreter.DataRoot.Get_hdrSToC_SceneChangeList(RouterId)
                        End If

                        Client.SendPcpCommand(l_SceneListCommand)
                        ' Stops scanning this client's open ids after the first match, so each
                        ' client gets the list once.
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records the router id and restarts the 1000 ms timer, which debounces bursts. Example:
    ''' changes at 0 s, 0.4 s and 0.8 s restart the window each time, so one send happens near 1.8
    ''' s.
    ''' </summary>
    Private Sub m_PfsInterpreter_SendRouterDefinitionChange(sender As Object, e As RouterDefinitionChangedEventArgs) Handles m_PfsInterpreter.SendRouterDefinitionChange
        Dim RouterRemove As Integer = 0
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                ' Remove-then-add keeps a single entry per router id.
                cm_RouterDefintionChange.TryRemove(e.RouterId, RouterRemove)
                cm_RouterDefintionChange.TryAdd(e.RouterId, e.RouterId)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "PathfinderClassicEmulator_m_PfsInterpreter_SendRouterDefinitionChange Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        ' Taken as a second, separate write lock so the timer restart runs even if the dictionary
        ' update threw.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_SendDefinitionChangesTimer.Enabled = False
            m_SendDefinitionChangesTimer.Enabled = True
            m_ThreadLocker.ExitWriteLock()
        End If


    End Sub

    ''' <summary>
    ''' Records the panel name and restarts the 5000 ms timer. An empty name is not recorded, but
    ''' the timer is still restarted.
    ''' </summary>
    Private Sub m_PfsInterpreter_SendPanelDefinitionChange(sender As Object, e As PanelDefinitionChangedEventArgs) Handles m_PfsInterpreter.SendPanelDefinitionChange
        Dim PanelRemove As String = String.Empty

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                If Not String.Equals(e.PanelName, String.Empty) Then
                    cm_PanelDefintionChange.TryRemove(e.PanelName, PanelRemove)
                    cm_PanelDefintionChange.TryAdd(e.PanelName, e.PanelName)
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "PathfinderClassicEmulator_m_PfsInterpreter_SendPanelDefinitionChange Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_SendPanelDefinitionChangesTimer.Enabled = False
            m_SendPanelDefinitionChangesTimer.Enabled = True
            m_ThreadLocker.ExitWriteLock()
        End If

    End Sub

    ''' <summary>
    ''' Forwards the interpreter's sub-object add and remove events to the inherited handlers, with
    ''' False as the third argument.
    ''' </summary>
    Private Sub m_PfsInterpreter_SubObjectAdded(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.Sap2.SubObjectAddRemoveEventArgs) Handles m_PfsInterpreter.SubObjectAdded
        _SubObjectAdded(sender, e, False)
    End Sub

    Private Sub m_PfsInterpreter_SubObjectRemoved(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.Sap2.SubObjectAddRemoveEventArgs) Handles m_PfsInterpreter.SubObjectRemoved
        _SubObjectRemoved(sender, e, False)
    End Sub

    ''' <summary>
    ''' Wraps one interpreter message for the send queue; a message with no PCP command is dropped.
    ''' A message with no client is broadcast by SendPcpLoop.
    ''' </summary>
    Private Sub m_PfsInterpreter_SendPcpMessage(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.PCPConversion.PcpMessageEventArgs) Handles m_PfsInterpreter.SendPcpMessage
        Dim l_Messages(0) As PcpMessageEventArgs

        If Not e.PcpMessage Is Nothing Then
            l_Messages(0) = e
            QueuePcpSendMessages(l_Messages)
        End If
    End Sub

    ''' <summary>
    ''' SAP messages from the interpreter go out on the home connection through SendSapMessage.
    ''' </summary>
    Private Sub m_PfsInterpreter_SendSapMessage(ByVal sender As Object, ByVal e As SendSapMessageEventArgs) Handles m_PfsInterpreter.SendSapMessage
        SendSapMessage(e.Message)
    End Sub

    ''' <summary>
    ''' Detaches both handlers so the disconnected client no longer raises events into this object.
    ''' The client is then removed from the set and from the interpreter's pending requests.
    ''' </summary>
    Private Sub Client_Disconnected(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.PCPConversion.Clients.DisconnectedEventArgs)
        Dim l_Client As IPcpClient = TryCast(sender, IPcpClient)
        If l_Client IsNot Nothing Then
            RemoveHandler l_Client.Disconnected, AddressOf Client_Disconnected
            RemoveHandler l_Client.ReceivedPcpCommand, AddressOf Client_ReceivedPcpCommand

            If cm_PcpClients.Contains(l_Client) Then
                cm_PcpClients.TryRemove(l_Client, Nothing)
            End If

            Me.m_PfsInterpreter.ClearClientFromPendingRequests(l_Client)

        End If
    End Sub

    ''' <summary>
    ''' Runs on the client's event thread; it only logs and queues, so interpretation happens on
    ''' ReceivePcpLoop's thread.
    ''' </summary>
    Private Sub Client_ReceivedPcpCommand(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.PCPConversion.Clients.ReceivedPcpMessageEventArgs)
        Dim l_Messages(0) As PcpMessageEventArgs
        Dim l_Client As IPcpClient = TryCast(sender, IPcpClient)

        If l_Client IsNot Nothing Then
            l_Messages(0) = New PcpMessageEventArgs(e.PcpMessage, l_Client)
            ' UtcTicks are 100 ns units, so dividing by 10000 gives whole milliseconds; for
            ' example, 25,000 ticks log as 2.
            sm_Logger.Debug((DateTimeOffset.Now.UtcTicks \ 10000).ToString & "   PCP_RCV   " & PcpCommand.ToLoggingString(e.PcpMessage, False))
            QueuePcpReceivedMessages(l_Messages)
        End If
    End Sub

    ''' <summary>
    ''' Reads the six flags under the read lock and sets Ready only after releasing it. The Ready
    ''' setter takes the write lock, which the no-recursion lock refuses while a read lock is held.
    ''' This only sets Ready to True, never back.
    ''' </summary>
    Private Sub CheckListSync()
        Dim SetReady As Boolean = False

        If m_ThreadLocker.TryEnterReadLock(-1) Then
            If m_LoginAccepted AndAlso m_SecuritySynced AndAlso
                m_RouterListSynced AndAlso m_PanelListSynced AndAlso m_SceneListSynced AndAlso m_DeviceListSynced Then SetReady = True
            m_ThreadLocker.ExitReadLock()
        End If
        If SetReady Then
            Ready = True
        End If

    End Sub

    ''' <summary>
    ''' Takes a reference to the home connection under the read lock and submits outside it. Nothing
    ''' is sent when either the message or the connection is Nothing.
    ''' </summary>
    Private Sub SendSapMessage(ByVal message As SapMessage)
        Dim l_ConnectionHome As ISapClient = Nothing

        If m_ThreadLocker.TryEnterReadLock(-1) Then
            If Not m_ConnectionHome Is Nothing Then l_ConnectionHome = m_ConnectionHome
            m_ThreadLocker.ExitReadLock()
        End If

        If Not message Is Nothing AndAlso Not l_ConnectionHome Is Nothing Then

            ' Login messages are logged by operation name only, so the password that SubmitLogin
            ' puts in the property list is not written to the debug log.
            If String.Equals(message.Operation, SapMessage.Operations.Login, StringComparison.OrdinalIgnoreCase) Then
                sm_Logger.Debug((DateTimeOffset.Now.UtcTicks \ 10000).ToString & "   SAP_SND   " & SapMessage.Operations.Login)
            Else
                sm_Logger.Debug((DateTimeOffset.Now.UtcTicks \ 10000).ToString & "   SAP_SND   " & message.ToMessageString)
            End If

            l_ConnectionHome.Submit_Message(message)
        End If
    End Sub

    ''' <summary>
    ''' Handlers are attached only when TryAdd reports a new entry, so adding the same client twice
    ''' does not subscribe it twice.
    ''' </summary>
    Public Sub AddClient(ByVal client As IPcpClient)
        If cm_PcpClients.TryAdd(client, Nothing) Then
            AddHandler client.Disconnected, AddressOf Client_Disconnected
            AddHandler client.ReceivedPcpCommand, AddressOf Client_ReceivedPcpCommand

        End If

    End Sub

    ''' <summary>
    ''' All items are enqueued before a single Set, so the send thread wakes once per batch.
    ''' </summary>
    Private Sub QueuePcpSendMessages(ByVal messages() As PcpMessageEventArgs)
        For Each Item As PcpMessageEventArgs In messages
            cm_SendPcpQueue.Enqueue(Item)

        Next
        m_SendPcpReset.Set()
    End Sub

    Private Sub QueuePcpReceivedMessages(ByVal messages() As PcpMessageEventArgs)
        For Each Item As PcpMessageEventArgs In messages
            cm_ReceivePcpQueue.Enqueue(Item)

        Next
        m_ReceivePcpReset.Set()
    End Sub

    ''' <summary>
    ''' Send worker: dequeues and sends while items are present, waits on m_SendPcpReset when empty,
    ''' and checks the stop flag after each pass. It exits at the first check after the flag is set,
    ''' even if items remain.
    ''' </summary>
    Private Sub SendPcpLoop()
        Dim l_Item As PcpMessageEventArgs

        Dim l_StopThreads As Boolean = False

        While Not l_StopThreads

            If cm_SendPcpQueue.Count > 0 Then

                l_Item = Nothing

                If cm_SendPcpQueue.TryDequeue(l_Item) Then

                    If Not l_Item Is Nothing Then

                        ' Client-specific items go to that client only and are not logged here;
                        ' items with no client go to every connected client.
                        If Not l_Item.Client Is Nothing Then
                            l_Item.Client.SendPcpCommand(l_Item.PcpMessage)
                        Else

                            For Each Client As IPcpClient In cm_PcpClients
                                Client.SendPcpCommand(l_Item.PcpMessage)
                                ' Broadcasts are logged once per client, except IsAliveResponse
                                ' commands, which are left out of the log.
                                If Not PcpCommand.ToLoggingString(l_Item.PcpMessage, False).Contains("IsAliveResponse") Then
                                    sm_Logger.Debug((DateTimeOffset.Now.UtcTicks \ 10000).ToString & "   PCP_SND   " & PcpCommand.ToLoggingString(l_Item.PcpMessage, False))
                                End If
                            Next
                        End If

                    End If

                End If

            Else
                ' Dispose sets this event after raising the stop flag, so a blocked loop wakes,
                ' reads the flag and ends.
                m_SendPcpReset.WaitOne()
            End If

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                l_StopThreads = m_StopThreads
                m_ThreadLocker.ExitReadLock()
            End If

        End While
    End Sub

    ''' <summary>
    ''' Receive worker: each received command is passed to the interpreter one at a time on this
    ''' thread. It uses the same wait and stop-flag scheme as SendPcpLoop.
    ''' </summary>
    Private Sub ReceivePcpLoop()
        Dim l_Item As PcpMessageEventArgs

        Dim l_StopThreads As Boolean = False

        While Not l_StopThreads



            If cm_ReceivePcpQueue.Count > 0 Then

                l_Item = Nothing

                If cm_ReceivePcpQueue.TryDequeue(l_Item) Then

                    If Not l_Item Is Nothing Then
                        Me.PfsInterpreter.ProcessPcpMessage(l_Item)
                    End If

                End If
            Else
                m_ReceivePcpReset.WaitOne()
            End If

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                l_StopThreads = m_StopThreads
                m_ThreadLocker.ExitReadLock()
            End If
        End While

    End Sub

    ''' <summary>
    ''' Handles each message from the home connection. It parses it, updates login and sync state,
    ''' and then passes it to the interpreter.
    ''' </summary>
    Private Sub m_ConnectionHome_MessageRx(ByVal sender As Object, ByVal e As SeltaVo.Pathfinder.Lwcp.IMessageReceivedEventArgs) Handles m_ConnectionHome.MessageRx
        Dim pfsMessage As SapMessage
        pfsMessage = TryCast(e.Message, SapMessage)
        Dim msgString As String = String.Empty

        ' A message that is not already a SapMessage is rendered to text and parsed. A CRLF is
        ' appended when missing, so the parser always gets a terminated line.
        If pfsMessage Is Nothing Then
            msgString = e.Message.ToMessageString
            If msgString.EndsWith(ControlChars.CrLf) Then
                pfsMessage = SapMessage.Parse(msgString)
            Else
                pfsMessage = SapMessage.Parse(msgString & ControlChars.CrLf)
            End If
        End If
        ' Text that does not parse is dropped.
        If pfsMessage Is Nothing Then Exit Sub

        If String.Equals(pfsMessage.Operation, SapMessage.Operations.Login, StringComparison.OrdinalIgnoreCase) Then
            ' Case-sensitive match: only an ObjectPath of exactly "successful" accepts the login;
            ' any other Login reply sets it False.
            If String.Equals(pfsMessage.ObjectPath, "successful") Then
                Me.LoginAccepted = True
            Else
                Me.LoginAccepted = False
            End If
        End If

        ' Sync tracking runs only before Ready. After that, Done replies and Clustering#0 messages
        ' skip this block and go only to the interpreter.
        If Not Ready Then
            If pfsMessage.SystemItem_Done = True Then
                Dim trxi As String = pfsMessage.GetTrxi
                Dim i As Integer

                ' Non-numeric or empty trxi values are ignored, and so are numbers that match no
                ' case below.
                If trxi <> String.Empty AndAlso Integer.TryParse(trxi, i) Then

                    Select Case i
                        Case SECURITY_DATA_TRXI

                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                ' The m_PfsInterpreter field is used here, not the PfsInterpreter
                                ' property, because the property would ask for a read lock while
                                ' this write lock is held. The interpreter gets its own
                                ' UserSecurityBase built from the parsed values.
                                m_UserSecurity = UserSecurityBase.FromSapMessage(pfsMessage)
                                m_PfsInterpreter.SapSecurity = New UserSecurityBase(m_UserSecurity.Name, m_UserSecurity.IsAdmin, m_UserSecurity.SecurityPaths)
                                m_SecuritySynced = True

                                m_ThreadLocker.ExitWriteLock()
                            End If

                            ' Called after ExitWriteLock, because CheckListSync takes the read
                            ' lock and may set Ready.
                            CheckListSync()

                        Case DEVICE_LIST_TRXI

                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                m_DeviceListSynced = True
                                m_ThreadLocker.ExitWriteLock()
                            End If

                            CheckListSync()

                        Case PANEL_LIST_TRXI
                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                m_PanelListSynced = True
                                m_ThreadLocker.ExitWriteLock()
                            End If
                            CheckListSync()

                        Case ROUTER_LIST_TRXI
                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                m_RouterListSynced = True
                                m_ThreadLocker.ExitWriteLock()
                            End If
                            CheckListSync()

                        Case SCENE_LIST_TRXI
                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                m_SceneListSynced = True
                                m_ThreadLocker.ExitWriteLock()
                            End If
                            CheckListSync()
                    End Select

                End If

            End If
            ' Clustering state is checked only before Ready, through replies to SyncClusterIps or
            ' SyncReadyForClientsState.
            If String.Equals(pfsMessage.ObjectPath, "Clustering#0", StringComparison.OrdinalIgnoreCase) Then
                ProcessCheckReadyForClientState(pfsMessage)
            End If
        End If

        ' Every parsed message, including those handled above, is logged and passed on to the
        ' interpreter.
        If Not pfsMessage Is Nothing Then
            sm_Logger.Debug((DateTimeOffset.Now.UtcTicks \ 10000).ToString & "   SAP_RCV   " & pfsMessage.ToMessageString)
            Me.PfsInterpreter.ProcessSapMessage(pfsMessage)
        End If

    End Sub

    ''' <summary>
    ''' Runs once per DelayedStartSync: it disables itself under the lock, then sends the sync
    ''' requests on the timer thread.
    ''' </summary>
    Private Sub m_StartSyncTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_StartSyncTimer.Elapsed
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_StartSyncTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
        ExecuteStartSync()
    End Sub

    ''' <summary>
    ''' Stores SyncProgress and ConsolidatedNodeStates when present. A reply with more than two
    ''' properties forces an event; for example, three properties pass forceEvent True, and exactly
    ''' those two pass False.
    ''' </summary>
    Private Sub ProcessCheckReadyForClientState(ByVal l_Message As SapMessage)
        Dim l_PropList As Dictionary(Of String, SapMessageProperty)
        l_PropList = Nothing
        If String.Equals(l_Message.ObjectPath, "Clustering#0", StringComparison.OrdinalIgnoreCase) Then
            l_PropList = l_Message.GetPropertyList
            If l_PropList.ContainsKey("SyncProgress") Then
                m_SyncProgress = l_PropList("SyncProgress").Value
            End If
            If l_PropList.ContainsKey("ConsolidatedNodeStates") Then
                m_ConsolidatedNodeStates = l_PropList("ConsolidatedNodeStates").Value
            End If
        End If
        If Not l_PropList Is Nothing AndAlso l_PropList.Count > 2 Then
            CheckReadyForClientState(True)
        Else
            CheckReadyForClientState(False)
        End If

    End Sub

    ''' <summary>
    ''' Both values must be known: node states no longer "Undefined" and progress not empty.
    ''' With empty node states AllOk sets ReadyForClients; with node states only Synchronized
    ''' does. This never sets it back to False.
    ''' </summary>
    Private Sub CheckReadyForClientState(ByVal forceEvent As Boolean)
        If Not String.Equals(m_ConsolidatedNodeStates, "Undefined") AndAlso
                m_SyncProgress <> String.Empty Then
            ' With no node states, only an AllOk progress counts; with node states present, only
            ' Synchronized counts.
            If m_ConsolidatedNodeStates.IsNullOrEmpty Then
                If String.Equals(m_SyncProgress, Clustering.SyncProgress.AllOk.ToString) Then
                    ReadyForClients = True
                End If
            Else
                If String.Equals(m_SyncProgress, Clustering.SyncProgress.Synchronized.ToString) Then
                    ReadyForClients = True
                End If
            End If
        End If
        ' Forcing raises ReadyForClientsChanged(False) even though the value did not change, so
        ' listeners hear that clients are still not accepted.
        If forceEvent Then
            If Not ReadyForClients Then
                OnReadyForClientsChanged(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the cluster, device, router, panel and scene requests in that order. Security is not
    ''' requested here; within this class only RequestUserSecurity tags a request with
    ''' SECURITY_DATA_TRXI, and Ready needs that reply as well.
    ''' </summary>
    Protected Sub ExecuteStartSync()
        SyncClusterIps()

        SyncDeviceInfo()

        SyncRouters()

        SyncPanels()

        SyncScenes()
    End Sub

    ''' <summary>
    ''' Enables the 5000 ms timer; its Elapsed handler then runs ExecuteStartSync once.
    ''' </summary>
    Public Overridable Sub DelayedStartSync()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_StartSyncTimer.Enabled = True
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Runs the same sync requests at once on the caller's thread.
    ''' </summary>
    Public Sub StartSync()
        ExecuteStartSync()
    End Sub

    ''' <summary>
    ''' Sends the password as the only property value; the reply sets LoginAccepted in MessageRx.
    ''' </summary>
    Public Sub SubmitLogin(ByVal username As String, ByVal password As String)
        SendSapMessage(New SapMessage(SapMessage.Operations.Login, username, {password}.ToList, Nothing))
    End Sub

    ''' <summary>
    ''' Requests one user's security data. Example: for a user named ops, the path is the user-list
    ''' object name, the id separator, "0", the object separator, the user object name, the
    ''' separator, "ops", the object separator, then "UserSecurity", the separator and "ops".
    ''' </summary>
    Public Sub RequestUserSecurity(ByVal username As String)
        Dim l_Message As SapMessage
        Dim l_ObjectPath As String
        l_ObjectPath = GetSapObjectNameByType(GetType(SapUsers.SapUserList)) & LwcpMessageBase.GetIdSeparator & "0" &
            SapMessage.GetObjectSeparator &
            GetSapObjectNameByType(GetType(SapUsers.SapUser)) & LwcpMessageBase.GetIdSeparator & username & SapMessage.GetObjectSeparator

        l_ObjectPath &= "UserSecurity" & LwcpMessageBase.GetIdSeparator & username
        l_Message = New SapMessage(SapMessage.Operations.Get, l_ObjectPath, Nothing, Nothing)
        ' Done plus the trxi tag let MessageRx recognise the reply and set m_SecuritySynced. A new
        ' trxi system item is added only when TrySetSystemItemByName finds none to set.
        l_Message.SystemItem_Done = True
        If Not l_Message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, SECURITY_DATA_TRXI.ToString) Then
            l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, SECURITY_DATA_TRXI.ToString))
        End If
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Sends two untagged Gets on Clustering#0, one plain and one at depth 1 asking for IsLocal.
    ''' Their replies change no list-sync flag and feed only the clustering check.
    ''' </summary>
    Public Sub SyncClusterIps()
        Dim l_Message As SapMessage

        l_Message = New SapMessage(SapMessage.Operations.Get, "Clustering#0", Nothing, Nothing)
        SendSapMessage(l_Message)
        l_Message = New SapMessage(SapMessage.Operations.Get, "Clustering#0", Nothing, Nothing)
        l_Message.SystemItem_MaxDepth = 1
        l_Message.SystemItem_ContainsProp = True
        l_Message.PropertyList.Add("IsLocal")
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Sends the subscription before the tagged Get; only the Get carries Done and
    ''' ROUTER_LIST_TRXI, so only its reply sets m_RouterListSynced.
    ''' </summary>
    Public Sub SyncRouters()
        Dim l_SubMessage As SapMessage
        Dim l_Message As SapMessage
        Dim l_Command As String

        l_Command = String.Format("{0}#0", "Routers")
        l_SubMessage = New SapMessage(SapMessage.Operations.Sub, l_Command, Nothing, Nothing)
        l_SubMessage.SystemItem_MaxDepth = 1
        l_Message = New SapMessage(SapMessage.Operations.Get, l_Command, Nothing, Nothing)
        l_Message.SystemItem_MaxDepth = 1
        l_Message.SystemItem_Done = True
        If Not l_Message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, ROUTER_LIST_TRXI.ToString) Then
            l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, ROUTER_LIST_TRXI.ToString))
        End If
        SendSapMessage(l_SubMessage)
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Like SyncRouters for LegacyPanels#0, but the Get lists the two panel XML properties with the
    ''' ExcludeProps flag set.
    ''' </summary>
    Public Sub SyncPanels()
        Dim l_SubMessage As SapMessage
        Dim l_Message As SapMessage

        l_SubMessage = New SapMessage(SapMessage.Operations.Sub, "LegacyPanels#0", Nothing, Nothing)
        l_SubMessage.SystemItem_MaxDepth = 1
        l_Message = New SapMessage(SapMessage.Operations.Get, "LegacyPanels#0", Nothing, Nothing)
        l_Message.SystemItem_MaxDepth = 1
        l_Message.PropertyList.Add("PanelFileXml")
        l_Message.PropertyList.Add("PanelCurrentStateXml")
        l_Message.SystemItem_ExcludeProps = True
        l_Message.SystemItem_Done = True
        If Not l_Message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, PANEL_LIST_TRXI.ToString) Then
            l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, PANEL_LIST_TRXI.ToString))
        End If
        SendSapMessage(l_SubMessage)
        SendSapMessage(l_Message)
    End Sub

    Public Sub SyncScenes()
        Dim l_SubMessage As SapMessage
        Dim l_Message As SapMessage

        l_SubMessage = New SapMessage(SapMessage.Operations.Sub, Scene.SCENES_ROOT, Nothing, Nothing)
        l_SubMessage.SystemItem_MaxDepth = 1
        l_Message = New SapMessage(SapMessage.Operations.Get, Scene.SCENES_ROOT, Nothing, Nothing)
        l_Message.SystemItem_MaxDepth = 1
        l_Message.SystemItem_Done = True
        If Not l_Message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, SCENE_LIST_TRXI.ToString) Then
            l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, SCENE_LIST_TRXI.ToString))
        End If
        SendSapMessage(l_SubMessage)
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Same pattern for Devices#0, except that depth is set by adding a MaxDepth system item
    ''' directly rather than through SystemItem_MaxDepth.
    ''' </summary>
    Public Sub SyncDeviceInfo()
        Dim l_SubMessage As SapMessage
        Dim l_Message As SapMessage
        Dim l_Command As String

        l_Command = String.Format("{0}#0", "Devices")
        l_SubMessage = New SapMessage(SapMessage.Operations.Sub, l_Command, Nothing, Nothing)
        l_SubMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.MaxDepth, "1"))
        l_Message = New SapMessage(SapMessage.Operations.Get, l_Command, Nothing, Nothing)
        l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.MaxDepth, "1"))
        l_Message.SystemItem_Done = True
        If Not l_Message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, DEVICE_LIST_TRXI.ToString) Then
            l_Message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, DEVICE_LIST_TRXI.ToString))
        End If
        SendSapMessage(l_SubMessage)
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Subscribes to and reads Clustering#0 with no trxi; ExecuteStartSync does not call this, so
    ''' the caller must. Replies matter here only while Ready is False.
    ''' </summary>
    Public Sub SyncReadyForClientsState()
        Dim l_SubMessage As SapMessage
        Dim l_Message As SapMessage

        l_SubMessage = New SapMessage(SapMessage.Operations.Sub, "Clustering#0", Nothing, Nothing)
        l_Message = New SapMessage(SapMessage.Operations.Get, "Clustering#0", Nothing, Nothing)
        SendSapMessage(l_SubMessage)
        SendSapMessage(l_Message)
    End Sub

    ''' <summary>
    ''' Fixed name under which this object is addressed as a SAP object.
    ''' </summary>
    Public Overrides Function GetSapObjectName() As String
        Return "PFCEmulator"
    End Function

    ''' <summary>
    ''' The interpreter comes first, followed by the base class sub objects.
    ''' </summary>
    Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject)
        Dim l_ReturnList As New List(Of ISapObject)

        l_ReturnList.Add(Me.PfsInterpreter)
        l_ReturnList.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))

        Return l_ReturnList
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Once set, later Dispose calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                m_Disposing = True
                m_StartSyncTimer.Stop()
                m_SendDefinitionChangesTimer.Stop()
                m_SendPanelDefinitionChangesTimer.Stop()
                Try
                    CType(m_ConnectionHome, IProtocolClient).DisconnectBlocking()
                Catch ex As Exception
                    sm_Logger.Trace("Error Disconnecting ConnectionHome:" & ex.Message)
                End Try
                m_ConnectionHome = Nothing

                ' The flag is raised before each Set so that the woken loop sees it on its next
                ' check; Join then waits out any command still being sent or processed.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_StopThreads = True
                    m_ThreadLocker.ExitWriteLock()
                End If
                m_ReceivePcpReset.Set()
                m_ReceivePcpThread.Join()
                m_SendPcpReset.Set()
                m_SendPcpThread.Join()

                For Each Client As IPcpClient In cm_PcpClients
                    RemoveHandler Client.Disconnected, AddressOf Client_Disconnected
                    RemoveHandler Client.ReceivedPcpCommand, AddressOf Client_ReceivedPcpCommand
                Next
                cm_PcpClients.Clear()
            End If

        End If
        ' Set even when disposing is False, so a later Dispose(True) skips the teardown.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Requests that the runtime not call a finalizer for this object once it has been
        ' disposed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Only "Ready" can be set. Accepted values are t, true or 1 and f, false or 0 in any case,
    ''' after CleanString. The name is returned only when the value actually changed; for example,
    ''' "TRUE" while Ready is False returns ["Ready"], and while already True returns an empty list.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        Dim l_ReturnList As New List(Of String)
        Dim l_StringVal As String
        Dim l_SetSuccess As Boolean
        l_SetSuccess = False

        l_StringVal = LwcpMessageProperty.CleanString(value)
        If String.Equals(PropertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
            Select Case l_StringVal.ToLower
                Case "t", "true", "1"
                    If Not Ready Then
                        Ready = True
                        l_SetSuccess = True
                    End If
                Case "f", "false", "0"
                    If Ready Then
                        Ready = False
                        l_SetSuccess = True
                    End If
            End Select
        End If

        If l_SetSuccess = True Then
            l_ReturnList.Add(PropertyName)
        End If

        Return l_ReturnList
    End Function

    ''' <summary>
    ''' Known names are answered here. A Boolean result is never Nothing, so the base lookup runs
    ''' only for names not matched above.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim l_PropVal As Object = Nothing

        If String.Equals(propertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = Ready
        ElseIf String.Equals(propertyName, "PfsInterpreter", StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = Me.PfsInterpreter
        ElseIf String.Equals(propertyName, PathfinderClassicEmulator.sm_LoginAccepted_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = LoginAccepted
        ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = Me.FriendlyName
        ElseIf String.Equals(propertyName, PathfinderClassicEmulator.sm_LastStarted_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = Me.LastStarted
        ElseIf String.Equals(propertyName, "Ping", StringComparison.OrdinalIgnoreCase) Then
            l_PropVal = Me.Ping
        End If

        If l_PropVal Is Nothing Then l_PropVal = MyBase.GetBasePropertyValueByName(propertyName)

        Return l_PropVal
    End Function

    ''' <summary>
    ''' Reading and writing go through the write lock with no time limit. The event is raised only
    ''' on a real change and outside the lock, so handlers may read Ready again.
    ''' </summary>
    Public Overridable Property Ready() As Boolean Implements Sap2.IManager.Ready
        Get
            Dim l_ReturnVal As Boolean = False

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then

                l_ReturnVal = m_Ready

                m_ThreadLocker.ExitReadLock()

            End If

            Return l_ReturnVal
        End Get
        Set(value As Boolean)
            Dim DoEvent As Boolean = False

            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) = True Then
                If Not m_Ready = value Then
                    m_Ready = value
                    DoEvent = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If DoEvent Then
                OnReadyStateChanged(New ReadyStateChangedEventArgs(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the interpreter under the read lock; do not call it while holding m_ThreadLocker's
    ''' write lock.
    ''' </summary>
    <SapSubObject()> _
    Public ReadOnly Property PfsInterpreter() As PfsInterpreter
        Get
            Dim l_PFcInterpreter As PfsInterpreter = Nothing
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                l_PFcInterpreter = m_PfsInterpreter
                m_ThreadLocker.ExitReadLock()
            End If
            Return l_PFcInterpreter
        End Get
    End Property

    ''' <summary>
    ''' Falls back to DateTimeOffset.MinValue only if the read lock cannot be taken.
    ''' </summary>
    Public ReadOnly Property LastStarted As DateTimeOffset
        Get
            Dim l_LastStarted As DateTimeOffset = DateTimeOffset.MinValue

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                l_LastStarted = m_LastStarted
                m_ThreadLocker.ExitReadLock()
            End If

            Return l_LastStarted
        End Get
    End Property

    ''' <summary>
    ''' A fixed reply, used as a liveness check.
    ''' </summary>
    <SapProperty(False, SapPropertyAttribute.SyntaxTypes.NoneDefined, False, False, "", False, "Used to test if service is alive.")> _
    Public ReadOnly Property Ping As String
        Get

            Return "Pong"
        End Get
    End Property

    ''' <summary>
    ''' The setter raises an event when the value changes, and on every False even without a change.
    ''' Example: two failed login replies raise LoginAcceptedChanged(False) twice, while two
    ''' successful ones raise True only once; each raise also pushes the value to the interpreter's
    ''' SapLoginState.
    ''' </summary>
    <SapProperty(False, SapPropertyAttribute.SyntaxTypes.NoneDefined)> _
    Public Property LoginAccepted As Boolean
        Get
            Dim l_ReturnVal As Boolean = False

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then

                l_ReturnVal = m_LoginAccepted

                m_ThreadLocker.ExitReadLock()

            End If

            Return l_ReturnVal
        End Get
        Set(value As Boolean)
            Dim DoEvent As Boolean = False

            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) = True Then
                If Not m_LoginAccepted = value OrElse Not value Then
                    m_LoginAccepted = value
                    DoEvent = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If DoEvent Then
                Me.PfsInterpreter.SapLoginState = value
                OnLoginAccepted(value)
            End If
        End Set
    End Property



    ''' <summary>
    ''' Set to True by CheckReadyForClientState; the setter raises ReadyForClientsChanged only on a
    ''' real change.
    ''' </summary>
    <SapProperty(False, SapPropertyAttribute.SyntaxTypes.NoneDefined)> _
    Public Property ReadyForClients As Boolean
        Get
            Dim l_ReturnVal As Boolean = False

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then

                l_ReturnVal = m_ReadyForClients

                m_ThreadLocker.ExitReadLock()

            End If

            Return l_ReturnVal
        End Get
        Set(value As Boolean)
            Dim DoEvent As Boolean = False

            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) = True Then
                If Not m_ReadyForClients = value Then
                    m_ReadyForClients = value
                    DoEvent = True
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            If DoEvent Then
                OnReadyForClientsChanged(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed id, consistent with the single instance addressed under its object name.
    ''' </summary>
    Public Overrides ReadOnly Property SapId As String
        Get
            Return "0"
        End Get
    End Property

End Class
