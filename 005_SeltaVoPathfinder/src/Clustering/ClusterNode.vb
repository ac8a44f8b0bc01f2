Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Net.Tcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.File
Imports System.Net
Imports System.Threading

Namespace Clustering

    ''' <summary>
    ''' Represents one cluster member and keeps its data in step with this node. It holds either an
    ''' in-process loop client (local node) or a TCP SapClient (remote node). Once connected, it
    ''' walks NodeState through a fixed chain: Step01 login, Step02/03 wait for all services to
    ''' load, Step03a read the remote load state, Step04 pull newer data, Step05 subscribe to
    ''' cluster changes, Step06 pull newer data again, then cross-check. Incoming changes are passed
    ''' to the owner through events, and LastSync records how far this node has caught up.
    ''' </summary>
    <SapObject()>
    Public Class ClusterNode

        Inherits ClusterItemBase
        Implements IDisposable

        ''' <summary>
        ''' Backing field for NodeState. Several methods read it directly and compare it with &lt;
        ''' or &gt;=, so the sync chain depends on the NodeStates values rising in step order.
        ''' </summary>
        Private m_NodeState As NodeStates
        Private m_ShuttingDown As Boolean

        ''' <summary>
        ''' DateTimeOffset.MinValue means no ping baseline yet. The ping timer sets the first
        ''' baseline, each Ping reply moves it forward, and ProcessConnectionLoss resets it so a new
        ''' connection starts with a fresh grace period.
        ''' </summary>
        Private m_LastPingResponse As DateTimeOffset
        ''' <summary>
        ''' Only moves forward through CheckAndUpdateNodeLastSync, and the LastSync setter caps
        ''' values that lie too far in the future.
        ''' </summary>
        Private m_LastSync As DateTimeOffset 'This should always be the time of the last "sync" message
        ''' <summary>
        ''' Last NodeState text reported by a remote node's primary object. Once it equals
        ''' SyncNewerChangesComplete, later reports are ignored so that Step04 is triggered only
        ''' once; m_RecycleConnectionTimer_Elapsed clears it for each new connection.
        ''' </summary>
        Private m_RemoteLoadState As String
        ''' <summary>
        ''' While True, ProcessReceivedMessage sends messages whose path contains the
        ''' BackupGenerator object name to HandleManualSyncBackupReturn instead of normal
        ''' processing.
        ''' </summary>
        Private m_RequestingBackup As Boolean
        ''' <summary>
        ''' An address of IPAddress.Any marks the office endpoint as unknown; the OfficeEndpoint
        ''' getter then derives a value instead of returning this one.
        ''' </summary>
        Private m_OfficeEndpoint As IPEndPoint

        ''' <summary>
        ''' Endpoint for the next reconnect. Each recycle switches it between AxiaEndpoint and
        ''' OfficeEndpoint, and a successful connection sets it back to AxiaEndpoint.
        ''' </summary>
        Private m_NextAttempt As IPEndPoint
        ''' <summary>
        ''' Becomes True on the first connect failure, the first connection loss, the first
        ''' SyncNewerChangesComplete, or the first-connect timeout, whichever comes first.
        ''' </summary>
        Private m_CompletedFirstAttempt As Boolean
        ''' <summary>
        ''' One-shot timeout (120000 ms) so CompletedFirstAttempt is still set if a connection
        ''' attempt never resolves; it is enabled only in StartConnection.
        ''' </summary>
        Private WithEvents m_FirstConnectTimer As Timers.Timer

        ''' <summary>
        ''' Tracks cross-check replies. Its CrossCheckIsComplete event moves the node to
        ''' SyncNewerChangesComplete, and ProcessConnectionLoss clears its responses.
        ''' </summary>
        Private WithEvents m_InternalCrossCheck As InternalCrossCheck
        Private WithEvents m_ClientConnection As ISapClient
        Private WithEvents m_RecycleConnectionTimer As Timers.Timer
        Private WithEvents m_PingTimer As Timers.Timer
        ''' <summary>
        ''' Holds loop-client messages while Cluster.MasterCluster.BufferInternalMessages is set,
        ''' and hands them back in order through its ProcessMessage event.
        ''' </summary>
        Private WithEvents m_InternalOrderedMessageQueue As SapOrderedMessageQueue

        ''' <summary>
        ''' These names are used both for property-change notifications and for lookups in
        ''' GetPropertyValueByName, so renaming one affects both paths.
        ''' </summary>
        Public Shared sm_IsLocal_PropertyName As String = "IsLocal"
        Public Shared sm_Online_PropertyName As String = "Online"
        Public Shared sm_NodeState_PropertyName As String = "NodeState"
        Public Shared sm_EventSystemIsPrimary_PropertyName As String = "EventSystemIsPrimary"
        Public Shared sm_LastSync_PropertyName As String = "LastSync"
        Public Shared sm_RequestingBackup_PropertyName As String = "RequestingBackup"
        Public Shared sm_OfficeEndpoint_PropertyName As String = "OfficeEndpoint"
        Public Shared sm_ConnectEndpoint_PropertyName As String = "ConnectEndpoint"
        Public Shared sm_CompletedFirstAttempt_PropertyName As String = "CompletedFirstAttempt"

        ''' <summary>
        ''' Path prefix of the ClusterManager object, built as its SAP object name, the id separator
        ''' and "0". ProcessChangeMessage never forwards changes whose path starts with it.
        ''' </summary>
        Public Shared sm_ClusterManagerObjectPath As String = SapObject.GetSapObjectNameByType(GetType(ClusterManager)) + LwcpMessageBase.GetIdSeparator + "0"

        Public Shared sm_AxiaEndpoint_PropertyName As String = "AxiaEndpoint"
        Public Shared sm_NodeName_PropertyName As String = "NodeName"

        ''' <summary>
        ''' Read once when the type is initialised; IsLocal compares each node's endpoint address
        ''' with this text.
        ''' </summary>
        Private Shared sm_LocalAxiaIp As String = MasterSettings.AxiaIP

        Protected Shared ReadOnly sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(ClusterNode).FullName)

        ''' <summary>
        ''' Transaction ids (Trxi) attached to outgoing requests so that ProcessReceivedMessage can
        ''' route the replies. They are compared as strings produced by ToString; in VB a leading
        ''' zero does not mean octal, so 04182018 is the number 4182018 and is sent as "4182018".
        ''' </summary>
        Public Const STEP_02_SERVICES_LOADCOMPLETE_TRXI As Integer = 10021993
        Public Const STEP_04_GET_NEWER_DATA As Integer = 12312015
        Public Const STEP_06_GET_NEWER_DATA_B As Integer = 04182018
        Public Const GET_SUB_NEWER_DATA As Integer = 09012017
        Public Const CLUSTER_CONSTRUCTOR_REQUEST_TRXI As Integer = 07181992

        ''' <summary>
        ''' Root device object. Ping and AllServicesLoaded requests target it, and
        ''' ProcessReceivedMessage handles replies on this path separately.
        ''' </summary>
        Public Const DEVICES_ROOT_PATH As String = "Devices#0"
        Public Const ALL_SERVICES_LOADED As String = "AllServicesLoaded"
        Public Const [PING] As String = "Ping"

        ''' <summary>
        ''' Property that marks a device-emulator reclaim. The match is a case-insensitive
        ''' comparison against the whole property string, so the "=True" part must be present.
        ''' </summary>
        Public Const [WIPEANDDELETE] As String = "WipeAndDelete=True"
        Public Const DEVICE_EMULATORS_PATH As String = "DeviceEmulators#0"

        ''' <summary>
        ''' Guards the node's fields. Every TryEnter call passes -1 (wait indefinitely), so it
        ''' returns True unless the lock throws. The default ReaderWriterLockSlim policy forbids
        ''' recursion, which is why nested property reads are done outside the lock.
        ''' </summary>
        Protected m_ThreadLocker As ReaderWriterLockSlim

        Sub New()
            ' Builds a node for this machine's own endpoint and host name from MasterSettings.
            Me.New(MasterSettings.AxiaIP, MasterSettings.LocalHostName)
        End Sub

        Sub New(axiaEndpoint As String, nodeName As String)
            MyBase.New()

            ' Parsed before the lock is taken; a value GetEndpoint cannot parse fails here, before
            ' any field is set.
            Dim finalAxiaEp As IPEndPoint = MasterSettings.GetEndpoint(axiaEndpoint)

            ' Created before any property is used, because every locked getter and setter relies
            ' on it.
            m_ThreadLocker = New ReaderWriterLockSlim()

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                m_InternalCrossCheck = New InternalCrossCheck
                m_ClientConnection = Nothing
                m_RequestingBackup = False

                ' m_NextAttempt starts at the node's own endpoint, so the first recycle reconnects
                ' there before it tries the office endpoint.
                m_AxiaEndpoint = finalAxiaEp
                m_NextAttempt = m_AxiaEndpoint
                ' Placeholder meaning "office endpoint unknown", recognised by its IPAddress.Any
                ' address.
                m_OfficeEndpoint = New IPEndPoint(IPAddress.Any, MasterSettings.DEFAULT_SAP_PORT)

                m_NodeName = nodeName

                ' The recycle timer and ping timer are created disabled. ProcessConnectionLoss
                ' enables the recycle timer, and a successful connection enables the ping timer.
                m_RecycleConnectionTimer = New Timers.Timer
                m_RecycleConnectionTimer.Interval = 10000
                m_RecycleConnectionTimer.Enabled = False

                m_ShuttingDown = False

                m_PingTimer = New Timers.Timer
                m_PingTimer.Interval = 10000
                m_PingTimer.Enabled = False
                m_LastPingResponse = DateTimeOffset.MinValue

                m_InternalOrderedMessageQueue = New SapOrderedMessageQueue

                m_LastSync = DateTimeOffset.MinValue

                cm_NewerSyncData = New ConcurrentQueue(Of SapMessage)
                m_RemoteLoadState = String.Empty

                m_CompletedFirstAttempt = False
                ' Created but not enabled; StartConnection enables it only while the first attempt
                ' is still pending.
                m_FirstConnectTimer = New Timers.Timer(120000)

                m_ThreadLocker.ExitWriteLock()

            End If

        End Sub

        Sub New(axiaEndpoint As String, nodeName As String, lastUpdate As DateTimeOffset)
            Me.New(axiaEndpoint, nodeName)
            ' Stores the persisted last-update time on the base class's ClusterData, which
            ' GenerateSap2InitMessages reports back.
            Me.ClusterData.LastUpdate = lastUpdate
        End Sub

        Sub New(axiaEndpoint As String, nodeName As String, lastUpdate As DateTimeOffset, lastSync As DateTimeOffset)
            Me.New(axiaEndpoint, nodeName, lastUpdate)
            ' Goes through the LastSync setter, so the future-time cap applies and LastSyncChanged
            ' is raised when the value differs from MinValue.
            Me.LastSync = lastSync
        End Sub

        Sub New(axiaEndpoint As String, nodeName As String, lastUpdate As DateTimeOffset, lastSync As DateTimeOffset, officeEndPoint As String)
            Me.New(axiaEndpoint, nodeName, lastUpdate, lastSync)

            ' Parsed outside the lock. It replaces the unknown-office placeholder that the chained
            ' constructor set.
            Dim finalOfficeEp As IPEndPoint = MasterSettings.GetEndpoint(officeEndPoint)

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                m_OfficeEndpoint = finalOfficeEp

                m_ThreadLocker.ExitWriteLock()


            End If

        End Sub

#Region "Events"
        ''' <summary>
        ''' Owners subscribe to these events. The change events carry the message plus this node's
        ''' IsLocal flag so handlers can tell where a change came from.
        ''' </summary>
        Public Event CreatedLocalLoopClient As EventHandler(Of AddRemoveLocalLoopClientEventArgs)
        Public Event ReceivedChangeMessageToProcess As EventHandler(Of ReceivedChangeMessageToProcessEventArgs)
        Public Event ForwardSet As EventHandler(Of ReceivedChangeMessageToProcessEventArgs)
        Public Event ForwardSubNew As EventHandler(Of ReceivedChangeMessageToProcessEventArgs)
        Public Event ClusterNodeNeedsWrite As EventHandler(Of ClusterNodeNeedsWriteEventArgs)
        Public Event LastSyncChanged As EventHandler(Of NodeSyncTimeChangedEventArgs)
        Public Event NodeCompletedFirstAttempt As EventHandler(Of EventArgs)

#Region "Event Handlers"
        ''' <summary>
        ''' Each On... method only raises its event with this node as sender; callers choose when a
        ''' change is worth reporting.
        ''' </summary>
        Private Sub OnCreatedLocalLoopClient(e As AddRemoveLocalLoopClientEventArgs)
            RaiseEvent CreatedLocalLoopClient(Me, e)
        End Sub
        Private Sub OnReceivedChangeMessageToProcess(e As ReceivedChangeMessageToProcessEventArgs)
            RaiseEvent ReceivedChangeMessageToProcess(Me, e)
        End Sub
        Private Sub OnClusterNodeNeedsWrite()
            RaiseEvent ClusterNodeNeedsWrite(Me, New ClusterNodeNeedsWriteEventArgs)
        End Sub
        Private Sub OnForwardSet(e As ReceivedChangeMessageToProcessEventArgs)
            RaiseEvent ForwardSet(Me, e)
        End Sub
        Private Sub OnForwardSubNew(e As ReceivedChangeMessageToProcessEventArgs)
            RaiseEvent ForwardSubNew(Me, e)
        End Sub
        Private Sub OnLastSyncChanged()
            RaiseEvent LastSyncChanged(Me, New NodeSyncTimeChangedEventArgs)
        End Sub
        Private Sub OnNodeCompletedFirstAttempt()
            RaiseEvent NodeCompletedFirstAttempt(Me, New EventArgs())
        End Sub
#End Region

#End Region

#Region "SapObject"

#Region "SapProperties"

        ''' <summary>
        ''' Decides whether this node is the current machine. If the address text equals the
        ''' configured local IP, only the port is compared with the master listen port. Otherwise
        ''' the host's IPv4 addresses are scanned for the address. Example: if the address matches
        ''' the local IP but the port differs, the result is False and no DNS lookup happens. Each
        ''' call may resolve DNS, so hot loops cache the result (see ProcessRequestedNewerSyncData).
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public ReadOnly Property IsLocal As Boolean
            Get
                Dim localComparer As String = Dns.GetHostName()
                Dim retVal As Boolean = False


                If (String.Equals(AxiaEndpoint.Address.ToString(), sm_LocalAxiaIp)) Then
                    If MasterSettings.sm_MasterListenPort = AxiaEndpoint.Port Then
                        retVal = True
                    End If
                Else

                    For Each tempItem As IPAddress In Dns.GetHostEntry(localComparer).AddressList
                        If tempItem.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                            If String.Equals(tempItem.ToString(), AxiaEndpoint.Address.ToString()) Then
                                retVal = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                Return retVal
            End Get
        End Property

        ''' <summary>
        ''' Returns Idle if the read lock cannot be entered. The setter raises a change notification
        ''' only on a real change, and the first move to SyncNewerChangesComplete also marks the
        ''' first attempt as complete.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property NodeState As NodeStates
            Get
                Dim retVal As NodeStates = NodeStates.Idle

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_NodeState

                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As NodeStates)
                Dim propChanged As Boolean = False

                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_NodeState <> value Then
                        m_NodeState = value
                        propChanged = True
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If

                If propChanged Then
                    ' Raised after the write lock is released, so handlers can read properties
                    ' without hitting the no-recursion rule.
                    Me.OnSapObjectPropertyChanged(sm_NodeState_PropertyName)

                    If CompletedFirstAttempt = False AndAlso value = NodeStates.SyncNewerChangesComplete Then
                        CompletedFirstAttempt = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' True when the cluster's ShouldExecuteOn for an empty key names this node. Only the
        ''' address text is compared, so the port plays no part.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public ReadOnly Property EventSystemIsPrimary As Boolean
            Get
                Dim eventIsPrimary As Boolean = False

                If Cluster.MasterCluster.ShouldExecuteOn(String.Empty) = AxiaEndpoint.Address.ToString Then
                    eventIsPrimary = True
                End If

                Return eventIsPrimary
            End Get
        End Property

        ''' <summary>
        ''' False when there is no connection or when reading Connected throws; the exception is
        ''' swallowed so status queries never fail.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public ReadOnly Property Online As Boolean
            Get
                Dim retVal As Boolean = False

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    Try

                        If m_ClientConnection IsNot Nothing Then
                            retVal = m_ClientConnection.Connected

                        End If
                    Catch ex As Exception

                    End Try

                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
        End Property

        ''' <summary>
        ''' Plain locked flag. Setting it does not raise a property-change notification.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public Property RequestingBackup As Boolean
            Get
                Dim retVal As Boolean = False

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_RequestingBackup
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal

            End Get
            Set(value As Boolean)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_RequestingBackup = value
                    m_ThreadLocker.ExitWriteLock()
                End If

            End Set
        End Property


        ''' <summary>
        ''' Derives the endpoint offices should use. If a real endpoint is stored, it is returned as
        ''' is. If the stored address is IPAddress.Any, a local node with a parseable
        ''' MasterSettings.OfficeIp gets that IP on the default SAP port; any other node gets Any on
        ''' that port.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property OfficeEndpoint As IPEndPoint
            Get
                Dim retVal As New IPEndPoint(IPAddress.Any, MasterSettings.DEFAULT_SAP_PORT)
                Dim tempIp As IPAddress
                ' IsLocal reads AxiaEndpoint, which takes a read lock, so it must be evaluated
                ' before the write lock below to avoid a recursive lock entry.
                Dim isLocalNode As Boolean = IsLocal


                tempIp = IPAddress.Any
                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    If m_OfficeEndpoint.Address.Equals(IPAddress.Any) = True Then
                        If isLocalNode = True AndAlso IPAddress.TryParse(MasterSettings.OfficeIp, tempIp) = True Then
                            retVal = New IPEndPoint(tempIp, MasterSettings.DEFAULT_SAP_PORT)
                        Else
                            retVal = New IPEndPoint(IPAddress.Any, MasterSettings.DEFAULT_SAP_PORT)
                        End If

                    Else
                        retVal = m_OfficeEndpoint
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If

                Return retVal


            End Get
        End Property

        ''' <summary>
        ''' Text for display: "Local" for this machine, otherwise the connection's remote URI, or
        ''' "None" when there is no connection or reading it throws.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property ConnectEndpoint As String
            Get
                Dim retVal As String
                Try
                    retVal = String.Empty

                    If IsLocal = True Then
                        retVal = "Local"
                    Else
                        If Connection IsNot Nothing Then
                            retVal = Connection.GetRemoteEndpointUri.ToString
                        Else
                            retVal = "None"
                        End If
                    End If
                Catch ex As Exception
                    retVal = "None"

                End Try

                Return retVal
            End Get
        End Property

        <FriendlyName()>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' For example, NodeName plus "_" plus the endpoint text in address:port form.
                Return NodeName + "_" + AxiaEndpoint.ToString
            End Get
        End Property

#End Region

        Private m_AxiaEndpoint As IPEndPoint
        Private m_NodeName As String

        ''' <summary>
        ''' Serves as the SAP object id, and SapId returns it as text, so two nodes with the same
        ''' address and port collide. It is Nothing only if the lock cannot be entered.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapObjectId()>
        Public ReadOnly Property AxiaEndpoint As IPEndPoint
            Get
                Dim retVal As IPEndPoint = Nothing

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_AxiaEndpoint
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property NodeName As String
            Get
                Dim retVal As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_NodeName
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
        End Property


#Region "SapSubObjects"
        ''' <summary>
        ''' Read without the lock. It stays Nothing until CreateConnection runs, and SendMessage
        ''' needs it to be set.
        ''' </summary>
        <SapSubObject()>
        Public ReadOnly Property Connection As ISapClient
            Get
                Return m_ClientConnection
            End Get
        End Property
#End Region

#End Region

#Region "SapId Functions"
        Public Overrides ReadOnly Property SapId As String
            Get
                Return AxiaEndpoint.ToString
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Unlocked flag. While True, connect and loss handlers skip state changes, login and
        ''' reconnect scheduling. ExecuteRemoval and Dispose set it.
        ''' </summary>
        Public Property ShuttingDown() As Boolean
            Get
                Return m_ShuttingDown
            End Get
            Set(value As Boolean)
                m_ShuttingDown = value
            End Set
        End Property

        ''' <summary>
        ''' The setter caps values more than 600 s ahead of now at the current time. Example: at
        ''' 12:00:00, a value of 12:15:00 is stored as 12:00:00, while 12:05:00 is stored unchanged.
        ''' LastSyncChanged is raised whenever the incoming value differs from the stored one, even
        ''' when it was capped.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property LastSync() As DateTimeOffset
            Get
                Dim retVal As DateTimeOffset = DateTimeOffset.MinValue

                If m_ThreadLocker.TryEnterReadLock(-1) Then

                    retVal = m_LastSync

                    m_ThreadLocker.ExitReadLock()

                End If

                Return retVal
            End Get
            Set(value As DateTimeOffset)
                Dim propChanged As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    If m_LastSync <> value Then
                        propChanged = True
                        If value > DateTimeOffset.Now.AddSeconds(600) Then
                            m_LastSync = DateTimeOffset.Now
                        Else
                            m_LastSync = value

                        End If
                    End If

                    m_ThreadLocker.ExitWriteLock()

                End If

                If propChanged Then
                    OnLastSyncChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting it True stops the first-connect timer and raises a property-change notification.
        ''' NodeCompletedFirstAttempt is raised on any change, including a change back to False.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property CompletedFirstAttempt As Boolean
            Get
                Dim retVal As Boolean = False

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = Me.m_CompletedFirstAttempt
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As Boolean)
                Dim propChanged As Boolean = False

                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Me.m_CompletedFirstAttempt <> value Then
                        propChanged = True
                        Me.m_CompletedFirstAttempt = value
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If

                If propChanged Then
                    If value = True Then
                        m_FirstConnectTimer.Enabled = False
                        OnSapObjectPropertyChanged(sm_CompletedFirstAttempt_PropertyName)
                    End If


                    OnNodeCompletedFirstAttempt()
                End If
            End Set
        End Property



#Region "Connection"


        ''' <summary>
        ''' Does nothing if a connection already exists. A local node gets a LocalLoopClient that
        ''' talks to the in-process interpreter, and CreatedLocalLoopClient lets the owner attach to
        ''' it. A remote node gets a SapClient to its endpoint. In both cases the receive handler is
        ''' wired here, because WithEvents covers only the connection events.
        ''' </summary>
        Public Sub CreateConnection()
            If Me.Connection Is Nothing Then
                If Me.IsLocal Then
                    Dim tempLocalCli = New Pathfinder.Internal.LocalLoopClient
                    AddHandler tempLocalCli.MessageRxFromSapInterpreter, AddressOf InternalConnection_MessageRxFromSapInterpreter
                    m_ClientConnection = tempLocalCli
                    OnCreatedLocalLoopClient(New AddRemoveLocalLoopClientEventArgs(tempLocalCli))
                Else

                    m_ClientConnection = New SapClient(m_AxiaEndpoint.Address, m_AxiaEndpoint.Port, Nothing)
                    AddHandler m_ClientConnection.MessageRx, AddressOf m_ClientConnection_MessageRx

                End If
            End If
        End Sub

        ''' <summary>
        ''' NodeState is set to Connecting before the connection exists. Results come back later
        ''' through ConnectedChanged or the loss handlers, not from this call.
        ''' </summary>
        Public Sub StartConnection()
            Me.NodeState = NodeStates.Connecting
            If Me.Connection Is Nothing Then
                CreateConnection()
            End If

            If CompletedFirstAttempt = False Then
                ' Arms the 120 s fallback only until the first attempt is complete; later
                ' reconnects rely on the recycle timer.
                m_FirstConnectTimer.Enabled = True
            End If

            m_ClientConnection.StartConnect()


            Me.OnSapObjectPropertyChanged(sm_ConnectEndpoint_PropertyName)

        End Sub

#End Region


#Region "Connection Events"


#Region "Client"
        ''' <summary>
        ''' On connect, the next reconnect target goes back to AxiaEndpoint, and unless shutting
        ''' down the node starts pinging and begins the Step01 chain. A disconnect reported here
        ''' only marks the first attempt as complete; reconnecting is left to the loss handlers.
        ''' </summary>
        Private Sub m_ClientConnection_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles m_ClientConnection.ConnectedChanged

            OnSapObjectPropertyChanged(sm_Online_PropertyName)

            If m_ClientConnection.Connected = True Then
                m_NextAttempt = AxiaEndpoint
                If m_ShuttingDown = False Then
                    NodeState = NodeStates.Connected
                    m_PingTimer.Enabled = True
                    Step01_Login()
                End If
            Else
                If CompletedFirstAttempt = False Then
                    CompletedFirstAttempt = True
                End If

            End If

        End Sub

        ''' <summary>
        ''' Disconnect, loss, refusal and timeout all go through ProcessConnectionLoss, so they
        ''' share one recovery path.
        ''' </summary>
        Private Sub m_ClientConnection_Connection_Disconnected(sender As Object, e As EventArgs) Handles m_ClientConnection.Connection_Disconnected
            Me.ProcessConnectionLoss()

        End Sub

        Private Sub m_ClientConnection_Connection_Lost(sender As Object, e As EventArgs) Handles m_ClientConnection.Connection_Lost
            Me.ProcessConnectionLoss()
        End Sub

        Private Sub m_ClientConnection_Connection_Refused(sender As Object, e As EventArgs) Handles m_ClientConnection.Connection_Refused
            Me.ProcessConnectionLoss()
        End Sub

        Private Sub m_ClientConnection_Connection_TimedOut(sender As Object, e As EventArgs) Handles m_ClientConnection.Connection_TimedOut
            Me.ProcessConnectionLoss()
        End Sub

        ''' <summary>
        ''' Messages from a remote node are processed at once on the receiving thread; anything that
        ''' is not a SapMessage is dropped.
        ''' </summary>
        Private Sub m_ClientConnection_MessageRx(sender As Object, e As IMessageReceivedEventArgs)
            Dim tempSapMessage As SapMessage = TryCast(e.Message, SapMessage)

            If tempSapMessage IsNot Nothing Then
                Me.ProcessReceivedMessage(tempSapMessage)
            End If

        End Sub

        ''' <summary>
        ''' Fires 120 s after StartConnection if nothing else has completed the first attempt. It
        ''' disables itself because a Timers.Timer repeats by default.
        ''' </summary>
        Private Sub m_FirstConnectTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_FirstConnectTimer.Elapsed
            m_FirstConnectTimer.Enabled = False

            If CompletedFirstAttempt = False Then
                CompletedFirstAttempt = True
            End If

        End Sub
#End Region

#Region "InternalConnection"

        ''' <summary>
        ''' Messages from the local interpreter. SyncNew is handled immediately; other messages are
        ''' queued when the cluster buffers internal messages, and processed directly otherwise.
        ''' </summary>
        Private Sub InternalConnection_MessageRxFromSapInterpreter(sender As Object, e As IMessageReceivedEventArgs)
            Dim tempSapMessage As SapMessage = TryCast(e.Message, SapMessage)

            If tempSapMessage IsNot Nothing Then

                If String.Equals(tempSapMessage.Operation, SapMessage.Operations.SyncNew) Then
                    'SyncNew messages are generated right before a locally connected cluster member is told to sub to the cluster objects, so
                    'we need to process them right away because there is no telling when (if at all) the cluster member will start to get
                    'subscription changes. Of note. in the case of not process this message, any SyncNew's that were created before a node
                    'was synch'ed to the cluster would effectively never get processed, because the only place SyncNew's are converted is right
                    'before cluster connection. This was typically fine if the node was a fresh load from a backup, since in that case no
                    'object creation typically occurs. But if the node had done an upgrade of an existing node, then the creation of objects
                    'would have occurred, but they would never have been forwarded to the cluster.
                    '*** NOTE: It is really only SynchronizedSelectListItem's that get SyncNew messages created ***
                    Me.ProcessLocalSyncNew(tempSapMessage)

                Else

                    If Cluster.MasterCluster.BufferInternalMessages Then
                        m_InternalOrderedMessageQueue.Add(New SapOrderedMessageQueueMessage(New MessageReceivedEventArgs(Of SapMessage)(tempSapMessage)))
                    Else
                        Me.ProcessReceivedMessage(tempSapMessage)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Receives messages back from the ordered queue in the order they were added and sends
        ''' them through the same path as unbuffered messages.
        ''' </summary>
        Private Sub m_InternalOrderedMessageQueue_ProcessMessage(sender As Object, e As OrderedMessageQueueProcessMessageEventArgs(Of SapOrderedMessageQueueMessage)) Handles m_InternalOrderedMessageQueue.ProcessMessage
            ProcessReceivedMessage(e.MessageToProcess.MessageEventArgs.TypedMessage)

        End Sub


#End Region

        ''' <summary>
        ''' Every 10 s, sends a Ping Get to Devices#0. While the node waits for services to load,
        ''' the same Get also asks for AllServicesLoaded, so the load state is polled again. The
        ''' first tick only sets the baseline. After that, more than three intervals without a reply
        ''' forces a disconnect. Example: with a 10000 ms interval and the last reply at t = 0, a
        ''' tick at t = 31 s sees 31000 &gt; 30000 and disconnects.
        ''' </summary>
        Private Sub m_PingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_PingTimer.Elapsed
            Dim newMessage As New SapMessage(SapMessage.Operations.Get, DEVICES_ROOT_PATH)
            newMessage.PropertyList.Add(PING)

            If (NodeState = NodeStates.CheckingAllServiceLoadState) Then
                newMessage.PropertyList.Add(ALL_SERVICES_LOADED)
            End If

            Me.SendMessage(newMessage)
            If m_LastPingResponse = DateTimeOffset.MinValue Then
                m_LastPingResponse = DateTimeOffset.Now
            Else
                Dim currDiff As TimeSpan = DateTimeOffset.Now - m_LastPingResponse

                If currDiff.TotalMilliseconds > (m_PingTimer.Interval * 3) Then
                    m_ClientConnection.Connection.DisconnectBlocking()

                End If
            End If
        End Sub

#End Region

#Region "Light connection functions"
        ''' <summary>
        ''' Last step of the sync chain. Reaching this state also sets CompletedFirstAttempt through
        ''' the NodeState setter.
        ''' </summary>
        Private Sub m_InternalCrossCheck_CrossCheckIsComplete(sender As Object, e As EventArgs) Handles m_InternalCrossCheck.CrossCheckIsComplete
            'Signify that the data SHOULD be in sync with this server node
            NodeState = NodeStates.SyncNewerChangesComplete

        End Sub

        ''' <summary>
        ''' Applies the office endpoint reported by a remote node. The string forms are compared so
        ''' an unchanged value causes no write. A value that cannot be parsed is logged and ignored.
        ''' A real change raises ClusterNodeNeedsWrite so the owner can persist it.
        ''' </summary>
        Private Sub SetOfficeEndpointFromRemote(value As String)
            Dim propChanged As Boolean = False
            Try
                Dim tempEp As IPEndPoint = File.MasterSettings.GetEndpoint(value)

                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If tempEp.ToString <> m_OfficeEndpoint.ToString Then
                        m_OfficeEndpoint = tempEp
                        propChanged = True
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Error updating remote cluster node office ip")

            End Try

            If propChanged Then
                OnClusterNodeNeedsWrite()
            End If

        End Sub



        ''' <summary>
        ''' Stops pinging, resets the ping baseline, and clears cross-check replies so a later
        ''' connection starts clean. Unless shutting down, it refreshes the event-system
        ''' notification, drops to Idle and arms the 10 s recycle timer, which drives the reconnect.
        ''' </summary>
        Private Sub ProcessConnectionLoss()
            m_PingTimer.Enabled = False

            If Me.CompletedFirstAttempt = False Then
                CompletedFirstAttempt = True
            End If

            m_LastPingResponse = DateTimeOffset.MinValue

            m_InternalCrossCheck.ClearResponses()

            If Me.m_ShuttingDown = False Then
                Me.CheckEventSystemState()
                Me.NodeState = NodeStates.Idle
                m_RecycleConnectionTimer.Enabled = True
            End If

        End Sub

        'This will start to sub to new subobjects when it sees a syncnew.
        Private Sub ProcessLocalSyncNew(message As SapMessage)
            ' Only for the local node and for paths ShouldRequestNewSubItems accepts. The request
            ' asks for the object and everything below it (MaxDepth -1) with LastUpdate >
            ' MinValue, which matches every dated item. It is tagged GET_SUB_NEWER_DATA so
            ' ProcessReceivedMessage can recognise the replies, and it is handed to the owner
            ' through ForwardSubNew rather than sent here.
            If Me.IsLocal AndAlso Me.ShouldRequestNewSubItems(message) Then
                Dim recencyFilter As SapMessageSystemItem = New SapMessageSystemItem(SapMessageSystemItem.Types.LastUpdate, DateTimeOffset.MinValue.ToSapDateTimeString(), ">")
                Dim newClusterMessage As SapMessage = New SapMessage(SapMessage.Operations.Get, message.ObjectPath)

                newClusterMessage.PropertyList.Add(ClusterItemBase.sm_Constructor_Request)
                newClusterMessage.SystemItem_MaxDepth = -1
                newClusterMessage.SystemItem_ShowCluster = True


                newClusterMessage.SystemItemList.Add(recencyFilter)
                newClusterMessage.SystemItem_ContainsProp = True
                newClusterMessage.SystemItem_Done = True
                newClusterMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, GET_SUB_NEWER_DATA.ToString))

                OnForwardSubNew(New ReceivedChangeMessageToProcessEventArgs(newClusterMessage, True))

            End If

        End Sub

        ''' <summary>
        ''' Examples (case-insensitive): "LogicFlows#0.Flow#1" gives True;
        ''' "LogicFlows#0.Flow#1.RelayInput#2" gives False; a Routers#0 path containing
        ''' ".AxiaGpioSource#" gives False; any path outside LogicFlows#0 and Routers#0 gives False.
        ''' </summary>
        Private Function ShouldRequestNewSubItems(message As SapMessage) As Boolean
            'Requesting new sub items should be attached to the subscribe done on the object itself. If the object
            'has nothing below itself in the path, then there is already a "Sap2+ message to be sent. In those cases
            'we don't need to do anything here, as the subscribe of any lower objects will come in on their own.

            ' Things ending in ObjectTranslator#<id>, RelayInput#<id>, etc... should NOT request sub's. They will simply
            'come along with the object to which they are attached to.
            Dim retVal As Boolean

            If message.ObjectPath.StartsWith("LogicFlows#0", StringComparison.OrdinalIgnoreCase) Then
                retVal = True

                'Special Use Cases
                If message.ObjectPath.IndexOf(".ListTranslator#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".ObjectTranslator#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".LogicInput#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".MathInput#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".PassThruInput#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".RelayInput#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                End If


            ElseIf message.ObjectPath.StartsWith("Routers#0", StringComparison.OrdinalIgnoreCase) Then

                retVal = True

                If message.ObjectPath.IndexOf(".AxiaAudioSource#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".AxiaAudioDestination#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".AxiaAudioBackfeedSource#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".AxiaGpioSource#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".AxiaGpioDestination#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                ElseIf message.ObjectPath.IndexOf(".VirtualBaseIo#", StringComparison.OrdinalIgnoreCase) > -1 Then
                    retVal = False
                End If
            Else
                retVal = False
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Collects the reply messages for a Step04 or Step06 request until the one marked Done
        ''' arrives. It is then replaced by a new queue so the next batch starts empty.
        ''' </summary>
        Private cm_NewerSyncData As ConcurrentQueue(Of SapMessage)

        ''' <summary>
        ''' The presubscribe flag tells apart Step04 replies (True) and Step06 replies (False), and
        ''' selects which state the batch is processed under.
        ''' </summary>
        Private Sub ProcessRequestedNewerSyncDataMessage(message As SapMessage, presubscribe As Boolean)
            cm_NewerSyncData.Enqueue(message)

            If message.SystemItem_Done Then
                'If this is the last SetExpanded message, then we can process the changes
                ProcessRequestedNewerSyncData(presubscribe)
            End If
        End Sub

        ''' <summary>
        ''' Acknowledges a message only if it carries a LastUpdate, echoing that value so the sender
        ''' can match the ack.
        ''' </summary>
        Private Sub ReturnSyncAck(message As SapMessage)
            If message.SystemItem_LastUpdate <> String.Empty Then
                Dim ackMessage As New SapMessage(SapMessage.Operations.SyncAck, message.ObjectPath)
                ackMessage.SystemItem_LastUpdate = message.SystemItem_LastUpdate
                SendMessage(ackMessage)
            End If

        End Sub

        ''' <summary>
        ''' Moves LastSync forward only to a newer, parseable LastUpdate. On a remote node that has
        ''' not yet reached SyncNewerChangesComplete, only Step04 or Step06 replies may move it, so
        ''' partial data cannot advance the sync mark early. On remote nodes any other operation is
        ''' acknowledged even if it was not newer. Example: LastSync 10:00 and a reply at 10:05
        ''' tagged Step04 moves it to 10:05, but an untagged change at 10:05 during that phase does
        ''' not.
        ''' </summary>
        Private Sub CheckAndUpdateNodeLastSync(message As SapMessage)
            If message.SystemItem_LastUpdate <> String.Empty Then
                Dim lastUpdateDate As DateTimeOffset

                If SapMessage.TryParseDateTime(message.SystemItem_LastUpdate, True, False, lastUpdateDate) Then

                    If lastUpdateDate.CompareTo(Me.LastSync) > 0 Then
                        'Until a node has finished its first synchronization, only the responses to the
                        'newer-data requests move LastSync forward.
                        If m_NodeState < NodeStates.SyncNewerChangesComplete AndAlso Me.IsLocal = False Then
                            Dim trxiItem As ILwcpMessageSystemItem = message.GetSystemItemByName(SapMessageSystemItem.Types.Trxi)

                            If trxiItem IsNot Nothing Then
                                If String.Equals(trxiItem.Value, STEP_04_GET_NEWER_DATA.ToString) OrElse
                                    String.Equals(trxiItem.Value, STEP_06_GET_NEWER_DATA_B.ToString) Then
                                    Me.LastSync = lastUpdateDate

                                End If
                            End If

                        Else
                            Me.LastSync = lastUpdateDate

                        End If

                    End If

                    If Not String.Equals(message.Operation, SapMessage.Operations.SyncAck) AndAlso Not String.Equals(message.Operation, SapMessage.Operations.Ack) AndAlso Not IsLocal Then
                        ReturnSyncAck(message)

                    End If

                End If

            End If
        End Sub

        Private Sub ProcessRequestedNewerSyncData(presubscribe As Boolean)
            ' States only move forward here, so a late batch cannot move a node back from a later
            ' phase.
            If presubscribe Then
                If m_NodeState < NodeStates.ProcessingNewerChanges Then
                    Me.NodeState = NodeStates.ProcessingNewerChanges
                End If
            Else
                If m_NodeState < NodeStates.ProcessingNewerChangesPost Then
                    Me.NodeState = NodeStates.ProcessingNewerChangesPost
                End If
            End If


            ' Sorted by the LastUpdate text so older changes apply before newer ones, which relies
            ' on the SAP time format sorting in time order.
            Dim sortedList As List(Of SapMessage) = cm_NewerSyncData.OrderBy(Function(item) item.SystemItem_LastUpdate).ToList
            cm_NewerSyncData = New ConcurrentQueue(Of SapMessage)

            ' IsLocal may resolve DNS, so it is read once for the whole batch. Remote nodes apply
            ' each change; the local node only advances LastSync.
            Dim tempIsLocal As Boolean = IsLocal

            For Each tempMessage As SapMessage In sortedList
                Try
                    If Not tempIsLocal Then
                        ProcessSyncMessage(tempMessage)
                    Else
                        CheckAndUpdateNodeLastSync(tempMessage)

                    End If
                Catch ex As Exception
                    ' A failing message is logged and skipped so the rest of the batch still
                    ' applies.
                    sm_Logger.Log(NLog.LogLevel.Error, "ClusterNode ProcessRequestedNewerSyncData message failed:" + tempMessage.ToMessageString + ": " + ex.Message + ":" + ex.StackTrace)

                End Try

            Next

            ' After the Step04 batch, the chain subscribes (Step05) and asks again for newer data
            ' (Step06) to catch changes made during the subscribe. After the Step06 batch, it
            ' moves on to the cross-check.
            If presubscribe AndAlso NodeState = NodeStates.ProcessingNewerChanges Then
                Step05_SubscribeToClusterChanges()
                Step06_GetDataLaterThanLastSync()

            ElseIf presubscribe = False AndAlso NodeState = NodeStates.ProcessingNewerChangesPost Then
                Me.NodeState = NodeStates.CrossCheckInternalObjects

            End If
        End Sub

        Private Sub ProcessSyncMessage(message As SapMessage)
            ' A shallow copy keeps the original operation for CheckAndUpdateNodeLastSync, which
            ' decides from that operation whether to send an acknowledgement.
            Dim forwardMessage As SapMessage = message.ShallowCopy
            forwardMessage.Operation = SapMessage.Operations.Sync

            OnReceivedChangeMessageToProcess(New ReceivedChangeMessageToProcessEventArgs(forwardMessage, IsLocal))
            CheckAndUpdateNodeLastSync(message)

        End Sub

#End Region

#Region "Backup Generation"

        ''' <summary>
        ''' Static locals keep their values between calls for this instance, because the backup
        ''' state and the backup file name may arrive in separate messages. Failed clears both and
        ''' ends the request. Succeeded with a known file name starts the download and restore, then
        ''' clears both and ends the request.
        ''' </summary>
        Private Sub HandleManualSyncBackupReturn(message As SapMessage)
            Static lastState As String
            Static lastBackupFullFile As String

            'When an object is created the objects should be pre-subscribed to it along with its children.
            'the same as for a flowchart.

            'The object should get back the BackupState and the fully qualified BackupFile
            Dim propertyList As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList

            If propertyList.ContainsKey(BackupGenerator.sm_BackupState_PropertyName) Then
                Dim tempProp As SapMessageProperty = propertyList.Item(BackupGenerator.sm_BackupState_PropertyName)
                lastState = tempProp.Value

                If tempProp.Value = BackupState.Failed.ToString Then
                    lastState = String.Empty
                    lastBackupFullFile = String.Empty
                    RequestingBackup = False
                End If

            End If

            If propertyList.ContainsKey(BackupGenerator.sm_LastBackupFile_PropertyName) Then
                Dim tempProp As SapMessageProperty = propertyList.Item(BackupGenerator.sm_LastBackupFile_PropertyName)
                ' Only the file name is kept, because the download URL and the local target folder
                ' are built from it.
                lastBackupFullFile = System.IO.Path.GetFileName(tempProp.Value)
            End If

            If lastState = BackupState.Succeeded.ToString AndAlso lastBackupFullFile <> String.Empty Then
                'Download, load, and kick off the config restore
                RetrieveBackupAndRestore(lastBackupFullFile)

                lastState = String.Empty
                lastBackupFullFile = String.Empty
                RequestingBackup = False

            End If
        End Sub

        ''' <summary>
        ''' Only file names containing "clustersync_" are accepted. The file is downloaded over HTTP
        ''' from the node's address into the backups folder using the cluster admin credentials. On
        ''' success, a Set asks the remote BackupGenerator to remove its copy, and then the restore
        ''' program is started. Returns False if any step fails.
        ''' </summary>
        Private Function RetrieveBackupAndRestore(fileName As String) As Boolean
            Dim tempFully As String = System.IO.Path.Combine(MasterSettings.sm_BackupsFolder, fileName)
            Dim retVal As Boolean = False

            If fileName.Contains("clustersync_") Then
                Dim cli As New WebClient()

                Try
                    cli.Credentials = New NetworkCredential(ClusterJoinEngine.sm_ClusterAdminUserName, ClusterManager.GetClusterUserPassword)
                    cli.DownloadFile("http://" + AxiaEndpoint.Address.ToString + "/backups/" + fileName, tempFully)
                    retVal = True
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "ClusterNode backup download failed:" + fileName + ": " + ex.Message)
                    retVal = False
                End Try

                If retVal = True Then
                    Dim tempMessage As New SapMessage(SapMessage.Operations.Set, ClusterJoinEngine.GetBackupGeneratorObjectPath)
                    tempMessage.PropertyList.Add(New SapMessageProperty(BackupGenerator.sm_RemoveBackup_PropertyName, fileName).ToString)

                    SendMessage(tempMessage)

                    ' The path is wrapped in double quotes inside the argument string, so a path
                    ' that itself contains a quote is refused.
                    If System.IO.File.Exists(tempFully) AndAlso tempFully.IndexOf(""""c) < 0 Then
                        Dim startInfo As New ProcessStartInfo
                        With startInfo
                            ' On Linux the restore script runs through setsid so it is detached
                            ' from this process's session.
                            If MasterSettings.sm_EnvironmentIsLinux Then
                                .FileName = "/usr/bin/setsid"
                                .Arguments = "/srv/www/shell/restore_pfcore.sh """ + tempFully + """ False"

                            Else
                                .FileName = "notepad.exe"

                            End If

                            .UseShellExecute = False
                            .RedirectStandardError = False
                            .RedirectStandardOutput = False
                        End With

                        Dim tempProcess As New Process
                        tempProcess.StartInfo = startInfo

                        ' Start failures are caught and reported through the return value; the
                        ' restore process is not waited on.
                        Try
                            tempProcess.Start()
                            retVal = True
                        Catch ex As Exception
                            retVal = False
                        End Try

                    Else
                        retVal = False
                    End If

                End If

            Else
                retVal = False

            End If

            Return retVal
        End Function
#End Region

        ''' <summary>
        ''' Dispatches in a fixed order. First comes the backup reply, the Devices#0 load state and
        ''' ping, and the remote node's primary object state. Then SyncAck updates LastSync. Then
        ''' replies are routed by their Trxi tag. Last come WipeAndDelete and cluster-change New,
        ''' Indi and Led. Each stage runs only while processed is still False, so a message is
        ''' handled by at most one Trxi or change handler.
        ''' </summary>
        Public Sub ProcessReceivedMessage(message As SapMessage)
            Dim processed As Boolean = False
            Dim propertyList As Dictionary(Of String, SapMessageProperty)
            Dim tempprop As SapMessageProperty = Nothing

            If message IsNot Nothing Then

                ' IndexOf must be greater than 0, so the BackupGenerator name has to appear after
                ' the start of the path, not at index 0.
                If RequestingBackup AndAlso message.ObjectPath.IndexOf(SapObject.GetSapObjectNameByType(GetType(BackupGenerator)), 0, StringComparison.OrdinalIgnoreCase) > 0 Then
                    HandleManualSyncBackupReturn(message)

                ElseIf String.Equals(message.ObjectPath, DEVICES_ROOT_PATH, StringComparison.OrdinalIgnoreCase) Then
                    propertyList = message.GetPropertyList()

                    processed = Step03_CheckServicesLoadComplete(message)

                    If propertyList.ContainsKey(PING) Then
                        m_LastPingResponse = DateTimeOffset.Now

                        ' A reply holding only Ping is fully handled here. Ping plus other
                        ' properties falls through to later stages.
                        If propertyList.Count = 1 Then
                            processed = True
                        End If
                    End If

                ElseIf String.Equals(message.ObjectPath, PrimaryObjectPath, StringComparison.OrdinalIgnoreCase) AndAlso IsLocal = False AndAlso NodeState = NodeStates.AllServicesLoaded Then
                    ' Step04 starts only when the remote node reports it has itself finished
                    ' syncing, so this node never pulls data from a half-synced peer.
                    If m_RemoteLoadState.Equals(NodeStates.SyncNewerChangesComplete.ToString(), StringComparison.OrdinalIgnoreCase) = False AndAlso SapMessageExtensions.TryGetProperty(message, sm_NodeState_PropertyName, tempprop) Then
                        m_RemoteLoadState = tempprop.Value

                        If m_RemoteLoadState.Equals(NodeStates.SyncNewerChangesComplete.ToString(), StringComparison.OrdinalIgnoreCase) Then
                            Step04_GetDataLaterThanLastSync()
                        End If

                    End If

                    If SapMessageExtensions.TryGetProperty(message, sm_OfficeEndpoint_PropertyName, tempprop) Then
                        SetOfficeEndpointFromRemote(tempprop.Value)

                    End If
                End If

                'This address operations that DON'T fall within the Devices or Allservices path
                If String.Equals(message.Operation, SapMessage.Operations.SyncAck, StringComparison.OrdinalIgnoreCase) Then
                    CheckAndUpdateNodeLastSync(message)
                    processed = True
                End If

                ' Trxi routing: Step04 and Step06 replies are batched, constructor replies are
                ' expanded, GET_SUB_NEWER_DATA replies are applied on remote nodes, and
                ' cross-check replies update the cross-check and are also applied on remote nodes.
                If processed = False Then
                    Dim tempItem As ILwcpMessageSystemItem = message.GetSystemItemByName(SapMessageSystemItem.Types.Trxi)

                    If tempItem IsNot Nothing Then
                        If String.Equals(tempItem.Value, STEP_04_GET_NEWER_DATA.ToString) Then
                            ProcessRequestedNewerSyncDataMessage(message, True)
                            processed = True

                        ElseIf String.Equals(tempItem.Value, STEP_06_GET_NEWER_DATA_B.ToString) Then
                            ProcessRequestedNewerSyncDataMessage(message, False)
                            processed = True

                        ElseIf String.Equals(tempItem.Value, CLUSTER_CONSTRUCTOR_REQUEST_TRXI.ToString) Then
                            SendInitFromConstructorResponse(message)
                            processed = True

                        ElseIf String.Equals(tempItem.Value, GET_SUB_NEWER_DATA.ToString) Then
                            If Me.IsLocal = False Then
                                ProcessSyncMessage(message)
                            End If
                            processed = True

                        ElseIf m_InternalCrossCheck.IsCrossCheckId(tempItem.Value) Then
                            m_InternalCrossCheck.ProcessCrossCheckIdMessage(message)
                            If Me.IsLocal = False Then
                                ProcessSyncMessage(message)
                            End If

                            processed = True

                        End If
                    End If
                End If

                If processed = False Then
                    ' A WipeAndDelete does not need the cluster-changes flag to be handled here.
                    If message.ObjectPath.StartsWith(DEVICE_EMULATORS_PATH) AndAlso message.PropertyList.Contains(WIPEANDDELETE, StringComparer.OrdinalIgnoreCase) Then
                        'WipeAndDelete messages should always be processed as the external cluster node handles deletion events
                        ProcessChangeMessage(message)
                    ElseIf message.SystemItem_ClusterChanges Then

                        If String.Equals(message.Operation, SapMessage.Operations.[New], StringComparison.OrdinalIgnoreCase) Then
                            ProcessAdditionMessage(message)

                        ElseIf String.Equals(message.Operation, SapMessage.Operations.Indi, StringComparison.OrdinalIgnoreCase) Then
                            ProcessChangeMessage(message)

                        ElseIf String.Equals(message.Operation, SapMessage.Operations.Led, StringComparison.OrdinalIgnoreCase) Then
                            ProcessDeletionMessage(message)

                        End If

                    End If

                End If

            End If
        End Sub
        Public Overrides Sub ExecuteRemoval()
            ' Set before the base removal so connection events raised during teardown do not
            ' restart login or reconnects.
            m_ShuttingDown = True
            MyBase.ExecuteRemoval()
        End Sub

#Region "NodeExecutionPaths"

        ''' <summary>
        ''' Only remote nodes need a login, because the local loop client talks to the in-process
        ''' interpreter directly. Both kinds go on to Step02.
        ''' </summary>
        Private Sub Step01_Login()
            If Not Me.IsLocal Then
                Me.NodeState = NodeStates.LoggingIn
                Dim newLoginMessage As New SapMessage(SapMessage.Operations.Login, ClusterJoinEngine.sm_ClusterAdminUserName)
                newLoginMessage.PropertyList.Add(ClusterManager.GetClusterUserPassword)
                Me.SendMessage(newLoginMessage)
            End If

            Step02_WaitForServicesLoadComplete()

        End Sub

        ''' <summary>
        ''' The Sub delivers later changes of AllServicesLoaded, and the tagged Get asks for the
        ''' current value. Both replies reach Step03 through the Devices#0 branch of
        ''' ProcessReceivedMessage.
        ''' </summary>
        Private Sub Step02_WaitForServicesLoadComplete()
            Me.NodeState = NodeStates.CheckingAllServiceLoadState

            Dim newAllSubMessage As New SapMessage(SapMessage.Operations.Sub, DEVICES_ROOT_PATH)
            newAllSubMessage.PropertyList.Add(ALL_SERVICES_LOADED)
            Me.SendMessage(newAllSubMessage)

            Dim newGetMessage As New SapMessage(SapMessage.Operations.Get, DEVICES_ROOT_PATH)
            newGetMessage.PropertyList.Add(ALL_SERVICES_LOADED)
            newGetMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, STEP_02_SERVICES_LOADCOMPLETE_TRXI.ToString))
            Me.SendMessage(newGetMessage)

        End Sub


        ''' <summary>
        ''' Returns True only when the node was waiting and AllServicesLoaded is "True"
        ''' (case-insensitive). The local node then goes straight to Step04, and a remote node first
        ''' checks its own sync state (Step03a).
        ''' </summary>
        Private Function Step03_CheckServicesLoadComplete(message As SapMessage) As Boolean
            Dim retVal As Boolean = False
            Dim propertyList As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList()

            If Me.NodeState = NodeStates.CheckingAllServiceLoadState AndAlso propertyList.ContainsKey(ALL_SERVICES_LOADED) Then
                Dim tempValue As String = propertyList.Item(ALL_SERVICES_LOADED).Value

                If String.Equals(tempValue, Boolean.TrueString, StringComparison.OrdinalIgnoreCase) Then
                    Me.NodeState = NodeStates.AllServicesLoaded

                    If Me.IsLocal Then
                        Step04_GetDataLaterThanLastSync()
                    Else
                        Step03a_GetRemoteNodeLoadState()
                    End If

                    retVal = True

                End If
            End If

            Return retVal
        End Function

        Private Sub Step03a_GetRemoteNodeLoadState()
            ' The Sub makes the remote node push NodeState changes, and the Get fetches the
            ' current properties; both replies reach the primary-object branch of
            ' ProcessReceivedMessage.
            Dim getMessage As New SapMessage(SapMessage.Operations.Sub, PrimaryObjectPath)
            Dim setMessage As New SapMessage(SapMessage.Operations.Get, PrimaryObjectPath)

            'The first sub will trigger a node state change event on the remote
            SendMessage(getMessage)

            'The get will start the trigger the sap subobject property list
            SendMessage(setMessage)

        End Sub

        ''' <summary>
        ''' Sets the Requesting state and builds a Get on "_" that asks for constructor data at
        ''' unlimited depth for items whose LastUpdate is newer than LastSync, as one
        ''' Done-terminated batch.
        ''' </summary>
        Private Function GetMessageForLaterThanLastSync(ispost As Boolean) As SapMessage

            If ispost = False Then
                Me.NodeState = NodeStates.RequestingNewerChanges
            Else
                Me.NodeState = NodeStates.RequestingNewerChangesPost

            End If

            Dim lastUpdateRecency As New SapMessageSystemItem(SapMessageSystemItem.Types.LastUpdate, Me.LastSync.ToSapDateTimeString(), ">")

            Dim newNewerDataMessage As New SapMessage(SapMessage.Operations.Get, "_", New String() {ClusterItemBase.sm_Constructor_Request}.ToList)
            newNewerDataMessage.SystemItem_MaxDepth = -1
            newNewerDataMessage.SystemItem_ShowCluster = True
            newNewerDataMessage.SystemItemList.Add(lastUpdateRecency)
            newNewerDataMessage.SystemItem_ContainsProp = True
            newNewerDataMessage.SystemItem_Done = True

            Return newNewerDataMessage

        End Function

        ''' <summary>
        ''' Step04 *** 
        ''' </summary>
        ''' <remarks>Things from the remote node</remarks>
        Private Sub Step04_GetDataLaterThanLastSync()
            ' The state guard stops a second Step04 request when more than one path triggers it.
            If m_NodeState < NodeStates.RequestingNewerChanges Then
                Dim newNewerDataMessage As SapMessage = GetMessageForLaterThanLastSync(False)
                newNewerDataMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, STEP_04_GET_NEWER_DATA.ToString))

                Me.SendMessage(newNewerDataMessage)
            End If
        End Sub

        ''' <summary>
        ''' Step06 ***
        ''' </summary>
        ''' <remarks>Generally this will be things that occured on the remote node during step05. Things from step04 should come down during this time, too.</remarks>
        Private Sub Step06_GetDataLaterThanLastSync()
            'Things from the remote node
            If m_NodeState < NodeStates.RequestingNewerChangesPost Then
                Dim newNewerDataMessage As SapMessage = GetMessageForLaterThanLastSync(True)
                newNewerDataMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, STEP_06_GET_NEWER_DATA_B.ToString))

                Me.SendMessage(newNewerDataMessage)

            End If

        End Sub

        ''' <summary>
        ''' Subscribes to all objects at unlimited depth with cluster changes flagged, which feeds
        ''' the New, Indi and Led handling in ProcessReceivedMessage. A second subscription watches
        ''' device emulators for WipeAndDelete.
        ''' </summary>
        Private Sub Step05_SubscribeToClusterChanges()
            'Subscribe to changes happening on the node directly (to handle the creation of new system objects)
            Me.NodeState = NodeStates.SubscribingToClusterChanges

            Dim clusterNodeSub As New SapMessage(SapMessage.Operations.Sub, SapMessage.GetObjectSeparator)
            clusterNodeSub.SystemItem_MaxDepth = -1
            clusterNodeSub.SystemItem_ClusterChanges = True
            Me.SendMessage(clusterNodeSub)

            'Subscribe to the device reclaim service
            clusterNodeSub = New SapMessage(SapMessage.Operations.Sub, DEVICE_EMULATORS_PATH)
            clusterNodeSub.SystemItem_MaxDepth = -1

            clusterNodeSub.PropertyList.Add(WIPEANDDELETE)

            Me.SendMessage(clusterNodeSub)

        End Sub
#End Region

#Region "IClusterNodeLink"

        ''' <summary>
        ''' A remote node's cluster change is forwarded to the owner and advances LastSync unless it
        ''' lies under the ClusterManager path. A remote WipeAndDelete without the flag is forwarded
        ''' the same way. The local node only advances LastSync.
        ''' </summary>
        Private Sub ProcessChangeMessage(message As SapMessage)
            Dim clmStartsWithDirectorPath As Boolean = message.ObjectPath.StartsWith(sm_ClusterManagerObjectPath)

            If message.SystemItem_ClusterChanges AndAlso Not clmStartsWithDirectorPath AndAlso Not Me.IsLocal Then
                OnReceivedChangeMessageToProcess(New ReceivedChangeMessageToProcessEventArgs(message, Me.IsLocal))
                CheckAndUpdateNodeLastSync(message)

            ElseIf message.SystemItem_ClusterChanges = False AndAlso Not clmStartsWithDirectorPath AndAlso Not Me.IsLocal AndAlso message.ObjectPath.StartsWith(DEVICE_EMULATORS_PATH) AndAlso message.PropertyList.Contains(WIPEANDDELETE, StringComparer.OrdinalIgnoreCase) Then
                'WipeAndDelete messages should always be processed as the external cluster node handles deletion events
                OnReceivedChangeMessageToProcess(New ReceivedChangeMessageToProcessEventArgs(message, Me.IsLocal))
                CheckAndUpdateNodeLastSync(message)

            ElseIf Me.IsLocal Then
                CheckAndUpdateNodeLastSync(message)

            End If

        End Sub

        Private Sub ProcessAdditionMessage(message As SapMessage)
            ' A New notice carries no data, so the node asks for the object's constructor. The
            ' reply, tagged CLUSTER_CONSTRUCTOR_REQUEST_TRXI, goes to
            ' SendInitFromConstructorResponse. Quiet additions and the local node are skipped.
            If Not message.SystemItem_ClusterQuiet AndAlso Not Me.IsLocal Then 'Currently, additions come from the actual piece of data
                Dim newClusterMessage As New SapMessage(SapMessage.Operations.Get, message.ObjectPath)
                newClusterMessage.PropertyList.Add(ClusterItemBase.sm_Constructor_Request)
                newClusterMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, CLUSTER_CONSTRUCTOR_REQUEST_TRXI.ToString))
                Me.SendMessage(newClusterMessage)

            End If
        End Sub

        Private Sub ProcessDeletionMessage(message As SapMessage)
            ' Deletions marked quiet or no-sync are not forwarded, so deletions applied through
            ' sync are not passed back out.
            If Not message.SystemItem_ClusterQuiet AndAlso Not message.SystemItem_ClusterNoSync AndAlso Not Me.IsLocal Then
                OnReceivedChangeMessageToProcess(New ReceivedChangeMessageToProcessEventArgs(message, Me.IsLocal))
                'The Message Should Go Out Unfiltered
                CheckAndUpdateNodeLastSync(message)
            ElseIf Me.IsLocal Then
                CheckAndUpdateNodeLastSync(message)

            End If
        End Sub

        ''' <summary>
        ''' The constructor property holds several SAP messages as text. They are parsed and each is
        ''' marked quiet so applying it does not echo back to the cluster. A single "Active=True"
        ''' Set on a Process#0 path is held back and applied later. Each failing message is logged
        ''' and skipped.
        ''' </summary>
        Private Sub SendInitFromConstructorResponse(constructorResponse As SapMessage)
            Dim propertyList As Dictionary(Of String, SapMessageProperty) = constructorResponse.GetPropertyList
            Dim messagesToProcess As List(Of SapMessage)
            Dim tempValue As String

            If propertyList.ContainsKey(sm_Constructor_Request) Then
                Dim tempProp As SapMessageProperty = propertyList.Item(sm_Constructor_Request)
                tempValue = tempProp.Value

                ' Appends CR LF so ParseMultiple treats the last message as complete rather than
                ' leaving it as leftover.
                Dim tempMessage As String = tempValue + Chr(13) + Chr(10)

                Dim lwcpMessagesLeftOver As ParsingLeftover = Nothing

                messagesToProcess = SapMessage.ParseMultiple(tempMessage, lwcpMessagesLeftOver)

                'messagesToProcess is now a list of SapMessages
                For Each subItem As SapMessage In messagesToProcess
                    Try
                        subItem.SystemItem_ClusterQuiet = True

                        If subItem.ObjectPath.EndsWith("Process#0", StringComparison.OrdinalIgnoreCase) AndAlso subItem.Operation = SapMessage.Operations.Set AndAlso
                            subItem.PropertyList.Count = 1 AndAlso String.Equals(subItem.PropertyList(0), "Active=True", StringComparison.OrdinalIgnoreCase) Then
                            Me.DelayedSetActiveProcess(subItem)
                        Else
                            Me.OnReceivedChangeMessageToProcess(New ReceivedChangeMessageToProcessEventArgs(subItem, Me.IsLocal))
                            Me.CheckAndUpdateNodeLastSync(subItem)

                        End If

                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error, "ClusterNode ClusterSendInit message failed:" + subItem.ToMessageString + ": " + ex.Message + ":" + ex.StackTrace)

                    End Try

                Next

            End If
        End Sub

        ''' <summary>
        ''' Waits 2000 ms on a worker task, presumably so the rest of the constructed object can
        ''' apply first. IsLocal is checked again after the wait, and ForwardSet is raised on that
        ''' worker thread, not the caller's.
        ''' </summary>
        Private Sub DelayedSetActiveProcess(delayedMessage As SapMessage)
            Dim tempTask As New Task(Sub()

                                         Thread.Sleep(2000)

                                         If Me.IsLocal = False Then
                                             delayedMessage.SystemItem_ClusterQuiet = True
                                             Me.OnForwardSet(New ReceivedChangeMessageToProcessEventArgs(delayedMessage, Me.IsLocal))
                                         End If
                                     End Sub)
            tempTask.Start()

        End Sub

        ''' <summary>
        ''' The local node sends straight into the interpreter, and a remote node sends over its
        ''' network client. A connection must already have been created.
        ''' </summary>
        Public Sub SendMessage(message As SapMessage)
            Dim tempLocalConnection As Pathfinder.Internal.LocalLoopClient = TryCast(Me.Connection, Pathfinder.Internal.LocalLoopClient)

            If tempLocalConnection IsNot Nothing Then
                tempLocalConnection.Submit_Message_ToSapInterpreter(message)
            Else
                Me.Connection.Submit_Message(message)
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Builds a single Init message describing this node: endpoint, name, last update, LastSync
        ''' and office endpoint. The same five properties come back through the constructor
        ''' overloads.
        ''' </summary>
        Public Overrides Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage)
            Dim retList As New List(Of SapMessage)
            Dim subItem As SapMessage = New SapMessage(SapMessage.Operations.Init, basePath + SapMessage.GetObjectSeparator + Me.GetSapObjectName())
            Dim idString As String = basePath + SapMessage.GetObjectSeparator + Me.GetSapObjectNameWithId

            subItem.PropertyList.Add(New SapMessageProperty(sm_AxiaEndpoint_PropertyName, AxiaEndpoint.ToString).ToString)
            subItem.PropertyList.Add(New SapMessageProperty(sm_NodeName_PropertyName, NodeName).ToString)
            subItem.PropertyList.Add(New SapMessageProperty(ClusterItemData.sm_LastUpdate_PropertyName, ClusterData.LastUpdate.ToSapDateTimeString).ToString)
            subItem.PropertyList.Add(New SapMessageProperty(sm_LastSync_PropertyName, LastSync.ToSapDateTimeString).ToString)
            ' Uses the derived OfficeEndpoint, so a local node with an unknown office endpoint
            ' reports the configured office IP.
            subItem.PropertyList.Add(New SapMessageProperty(sm_OfficeEndpoint_PropertyName, OfficeEndpoint.ToString).ToString())

            retList.Add(subItem)

            Return retList
        End Function

        ''' <summary>
        ''' Fills result and clears tocontinue when the name is one of the computed properties;
        ''' otherwise it leaves both unchanged for the caller's fallbacks.
        ''' </summary>
        Private Sub _GetPropertyValueByName(propertyName As String, ByRef result As Object, ByRef tocontinue As Boolean)
            If String.Equals(propertyName, sm_IsLocal_PropertyName) Then
                result = IsLocal
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_NodeState_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = NodeState
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_EventSystemIsPrimary_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = EventSystemIsPrimary
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_Online_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = Online
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_LastSync_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = LastSync
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_OfficeEndpoint_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = OfficeEndpoint
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_ConnectEndpoint_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = ConnectEndpoint
                tocontinue = False
            ElseIf String.Equals(propertyName, sm_CompletedFirstAttempt_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = CompletedFirstAttempt
                tocontinue = False
            End If
        End Sub

        ''' <summary>
        ''' Every name is passed on to the base implementation with the original value, so no
        ''' property of this class can be written this way.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
            Dim cleanValue As String
            Dim toContinue As Boolean
            Dim handled As Boolean
            Dim retVal As New List(Of String)

            handled = False
            toContinue = True

            If Not toContinue Then
                Return retVal
            End If

            cleanValue = LwcpMessageProperty.CleanString(value)

            If handled Then
                retVal.Add(propertyName)
            Else
                retVal = MyBase.SetPropertyValueByName(propertyName, value)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Looks up the computed properties first, then FriendlyName, endpoint and name; any result
        ''' that is still Nothing comes from the base class.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim toContinue As Boolean = True
            Dim retVal As Object = Nothing

            _GetPropertyValueByName(propertyName, retVal, toContinue)

            If Not toContinue Then
                Return retVal
            End If

            If String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = FriendlyName
            ElseIf String.Equals(propertyName, sm_AxiaEndpoint_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = AxiaEndpoint
            ElseIf String.Equals(propertyName, sm_NodeName_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = NodeName
            End If

            If retVal Is Nothing Then
                retVal = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Keeps m_NextAttempt unless it is illegal, then falls back to AxiaEndpoint and then
        ''' OfficeEndpoint. If all three are illegal, the illegal m_NextAttempt is still returned.
        ''' </summary>
        Private Function GetReconnectEndpoint() As IPEndPoint
            Dim retVal As IPEndPoint = m_NextAttempt

            If IsIllegalClusterEndpoint(retVal) Then
                If Not IsIllegalClusterEndpoint(AxiaEndpoint) Then
                    retVal = AxiaEndpoint
                ElseIf Not IsIllegalClusterEndpoint(OfficeEndpoint) Then
                    retVal = OfficeEndpoint
                End If

            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Any, loopback and broadcast addresses are illegal. Any other address is illegal when
        ''' IpExtensions.IsIpLocal reports it as local, so a node does not reconnect to its own
        ''' machine.
        ''' </summary>
        Private Function IsIllegalClusterEndpoint(ipPoint As IPEndPoint) As Boolean
            Dim retVal As Boolean = False

            If Not ipPoint.Address.Equals(IPAddress.Any) AndAlso Not ipPoint.Address.Equals(IPAddress.Loopback) AndAlso
            Not ipPoint.Address.Equals(IPAddress.Parse("127.0.0.1")) AndAlso
            Not ipPoint.Address.Equals(IPAddress.Parse("0.0.0.0")) AndAlso Not ipPoint.Address.Equals(IPAddress.Broadcast) Then

                If IpExtensions.IsIpLocal(ipPoint.Address) Then
                    retVal = True
                End If

            Else
                retVal = True

            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Runs once, 10 s after a loss. It recycles only a TCP connection that is neither
        ''' connecting nor established. Setting Idle and then Connecting makes sure a Connecting
        ''' notification is raised. The target then alternates: a recycle to AxiaEndpoint makes the
        ''' next one use OfficeEndpoint, and the other way round.
        ''' </summary>
        Private Sub m_RecycleConnectionTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_RecycleConnectionTimer.Elapsed
            Me.m_RecycleConnectionTimer.Enabled = False
            Dim currFullConnection As ISapClient = Me.Connection


            If currFullConnection IsNot Nothing AndAlso currFullConnection.Connection.LastConnectionState <> ConnectionStates.Connecting AndAlso currFullConnection.Connection.LastConnectionState <> ConnectionStates.Established Then
                Dim tcpConnection As TcpClient = TryCast(currFullConnection.Connection, TcpClient)
                If tcpConnection IsNot Nothing Then  'Recycle the connection 
                    Me.NodeState = NodeStates.Idle
                    Me.NodeState = NodeStates.Connecting
                    m_RemoteLoadState = String.Empty

                    Dim reconnectEndpoint As IPEndPoint = GetReconnectEndpoint()
                    tcpConnection.RecycleConnection(reconnectEndpoint.Address, reconnectEndpoint.Port)

                    Me.OnSapObjectPropertyChanged(sm_ConnectEndpoint_PropertyName)

                    If reconnectEndpoint.Equals(AxiaEndpoint) Then
                        m_NextAttempt = OfficeEndpoint
                    Else
                        m_NextAttempt = AxiaEndpoint

                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Only the local node re-sends changes that came from a remote node, and each one advances
        ''' LastSync.
        ''' </summary>
        Public Sub CheckAndForwardSyncMessage(message As SapMessage, sourceIsLocal As Boolean)
            If Not sourceIsLocal AndAlso IsLocal Then
                SendMessage(message)
                CheckAndUpdateNodeLastSync(message)
            End If
        End Sub

        Public Sub CheckAndForwardChangeMessage(message As SapMessage, sourceIsLocal As Boolean)
            Dim newMessage As SapMessage

            ' A remote WipeAndDelete of a device emulator becomes a quiet Del on the local node,
            ' which frees the emulator for reuse.
            If message.ObjectPath.StartsWith(DEVICE_EMULATORS_PATH) AndAlso message.PropertyList.Contains(WIPEANDDELETE, StringComparer.OrdinalIgnoreCase) AndAlso Not sourceIsLocal AndAlso IsLocal Then
                'Reclaim the DeviceEmulator for use!
                newMessage = New SapMessage(SapMessage.Operations.Del, message.ObjectPath)
                newMessage.SystemItem_ClusterQuiet = True
                SendMessage(newMessage)
                CheckAndUpdateNodeLastSync(message)

            ElseIf message.SystemItem_LastUpdate <> String.Empty AndAlso Not sourceIsLocal AndAlso IsLocal Then
                '[indi/sync]
                newMessage = message.ShallowCopy()
                newMessage.Operation = SapMessage.Operations.Sync
                newMessage.SystemItem_ClusterQuiet = True
                SendMessage(newMessage)
                CheckAndUpdateNodeLastSync(message)

            End If
        End Sub

        Public Sub CheckAndForwardInitMessage(message As SapMessage, sourceIsLocal As Boolean)

            ' Undated init messages are not forwarded, because LastSync could not be advanced for
            ' them.
            If message.SystemItem_LastUpdate <> String.Empty AndAlso Not sourceIsLocal AndAlso IsLocal Then
                '[new]
                Dim newMessage As SapMessage = message.ShallowCopy
                newMessage.SystemItem_ClusterQuiet = True
                SendMessage(newMessage)
                CheckAndUpdateNodeLastSync(message)

            End If

        End Sub

        Public Sub CheckAndForwardLedMessage(ledMessage As SapMessage, sourceIsLocal As Boolean)

            If IsLocal AndAlso Not sourceIsLocal AndAlso String.Equals(ledMessage.Operation, SapMessage.Operations.Led, StringComparison.OrdinalIgnoreCase) Then
                '[sync]
                'SyncLed messages should never come in. And NO sync should come through for a devices/deviceemulators/<id> and all children. This will cause a wipeandreplace

                Dim newMessage As SapMessage = ledMessage.ShallowCopy
                newMessage.SystemItem_ClusterQuiet = True
                newMessage.Operation = SapMessage.Operations.SyncLed
                Dim hasSkippedAck As Boolean = False

                ' A Led on a path under DeviceEmulators#0 that enumerates to exactly two entries
                ' is not passed on or counted toward LastSync.
                If newMessage.ObjectPath.StartsWith(DEVICE_EMULATORS_PATH, StringComparison.OrdinalIgnoreCase) AndAlso newMessage.GetEnumeratedObjectPath(False).Count = 2 Then
                    hasSkippedAck = True
                End If

                If hasSkippedAck = False Then
                    SendMessage(newMessage)
                    CheckAndUpdateNodeLastSync(ledMessage)
                End If

            End If

        End Sub

        ''' <summary>
        ''' The static locals are kept per instance. The first call always raises the notification,
        ''' and later calls raise it only when EventSystemIsPrimary changes.
        ''' </summary>
        Public Sub CheckEventSystemState()
            Static lastState As Boolean = False
            Static firstPass As Boolean = True

            If EventSystemIsPrimary <> lastState OrElse firstPass = True Then
                'EventSystemIsPrimary status has changed. 
                OnSapObjectPropertyChanged(sm_EventSystemIsPrimary_PropertyName)
                lastState = EventSystemIsPrimary
                firstPass = False
            End If
        End Sub

        ''' <summary>
        ''' Changes the name without a property-change notification, but raises
        ''' ClusterNodeNeedsWrite so the owner can persist it.
        ''' </summary>
        Public Sub ChangeName(newNodeName As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_NodeName = newNodeName

                m_ThreadLocker.ExitWriteLock()
            End If

            OnClusterNodeNeedsWrite()
        End Sub

#Region "IClusterInternalCrossCheckObject"

        Public Function GetInternalCrossCheckMessages(ByRef localItems As ConcurrentDictionary(Of String, InternalCrossCheckItem)) As List(Of SapMessage)
            ' Passes IsLocal so the cross-check can build messages suited to a local or a remote
            ' node.
            Return m_InternalCrossCheck.GetCrossCheckMessages(Me.IsLocal, localItems)
        End Function

        Public Function GetInternalCrossCheckItems() As ConcurrentDictionary(Of String, InternalCrossCheckItem)
            Return m_InternalCrossCheck.InternalCrossChecks
        End Function

#End Region



        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim retVal As List(Of ISapObject) = MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts)

            Return retVal
        End Function


#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Sets ShuttingDown first so connection events fired during the blocking disconnect
            ' skip reconnect work. Timers are stopped before the handlers are removed, and
            ' disconnect errors are ignored so the timers are still disposed.
            If Not Me.disposedValue Then
                If disposing Then
                    m_ShuttingDown = True

                    m_PingTimer.Enabled = False
                    m_RecycleConnectionTimer.Enabled = False
                    m_FirstConnectTimer.Enabled = False

                    If m_ClientConnection IsNot Nothing Then
                        RemoveHandler m_ClientConnection.MessageRx, AddressOf m_ClientConnection_MessageRx

                        Dim tempLocalClient As Pathfinder.Internal.LocalLoopClient = TryCast(m_ClientConnection, Pathfinder.Internal.LocalLoopClient)

                        If tempLocalClient IsNot Nothing Then
                            RemoveHandler tempLocalClient.MessageRxFromSapInterpreter, AddressOf InternalConnection_MessageRxFromSapInterpreter
                        End If

                        Try
                            m_ClientConnection.DisconnectBlocking()
                        Catch ex As Exception

                        End Try

                    End If

                    m_PingTimer.Dispose()
                    m_RecycleConnectionTimer.Dispose()
                    m_FirstConnectTimer.Dispose()

                    m_InternalOrderedMessageQueue = Nothing
                End If

            End If
            ' Set even when disposing is False, so a later call does nothing.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class


End Namespace
