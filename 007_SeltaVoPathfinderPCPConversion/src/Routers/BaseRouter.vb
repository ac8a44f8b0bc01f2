' Provides the shared base for router objects that mirror a remote routing system's sources and
' destinations, kept in sync through SAP messages and reported to clients as PCP commands.
' Incoming SAP messages enter through ProcessSapRouterMessage, which creates, adds or updates
' source and destination objects and checks each reply for the end of a sync pass.
' SendSyncMessages and BackgroundSyncRouter ask the remote side for the whole router tree, tagged
' with a transaction id that CheckSync later recognizes to set IsSynced. The Get_hdr functions
' turn the current lists into PCP command payloads, and the shared functions build the right
' router subclass from a message. Scalar state is guarded by one reader/writer lock, while the two
' IO lists are read and changed outside it.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Collections.Concurrent.Indexed.Generic
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.ConversionTables
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Livewire
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual
Imports SeltaVo.Reflection

Namespace Routers
    ''' <summary>
    ''' Derived routers only override the capability properties and, where needed, the conversion,
    ''' sync and message hooks, while list handling, lookup, sync and PCP formatting live here.
    ''' </summary>
    <SapObjectAttribute()>
    Public MustInherit Class BaseRouter
        Inherits SapObject
        Implements IRouter

        ''' <summary>
        ''' Guards the id, name, description, SAP path and the two sync flags; every property
        ''' wrapper takes it with an infinite wait, so the fallback defaults in the getters are only
        ''' returned if the lock is never entered.
        ''' </summary>
        Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim

        ''' <summary>
        ''' The number to offset the start of sync Ids so not to confuse with regular method Ids
        ''' </summary>
        ''' <remarks></remarks>
        Public Const ROUTER_SYNC_ITERATOR_BASE As Integer = 15000

        ''' <summary>
        ''' The maximum sync Id before the next Id rolls back to the lowest started
        ''' </summary>
        ''' <remarks></remarks>
        Public Const ROUTER_MAX_ITERATOR As Integer = 950
        ''' <summary>
        ''' Property names used when raising property-changed notifications and when answering
        ''' GetPropertyValueByName.
        ''' </summary>
        Public Shared sm_RouterId_PropertyName As String = "RouterId"
        Public Shared sm_IsSynced_PropertyName As String = "IsSynced"

        ''' <summary>
        ''' One generator shared by every router instance, so all routers draw their sync
        ''' transaction ids from the same object, configured with the base 15000 and the limit 950.
        ''' </summary>
        Private Shared sm_SyncIdGenerator As New SyncIdGenerator(ROUTER_SYNC_ITERATOR_BASE, ROUTER_MAX_ITERATOR)

        ''' <summary>
        ''' Router-level events are raised only through the On* helpers below, always with this
        ''' router as the sender.
        ''' </summary>
        Public Event RouterDefinitionChanged As EventHandler(Of RouterDefinitionChangedEventArgs) Implements IRouter.RouterDefinitionChanged
        Public Event RouterIoChanged As EventHandler(Of RouterIoChangedEventArgs) Implements IRouter.RouterIoChanged
        Public Event IoAdded As EventHandler(Of IoAddedEventArgs) Implements IRouter.IoAdded
        Public Event NewIoNeedsDevice As EventHandler(Of IoAddedEventArgs) Implements IRouter.NewIoNeedsDevice

        ''' <summary>
        ''' Raised whenever the router needs a SAP message sent; the router never sends anything
        ''' itself, so a listener must be attached before syncing or requesting missing objects.
        ''' </summary>
        Public Event NeedSendSapMessage As ISyncState.NeedSendSapMessageEventHandler Implements ISyncState.NeedSendSapMessage

        Public Event IsSyncedChanged As ISyncState.IsSyncedChangedEventHandler Implements ISyncState.IsSyncedChanged

        Protected Sub OnRouterDefinitionChanged(e As RouterDefinitionChangedEventArgs)
            RaiseEvent RouterDefinitionChanged(Me, e)
        End Sub

        Protected Sub OnRouterIoChanged(e As RouterIoChangedEventArgs)
            RaiseEvent RouterIoChanged(Me, e)
        End Sub

        Protected Sub OnIoAdded(e As IoAddedEventArgs)
            RaiseEvent IoAdded(Me, e)
        End Sub

        Protected Sub OnNewIoNeedsDevice(e As IoAddedEventArgs)
            RaiseEvent NewIoNeedsDevice(Me, e)
        End Sub

        Private Sub OnNeedSendSapMessage(e As SapMessage)
            RaiseEvent NeedSendSapMessage(Me, e)
        End Sub

        ''' <summary>
        ''' Wraps the new state and this router into the event arguments so listeners can tell which
        ''' router changed without casting the sender.
        ''' </summary>
        Private Sub OnIsSyncChanged(isSynced As Boolean)
            RaiseEvent IsSyncedChanged(Me, New IsSyncedChangedEventArgs(isSynced, Me))
        End Sub

        ''' <summary>
        ''' Specifies the type of IO system this router is communicating with
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property IsVirtual As Boolean Implements IRouter.IsVirtual

        ''' <summary>
        ''' Specifies whether any GPIO IOs (devices or pins) exist
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property HasGpio As Boolean Implements IRouter.HasGpio

        ''' <summary>
        ''' Specifies whether any Meter Inputs (Nexus style or other) exist
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property HasMeters As Boolean Implements IRouter.HasMeters


        ''' <summary>
        ''' This specifies how to handle GPIO only systems.
        ''' Set to true if GPIO is handled by pin rather than by device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property IsGpioByPin As Boolean Implements IRouter.IsGpioByPin

        ''' <summary>
        ''' Specifies whether this type of Router can be Locked to disallow changes
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property CanLock As Boolean Implements IRouter.CanLock


        ''' <summary>
        ''' Specifies whether all inputs are Mono, Stereo or whatever.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property SystemIoType As SystemIoTypes Implements IRouter.SystemIoType


#Region " SapObjectLists "

        ''' <summary>
        ''' Both lists are declared WithEvents so the SubObjectAdded and SubObjectRemoved handlers
        ''' below are wired automatically whenever these fields are assigned.
        ''' </summary>
        Protected WithEvents m_Sources As SapObjectList(Of ISource)

        Protected WithEvents m_Destinations As SapObjectList(Of IDestination)

        ''' <summary>
        ''' Clears the in-progress flag if a background sync has not finished within its interval,
        ''' letting BackgroundSyncRouter try again.
        ''' </summary>
        Private WithEvents m_BackgroundSyncTimeout As Timers.Timer


#End Region

        Protected m_RouterId As Integer

        Protected m_RouterName As String

        Protected m_RouterDescription As String

        ''' <summary>
        ''' The SAP object path of this router; SendSyncMessages subscribes to and requests
        ''' everything under it.
        ''' </summary>
        Protected m_SapPath As SapMessageAsSapObject

        Protected m_IsSynced As Boolean

        ''' <summary>
        ''' Set while a background sync request is outstanding; cleared when IsSynced becomes true
        ''' or when the timeout elapses, and checked to avoid starting a second sync pass.
        ''' </summary>
        Private m_BackgroundSyncInProgress As Boolean

        ''' <summary>
        ''' Exposes the router's own SAP path; the getter falls back to a fresh empty object, so
        ''' callers never receive Nothing unless the stored value itself was set to Nothing.
        ''' </summary>
        Public Property SyncItemSapPathMessage As SapMessageAsSapObject Implements ISyncState.SyncItemSapPathMessage
            Get
                Dim result As New SapMessageAsSapObject
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_SapPath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As SapMessageAsSapObject)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_SapPath = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property RouterId As Integer Implements IRouter.RouterId
            Get
                Dim result As Integer = 0
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_RouterId
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As Integer)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_RouterId = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property RouterName As String Implements IRouter.RouterName
            Get
                Dim result As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_RouterName
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_RouterName = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property RouterDescription As String Implements IRouter.RouterDescription
            Get
                Dim result As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_RouterDescription
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_RouterDescription = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only a real change of value raises notifications, so setting the same value twice
        ''' signals once.
        ''' </summary>
        Public Property IsSynced As Boolean Implements ISyncState.IsSynced
            Get
                Dim result As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = m_IsSynced
                    m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As Boolean)
                ' The flag is captured inside the lock and the events are raised after releasing
                ' it, because handlers that read router properties on this thread would otherwise
                ' try to re-enter a non-recursive lock.
                Dim doSignal As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_IsSynced <> value Then
                        doSignal = True
                        m_IsSynced = value
                        ' A completed sync ends any background sync in progress, so a later loss
                        ' of sync can start a new one at once.
                        If value Then m_BackgroundSyncInProgress = False
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If doSignal Then
                    OnIsSyncChanged(value)
                    OnSapObjectPropertyChanged(sm_IsSynced_PropertyName, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list, not a copy; callers that iterate while IOs are added or removed
        ''' should use GetAllSources instead.
        ''' </summary>
        Public ReadOnly Property Sources As SapObjectList(Of ISource) Implements IRouter.Sources
            Get
                Return m_Sources
            End Get

        End Property

        Public ReadOnly Property Destinations As SapObjectList(Of IDestination) Implements IRouter.Destinations
            Get
                Return m_Destinations
            End Get
        End Property

        ''' <summary>
        ''' The SAP identity is the router id as text, so a router with id 7 reports "7".
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return RouterId.ToString
            End Get
        End Property

#Region " Constructors "

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
            ' Each list gets three lookup indexes, by Id, by Path and by SAP object path, which
            ' the Get and Remove functions below rely on; the SAP object path index is created
            ' with an extra True flag.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Sources = New SapObjectList(Of ISource)
                m_Sources.AddIndex(BaseIO.sm_Id_PropertyName)
                m_Sources.AddIndex(BaseIO.sm_Path_PropertyName)
                m_Sources.AddIndex(BaseIO.sm_SapPathObjectPath_PropertyName, True)
                m_Destinations = New SapObjectList(Of IDestination)
                m_Destinations.AddIndex(BaseIO.sm_Id_PropertyName)
                m_Destinations.AddIndex(BaseIO.sm_Path_PropertyName)
                m_Destinations.AddIndex(BaseIO.sm_SapPathObjectPath_PropertyName, True)
                m_RouterId = 0
                m_RouterName = String.Empty
                m_RouterDescription = String.Empty
                m_SapPath = New SapMessageAsSapObject
                m_IsSynced = False
                m_BackgroundSyncInProgress = False
                ' Thirty-second interval, disabled until a background sync starts.
                m_BackgroundSyncTimeout = New Timers.Timer(30000)
                m_BackgroundSyncTimeout.Enabled = False
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Each chained constructor takes the write lock only after the previous one has released
        ''' it, since the lock is entered and exited separately in every step.
        ''' </summary>
        Public Sub New(routerId As Integer)
            Me.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_RouterId = routerId
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(routerId As Integer, routerName As String)
            Me.New(routerId)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' The name is also used as the initial description, so a router built with a name
                ' never starts with an empty description.
                m_RouterName = routerName
                m_RouterDescription = routerName
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(routerId As Integer, routerName As String, sapPath As SapMessage)
            Me.New(routerId, routerName)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' A path that is already the object form is stored as is; any other SapMessage is
                ' converted first.
                Dim writeMe As SapMessageAsSapObject = TryCast(sapPath, SapMessageAsSapObject)
                If writeMe IsNot Nothing Then
                    m_SapPath = writeMe
                Else
                    m_SapPath = SapMessageAsSapObject.FromSapMessage(sapPath)
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(routerId As Integer, sapPath As SapMessage)
            Me.New(routerId)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Dim writeMe As SapMessageAsSapObject = TryCast(sapPath, SapMessageAsSapObject)
                If writeMe IsNot Nothing Then
                    m_SapPath = writeMe
                Else
                    m_SapPath = SapMessageAsSapObject.FromSapMessage(sapPath)
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region " Sync Functions "
        ''' <summary>
        ''' Handles additions to both the source and destination lists and forwards them to the base
        ''' class handling with the flag False.
        ''' </summary>
        Private Sub m_Destinations_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Sources.SubObjectAdded, m_Destinations.SubObjectAdded
            Me._SubObjectAdded(sender, e, False)
        End Sub

        Private Sub m_Destinations_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Sources.SubObjectRemoved, m_Destinations.SubObjectRemoved
            Me._SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Attached to every IO added to either list; a destination whose CurrentSourcePath changes
        ''' has its source id and SAP path re-resolved before the router-level event is raised, so
        ''' listeners see consistent route data.
        ''' </summary>
        Protected Sub Io_PropertyChanged(sender As Object, e As RouterIoChangedEventArgs)
            Dim at As IIO = TryCast(sender, IIO)
            If at IsNot Nothing Then
                If e.PropertyName = "CurrentSourcePath" Then
                    Dim destination As IDestination = TryCast(sender, IDestination)
                    If destination IsNot Nothing Then
                        SyncRouteStat(destination)
                    End If
                End If
                ' Every IO property change, routed or not, is passed on with this router's id and
                ' the property name.
                OnRouterIoChanged(New RouterIoChangedEventArgs(Me.RouterId, at, e.PropertyName))
            End If
        End Sub

        Private Sub m_BackgroundSyncTimeout_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_BackgroundSyncTimeout.Elapsed
            ' The timer is disabled here as well, because a Timers.Timer would otherwise keep
            ' firing at every interval.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_BackgroundSyncTimeout.Enabled = False
                m_BackgroundSyncInProgress = False
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Marks the router synced when a reply carries the Done flag and a transaction id produced
        ''' by the sync path; for example a Trxi of "15003" parses to 15003, lies between 15000 and
        ''' 15952, and sets IsSynced if Done is set.
        ''' </summary>
        Protected Overridable Sub CheckSync(message As SapMessage)
            Dim Trxi As String = message.GetTrxi
            Dim value As Integer
            ' An empty or non-numeric Trxi becomes 0, which is below the sync range, so such
            ' messages never mark the router synced.
            If Trxi = String.Empty OrElse Not Integer.TryParse(Trxi, value) Then
                value = 0
            End If
            If message.SystemItem_Done AndAlso value >= ROUTER_SYNC_ITERATOR_BASE AndAlso value <= 15952 Then
                Me.IsSynced = True
            End If
        End Sub

        ''' <summary>
        ''' Two messages are needed: a subscription so later changes under the router path keep
        ''' arriving, then a Get of the whole tree whose reply ends the sync pass.
        ''' </summary>
        Public Sub SendSyncMessages() Implements ISyncState.SendSyncMessages

            Dim message As New SapMessage(SapMessage.Operations.[Sub], SyncItemSapPathMessage.ObjectPath, Nothing, Nothing)
            ' A max depth of -1 is set on both messages so they cover the entire tree below the
            ' router path.
            message.SystemItem_MaxDepth = -1
            OnNeedSendSapMessage(message)

            message = New SapMessage(SapMessage.Operations.[Get], SyncItemSapPathMessage.ObjectPath, Nothing, Nothing)
            message.SystemItem_MaxDepth = -1
            message.SystemItem_Done = True

            ' The new id is written into an existing Trxi system item if the message has one,
            ' otherwise a new item is appended, so exactly one Trxi travels with the request for
            ' CheckSync to match.
            Dim trxi As Integer = sm_SyncIdGenerator.GetNewSyncTxid()
            If Not message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, trxi.ToString) Then
                message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, trxi.ToString))
            End If
            OnNeedSendSapMessage(message)
        End Sub

        ''' <summary>
        ''' Starts a sync on a background task only when the router is not synced and no sync is
        ''' already running, so repeated calls while waiting for a reply send nothing extra.
        ''' </summary>
        Public Sub BackgroundSyncRouter() Implements IRouter.BackgroundSyncRouter
            Dim t As Action = Sub() SendSyncMessages()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                If Not m_IsSynced AndAlso Not m_BackgroundSyncInProgress Then
                    m_BackgroundSyncInProgress = True
                    m_BackgroundSyncTimeout.Enabled = True
                    ' The task is started while the write lock is still held; its SendSyncMessages
                    ' call reads the router path through a read lock and therefore waits until
                    ' this method releases the write lock.
                    Dim task As New System.Threading.Tasks.Task(t)
                    task.Start()
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region " Add Dest/Src Functions "


        ''' <summary>
        ''' Adds the Destination if the Router doesn't Already have it
        ''' </summary>
        ''' <param name="destination"></param>
        ''' <remarks></remarks>
        Public Overridable Sub AddDestination(destination As IDestination) Implements IRouter.AddDestination
            ' Listeners are told about the incoming IO before conversion and before it is known
            ' whether it will be added, so this fires even for duplicates.
            OnNewIoNeedsDevice(New IoAddedEventArgs(destination))
            Dim convertedDestination As IDestination = Me.ConvertDestination(destination)
            If convertedDestination IsNot Nothing Then
                ' The handler and the events follow only a successful add, so an IO the list
                ' refuses is never subscribed twice and raises no definition change.
                Dim success As Boolean = m_Destinations.TryAdd(convertedDestination, Nothing)
                If success Then
                    AddHandler convertedDestination.RouterIoChanged, AddressOf Me.Io_PropertyChanged
                    OnIoAdded(New IoAddedEventArgs(convertedDestination))
                    OnRouterDefinitionChanged(New RouterDefinitionChangedEventArgs(RouterId))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Adds the Source if the Router doesn't Already have it
        ''' </summary>
        ''' <param name="source"></param>
        ''' <remarks></remarks>
        Public Overridable Sub AddSource(source As ISource) Implements IRouter.AddSource
            OnNewIoNeedsDevice(New IoAddedEventArgs(source))
            Dim convertedSource As ISource = Me.ConvertSource(source)
            If convertedSource IsNot Nothing Then
                Dim success As Boolean = m_Sources.TryAdd(convertedSource, Nothing)
                If success Then
                    AddHandler convertedSource.RouterIoChanged, AddressOf Me.Io_PropertyChanged
                    OnIoAdded(New IoAddedEventArgs(convertedSource))
                    OnRouterDefinitionChanged(New RouterDefinitionChangedEventArgs(RouterId))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Identity by default; derived routers override these to adapt an incoming IO, and
        ''' returning Nothing makes AddSource or AddDestination skip it.
        ''' </summary>
        Public Overridable Function ConvertSource(source As ISource) As ISource Implements IRouter.ConvertSource
            Return source
        End Function

        Public Overridable Function ConvertDestination(destination As IDestination) As IDestination Implements IRouter.ConvertDestination
            Return destination
        End Function

#End Region

#Region " Get/Remove Dests/Srcs "

        ''' <summary>
        ''' Copies the live list into a new list so callers can sort or iterate it while other
        ''' threads add or remove IOs.
        ''' </summary>
        Public Function GetAllDestinations() As IList(Of IDestination) Implements IRouter.GetAllDestinations
            Dim nu As IList(Of IDestination) = New List(Of IDestination)
            For Each item As IDestination In m_Destinations
                nu.Add(item)
            Next
            Return nu
        End Function

        Public Function GetAllSources() As IList(Of ISource) Implements IRouter.GetAllSources
            Dim nu As IList(Of ISource) = New List(Of ISource)
            For Each item As ISource In m_Sources
                nu.Add(item)
            Next
            Return nu
        End Function

        ''' <summary>
        ''' An id that is not present, or an entry that cannot be removed, leaves the list unchanged
        ''' and raises no event.
        ''' </summary>
        Public Sub RemoveDestination(destinationId As Integer) Implements IRouter.RemoveDestination
            Dim itemToRemove As IDestination = Nothing
            Dim tryThis As Object = m_Destinations.FindItemByIndex(BaseIO.sm_Id_PropertyName, destinationId)
            If tryThis IsNot Nothing Then
                itemToRemove = TryCast(tryThis, IDestination)
                If itemToRemove IsNot Nothing Then
                    If m_Destinations.TryRemove(itemToRemove, Nothing) Then
                        RemoveHandler itemToRemove.RouterIoChanged, AddressOf Me.Io_PropertyChanged
                        OnRouterDefinitionChanged(New RouterDefinitionChangedEventArgs(RouterId))
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Removal goes by id, so whatever entry currently holds that id is removed, even if it is
        ''' a different object from the one passed in.
        ''' </summary>
        Public Sub RemoveDestination(destination As IDestination) Implements IRouter.RemoveDestination
            RemoveDestination(destination.Id)
        End Sub

        ''' <summary>
        ''' Chooses the list from the object path: "l=SRC" or "l=DST" found case-insensitively after
        ''' the first character; an IO is then found by its SAP object path, and a path that is not
        ''' found does nothing.
        ''' </summary>
        Public Overridable Sub RemoveIo(message As SapMessage) Implements IRouter.RemoveIo
            If message.ObjectPath.IndexOf("l=SRC", StringComparison.OrdinalIgnoreCase) > 0 Then
                Dim source As ISource = Me.GetSource(message)
                If source IsNot Nothing Then
                    Me.RemoveSource(source)
                End If
            ElseIf message.ObjectPath.IndexOf("l=DST", StringComparison.OrdinalIgnoreCase) > 0 Then
                Dim destination As IDestination = Me.GetDestination(message)
                If destination IsNot Nothing Then
                    Me.RemoveDestination(destination)
                End If
            End If
        End Sub

        Public Sub RemoveSource(sourceId As Integer) Implements IRouter.RemoveSource
            Dim itemToRemove As ISource = Nothing
            Dim tryThis As Object = m_Sources.FindItemByIndex(BaseIO.sm_Id_PropertyName, sourceId)
            If tryThis IsNot Nothing Then
                itemToRemove = TryCast(tryThis, ISource)
                If itemToRemove IsNot Nothing Then
                    If m_Sources.TryRemove(itemToRemove, Nothing) Then
                        RemoveHandler itemToRemove.RouterIoChanged, AddressOf Me.Io_PropertyChanged
                        OnRouterDefinitionChanged(New RouterDefinitionChangedEventArgs(RouterId))
                    End If
                End If
            End If
        End Sub

        Public Sub RemoveSource(source As ISource) Implements IRouter.RemoveSource
            RemoveSource(source.Id)
        End Sub

#End Region

#Region " Get Dest/Src Functions "

        ''' <summary>
        ''' Each lookup uses one of the three indexes set up in the constructor and returns Nothing
        ''' when nothing matches or the match is not of the requested interface.
        ''' </summary>
        Public Function GetDestination(destinationId As Integer) As IDestination Implements IRouter.GetDestination
            Dim FoundIt As Object
            Dim result As IDestination = Nothing
            FoundIt = m_Destinations.FindItemByIndex(BaseIO.sm_Id_PropertyName, destinationId)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, IDestination)
            End If
            Return result
        End Function

        Public Function GetDestination(message As SapMessage) As IDestination
            Dim FoundIt As Object
            Dim result As IDestination = Nothing
            FoundIt = m_Destinations.FindItemByIndex(BaseIO.sm_SapPathObjectPath_PropertyName, message.ObjectPath)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, IDestination)
            End If
            Return result
        End Function

        Public Function GetDestination(DestinationPath As PathIO) As IDestination Implements IRouter.GetDestination
            Dim FoundIt As Object
            Dim result As IDestination = Nothing
            FoundIt = m_Destinations.FindItemByIndex(BaseIO.sm_Path_PropertyName, DestinationPath)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, IDestination)
            End If
            Return result
        End Function

        Public Function GetSource(message As SapMessage) As ISource
            Dim result As ISource = Nothing
            Dim FoundIt As Object = m_Sources.FindItemByIndex(BaseIO.sm_SapPathObjectPath_PropertyName, message.ObjectPath)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, ISource)
            End If
            Return result
        End Function

        Public Function GetSource(sourceId As Integer) As ISource Implements IRouter.GetSource
            Dim result As ISource = Nothing
            Dim FoundIt As Object = m_Sources.FindItemByIndex(BaseIO.sm_Id_PropertyName, sourceId)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, ISource)
            End If
            Return result
        End Function

        Public Function GetSource(sourcePath As PathIO) As ISource Implements IRouter.GetSource
            Dim result As ISource = Nothing
            Dim FoundIt As Object = m_Sources.FindItemByIndex(BaseIO.sm_Path_PropertyName, sourcePath)
            If FoundIt IsNot Nothing Then
                result = TryCast(FoundIt, ISource)
            End If
            Return result
        End Function

        Public Function GetSourceRoutedToDestination(destinationId As Integer) As ISource Implements IRouter.GetSourceRoutedToDestination
            Dim result As ISource = Nothing
            Dim destination As IDestination = Nothing
            Dim tryThis As Object = m_Destinations.FindItemByIndex(BaseIO.sm_Id_PropertyName, destinationId)
            If tryThis IsNot Nothing Then
                destination = TryCast(tryThis, IDestination)
            End If
            If destination IsNot Nothing Then
                result = GetSourceRoutedToDestination(destination)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Resolves the route through the destination's CurrentSourceId, so the result is Nothing
        ''' when that id is 0, -3 or any id not in the source list.
        ''' </summary>
        Public Function GetSourceRoutedToDestination(destination As IDestination) As ISource Implements IRouter.GetSourceRoutedToDestination
            Dim result As ISource = Nothing
            Dim sourceId As Integer = destination.CurrentSourceId
            Dim tryThis As Object = m_Sources.FindItemByIndex(BaseIO.sm_Id_PropertyName, sourceId)
            If tryThis IsNot Nothing Then
                result = TryCast(tryThis, ISource)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Rebuilds the destination's source id and SAP path from its CurrentSourcePath; a HostIoId
        ''' of "-3" is carried through as source id -3, and a path with no matching source gives id
        ''' 0 and an empty SAP path.
        ''' </summary>
        Public Overridable Sub SyncRouteStat(destination As IDestination) Implements IRouter.SyncRouteStat
            If destination.CurrentSourcePath.HostIoId = "-3" Then
                destination.CurrentSourceId = -3
                destination.CurrentSourceSapPath = New SapMessageAsSapObject
            Else
                Dim source As ISource = GetSource(destination.CurrentSourcePath)
                If source Is Nothing Then
                    destination.CurrentSourceSapPath = New SapMessageAsSapObject
                    destination.CurrentSourceId = 0
                Else
                    destination.CurrentSourceSapPath = source.SapPath
                    destination.CurrentSourceId = source.Id
                End If
            End If
        End Sub

        ''' <summary>
        ''' Iterates a snapshot, so destinations added during the loop are not synced in this pass.
        ''' </summary>
        Public Overridable Sub SyncAllRouteStats() Implements IRouter.SyncAllRouteStats
            Dim Destinations As IList(Of IDestination) = Me.GetAllDestinations
            For Each item As IDestination In Destinations
                SyncRouteStat(item)
            Next
        End Sub

#End Region

#Region " PCP Functions "

        ''' <summary>
        ''' Builds PCP command 6: sources then destinations, each sorted by Path.Sortable and
        ''' written as "Id_Name|||Description", joined by the 255 separator with the end-of-element
        ''' marker between the two groups.
        ''' </summary>
        Public Overridable Function Get_hdrSToC_PatchNames() As PcpCommand Implements IRouter.Get_hdrSToC_PatchNames
            Dim result As New PcpCommand
            Dim Sources() As String = Nothing
            Dim Destinations() As String = Nothing

            ' A router that is not yet synced sends its sync messages but does not wait for the
            ' reply, so the names returned may still be incomplete.
            If Not IsSynced Then Me.SendSyncMessages()

            Dim sortedSources As IList(Of ISource) = Me.GetAllSources.OrderBy(Function(sortItem As ISource) sortItem.Path.Sortable).ToList
            ' With no sources the array is resized to zero length, and String.Join then produces
            ' an empty section.
            ReDim Sources(sortedSources.Count - 1)
            Dim index As Integer = 0
            Dim descrip As String
            For Each item As IIO In sortedSources
                descrip = item.Description
                ' A blank description is replaced by "Name ON Device"; for example a source named
                ' Mic1 on a device named Node becomes "3_Mic1|||Mic1 ON Node" if its id is 3, and
                ' with no device it ends in "Mic1 ON ".
                If String.IsNullOrWhiteSpace(descrip) Then
                    descrip = item.Name & " ON "
                    If item.RoutingDevice IsNot Nothing Then
                        descrip &= item.RoutingDevice.Name
                    End If
                End If
                Sources(index) = $"{item.Id.ToString}_{item.Name}|||{descrip}"
                index += 1
            Next

            Dim sortedDestinations As IList(Of IDestination) = Me.GetAllDestinations.OrderBy(Function(sortItem As IDestination) sortItem.Path.Sortable).ToList
            ReDim Destinations(sortedDestinations.Count - 1)
            index = 0
            For Each item As IIO In sortedDestinations
                descrip = item.Description
                If String.IsNullOrWhiteSpace(descrip) Then
                    descrip = item.Name & " ON "
                    If item.RoutingDevice IsNot Nothing Then
                        descrip &= item.RoutingDevice.Name
                    End If
                End If
                Destinations(index) = $"{item.Id.ToString}_{item.Name}|||{descrip}"
                index += 1
            Next
            With result
                .Command = 6
                .RouterId = RouterId
                .Data = $"{String.Join(PcpCommand.sm_End255, Sources)}{PcpCommand.sm_EOE}{String.Join(PcpCommand.sm_End255, Destinations)}"
            End With

            Return result
        End Function

        ''' <summary>
        ''' Command 5 carries fixed column headings, the same for sources and destinations,
        ''' separated by "|||".
        ''' </summary>
        Public Overridable Function Get_hdrSToC_PatchColNames() As PcpCommand Implements IRouter.Get_hdrSToC_PatchColNames
            Dim result As New PcpCommand
            With result
                .Data = "Name,#,Description|||Name,#,Description"
                .Command = 5
                .RouterId = RouterId
            End With
            Return result
        End Function

        ''' <summary>
        ''' Command 7 holds one stat string per destination in Path.Sortable order, the same order
        ''' used by the names in command 6, joined by the end-of-element marker.
        ''' </summary>
        Public Overridable Function Get_hdrSToC_PatchStats() As PcpCommand Implements IRouter.Get_hdrSToC_PatchStats
            Dim result As New PcpCommand
            Dim patchStats() As String = Nothing
            Dim Destinations As IList(Of IDestination) = Me.GetAllDestinations.OrderBy(Function(sortItem As IDestination) sortItem.Path.Sortable).ToList

            ReDim patchStats(Destinations.Count - 1)
            Dim index As Integer = 0
            For Each item As IDestination In Destinations
                patchStats(index) = GetCompiledPatchStat(Me, item)
                index += 1
            Next

            With result
                .Command = 7
                .RouterId = RouterId
                .Data = String.Join(PcpCommand.sm_EOE, patchStats)
            End With

            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing when the destination id is unknown; otherwise command 33 carries a
        ''' CRLF-joined text block describing the routed source and the destination.
        ''' </summary>
        Public Overridable Function Get_hdrCToS_getLocationDetails(command As PcpCommand) As PcpCommand Implements IRouter.Get_hdrCToS_getLocationDetails
            ' We are going to make this the same for all IOs.  That simplifies things

            Dim result As PcpCommand = Nothing
            Dim source As ISource = Nothing
            Dim destination As IDestination = Nothing
            Dim results As IList(Of String) = New List(Of String)
            destination = Me.GetDestination(command.DestinationId)
            If destination IsNot Nothing Then
                ' Only a positive source id is looked up, so a destination with source id 0 or -3
                ' is shown as "Source - (None)".
                If destination.CurrentSourceId > 0 Then
                    source = Me.GetSource(destination.CurrentSourceId)
                End If
                If source IsNot Nothing Then
                    results.Add("Source - " & source.Name)
                    results.Add("   Description - ")
                    results.Add("      " & source.Description)
                    results.Add("   SourceNumber - " & source.Path.HostIoId)
                    results.Add(" ")
                Else
                    results.Add("Source - (None)")
                    results.Add(" ")
                End If

                If destination IsNot Nothing Then
                    results.Add("Destination - " & destination.Name)
                    results.Add("   Description - ")
                    results.Add("      " & destination.Description)
                    results.Add("   DestinationNumber - " & destination.Path.HostIoId)
                    results.Add(" ")
                Else
                    results.Add("Destination - (None)")
                End If

                Dim display As String = String.Join(ControlChars.CrLf, results.ToArray)
                result = New PcpCommand(33, Me.RouterId, 0, command.DestinationId, display)
            End If
            Return result
        End Function

#End Region

#Region " Interpret Message "

        ''' <summary>
        ''' Dispatches on the last segment of the object path: names containing source, destination
        ''' or router are handled here, and each handled branch ends with CheckSync so any reply can
        ''' complete a sync pass.
        ''' </summary>
        Public Overridable Sub ProcessSapRouterMessage(message As SapMessage) Implements IRouter.ProcessSapRouterMessage
            Dim source As ISource = Nothing
            Dim destination As IDestination = Nothing
            Dim otherIO As ISource = Nothing
            Dim io As IIO
            Dim done As Boolean = False

            Dim objectPath As IList(Of String) = message.GetEnumeratedObjectPath(True)
            Dim fullPath As LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(objectPath.Last)
            If fullPath.Name.IndexOf("source", StringComparison.OrdinalIgnoreCase) > 0 Then
                ' This is a source
                source = Me.GetSource(message)
                If source Is Nothing Then
                    'make sure the message isn't empty.  If it is then Get the complete object from the router
                    If message.PropertyList.Count = 0 Then
                        If String.Equals(message.Operation, SapMessage.Operations.Indi, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(message.Operation, SapMessage.Operations.[New], StringComparison.OrdinalIgnoreCase) Then
                            OnNeedSendSapMessage(New SapMessage(SapMessage.Operations.[Get], message.ObjectPath, Nothing, Nothing))
                        End If
                    Else
                        ' A new source is added only with a non-zero id; done is then set because
                        ' the object was already built from this message and must not process it
                        ' again.
                        io = BaseIO.CreateIo(message)
                        If io IsNot Nothing Then
                            If io.GetType.GetInterfaces.Contains(GetType(ISource)) Then
                                source = DirectCast(io, ISource)
                            End If
                            If source.Id <> 0 Then
                                Me.AddSource(source)
                                done = True
                            End If
                        End If
                    End If
                End If
                ' An existing source, or a new one that was not added, applies the message to
                ' itself.
                If source IsNot Nothing AndAlso Not done Then
                    source.ProcessSapIoMessage(message)
                End If
                CheckSync(message)

            ElseIf fullPath.Name.IndexOf("destination", StringComparison.OrdinalIgnoreCase) > 0 Then
                ' This is a destination
                destination = Me.GetDestination(message)
                If destination Is Nothing Then
                    'make sure the message isn't empty.  If it is then Get the complete object from the router
                    If message.PropertyList.Count = 0 Then
                        If String.Equals(message.Operation, SapMessage.Operations.Indi, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(message.Operation, SapMessage.Operations.[New], StringComparison.OrdinalIgnoreCase) Then
                            OnNeedSendSapMessage(New SapMessage(SapMessage.Operations.[Get], message.ObjectPath, Nothing, Nothing))
                        End If
                    Else
                        io = BaseIO.CreateIo(message)
                        If io IsNot Nothing Then
                            If io.GetType.GetInterfaces.Contains(GetType(IDestination)) Then
                                destination = DirectCast(io, IDestination)
                            End If
                            ' A new destination is added only with an id greater than zero, a
                            ' stricter test than the non-zero test used for sources.
                            If destination.Id > 0 Then
                                Me.AddDestination(destination)
                                done = True
                            End If
                        End If
                    End If
                End If
                If destination IsNot Nothing AndAlso Not done Then
                    destination.ProcessSapIoMessage(message)
                End If
                CheckSync(message)

            ElseIf fullPath.Name.IndexOf("router", StringComparison.OrdinalIgnoreCase) > 0 Then
                ' This is the Router
                Dim prop As SapMessageProperty
                ' Property names are compared lower-cased, and the setters are called only when a
                ' value differs, so unchanged values cost no write lock.
                For Each prop In message.GetPropertyList.Values
                    Select Case prop.Name.ToLower
                        Case "name"
                            If RouterName <> prop.Value Then
                                RouterName = prop.Value
                            End If
                        Case "description"
                            If RouterDescription <> prop.Value Then
                                RouterDescription = prop.Value
                            End If
                    End Select
                Next
                CheckSync(message)
            ElseIf fullPath.Name.IndexOf("virtualbaseio", StringComparison.OrdinalIgnoreCase) > -1 Then
                CheckSync(message)
            End If

        End Sub

        ''' <summary>
        ''' Returns all the IOs with the specified Device Path
        ''' </summary>
        ''' <param name="path"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDeviceIos(path As String) As IList(Of IIO) Implements IRouter.GetDeviceIos
            ' Matches the control port path case-insensitively and returns sources before
            ' destinations; an unknown path gives an empty list, never Nothing.
            Dim list As IList(Of IIO) = New List(Of IIO)
            For Each item As ISource In m_Sources
                If String.Equals(item.Path.ControlPortPath, path, StringComparison.OrdinalIgnoreCase) Then list.Add(item)
            Next
            For Each item As IDestination In m_Destinations
                If String.Equals(item.Path.ControlPortPath, path, StringComparison.OrdinalIgnoreCase) Then list.Add(item)
            Next
            Return list
        End Function

#End Region

#Region " Static "

        ''' <summary>
        ''' The formatting is left to the destination, which receives the routed source or Nothing
        ''' when no source is routed.
        ''' </summary>
        Public Shared Function GetCompiledPatchStat(router As IRouter, destination As IDestination) As String
            Dim result As String = String.Empty
            Dim source As ISource = router.GetSourceRoutedToDestination(destination)
            result = destination.GetStatString(source)
            Return result
        End Function

        ''' <summary>
        ''' Keeps only the first two path segments, the router collection and the router itself,
        ''' joined by the object separator, so a message about any sub-object becomes an Indi
        ''' message addressing its router; fewer than two segments, or a first one not starting with
        ''' "Routers", gives Nothing.
        ''' </summary>
        Private Shared Function ToRouterSapMessage(message As SapMessage) As SapMessage
            ' make a Router Sap message from the received message
            Dim result As SapMessage = Nothing
            Dim messageObjectPath As IList(Of String) = message.GetEnumeratedObjectPath(False)
            If messageObjectPath.Count > 1 AndAlso messageObjectPath(0).StartsWith("Routers", StringComparison.OrdinalIgnoreCase) Then

                Dim objectPath As String = String.Format("{1}{0}{2}", LwcpMessageBase.GetObjectSeparator, messageObjectPath(0), messageObjectPath(1))
                result = New SapMessage(SapMessage.Operations.Indi, objectPath, Nothing, Nothing)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing when the path does not lead to a router or the router segment has no
        ''' integer id, so callers must check the result.
        ''' </summary>
        Public Shared Function CreateRouter(message As SapMessage) As IRouter
            Dim result As IRouter = Nothing
            Dim objectFullName As LwcpMessageObjectFullName
            Dim Id As Integer
            Dim convertedMessage As SapMessage = ToRouterSapMessage(message)

            If convertedMessage IsNot Nothing Then
                'get the RouterId from the Path
                Dim messageObjectPath As IList(Of String) = convertedMessage.GetEnumeratedObjectPath(False)
                If messageObjectPath.Count > 1 AndAlso messageObjectPath(0).StartsWith("Routers", StringComparison.OrdinalIgnoreCase) Then
                    objectFullName = LwcpMessageObjectFullName.Parse(messageObjectPath(1))
                    If Integer.TryParse(objectFullName.Id, Id) Then
                        'OK We have a router So what kind  of a Router
                        ' make a new one depending on name.  This looks for the indicator in the Routers Name
                        Select Case objectFullName.Name.ToLower
                            Case "axiaaudiorouter"
                                ' Each router is built with the two-segment converted message as
                                ' its own SAP path, which SendSyncMessages later subscribes to.
                                result = New AudioRouter(Id, convertedMessage)
                            Case "axiagpiorouter"
                                result = New GpioRouter(Id, convertedMessage)
                            Case "virtualrouter"
                                result = New VirtualRouter(Id, convertedMessage)
                            Case Else
                                result = New UnknownRouter(Id, convertedMessage)
                        End Select
                    End If
                End If
            End If

            If result IsNot Nothing Then
                'now add the other values, if any
                Dim Prop As SapMessageProperty
                ' Properties are read from the original message, since the converted one carries
                ' none; both "name" and "routername" set the router name.
                For Each Prop In message.GetPropertyList.Values
                    If String.Equals(Prop.Name, "name", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Prop.Name, "routername", StringComparison.OrdinalIgnoreCase) Then
                        result.RouterName = Prop.Value
                    ElseIf String.Equals(Prop.Name, "description", StringComparison.OrdinalIgnoreCase) Then
                        result.RouterDescription = Prop.Value
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Scans the path segments for the first "#[...]" part that parses to a PathIO with a
        ''' non-empty HostIoId; parses with an empty HostIoId are dropped and the scan continues,
        ''' and Nothing is returned if none qualifies.
        ''' </summary>
        Public Shared Function GetIoPathfromRouterSapMessage(message As SapMessage) As PathIO
            Dim result As PathIO = Nothing
            Dim PathString As String
            If message.ObjectPath.StartsWith("Routers", StringComparison.OrdinalIgnoreCase) Then
                Dim OpPath As IList(Of String) = message.GetEnumeratedObjectPath(False)
                For Each path As String In OpPath
                    If path.Contains("#[") Then
                        ' A segment like "X#[P]" splits into "X" and "P]" and the trailing bracket
                        ' is trimmed; a segment beginning with "#[" gives one part because empty
                        ' entries are removed, and is skipped.
                        Dim strings() As String = path.Split({"#["}, StringSplitOptions.RemoveEmptyEntries)
                        If strings.Count = 2 Then
                            PathString = strings(1).TrimEnd("]"c)
                            If PathIO.TryParse(PathString, result) Then
                                If Not result.HostIoId.IsNullOrEmpty Then
                                    Exit For
                                End If
                                result = Nothing
                            End If
                        End If
                    End If
                Next
            End If

            Return result
        End Function

#End Region

        ''' <summary>
        ''' Builds "Routers#0." followed by the router's name-with-id, the same two-segment form
        ''' CreateRouter expects.
        ''' </summary>
        Public Shared Function GetRouterObjectPath(ByVal router As IRouter) As String
            Return String.Format("{0}#0.{1}", "Routers", router.GetSapObjectNameWithId)
        End Function

        ''' <summary>
        ''' Dictionary.Add throws on duplicate keys, so the base result must not already contain
        ''' "Sources" or "Destinations".
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim results As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists()
            results.Add("Sources", Me.Sources)
            results.Add("Destinations", Me.Destinations)
            Return results
        End Function

        ''' <summary>
        ''' Returns a list holding the property name only when a value actually changed, and an
        ''' empty list for unchanged values, unparsable ids or unknown names.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim results As New List(Of String)
            Dim realvalue As String
            Dim wasChanged As Boolean = False
            ' The raw value is cleaned once up front so every branch compares and stores the same
            ' form.
            realvalue = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "RouterId", StringComparison.OrdinalIgnoreCase) Then
                Dim routerId As Integer
                If Integer.TryParse(realvalue, routerId) Then
                    If Me.RouterId <> routerId Then
                        Me.RouterId = routerId
                        wasChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "RouterName", StringComparison.OrdinalIgnoreCase) Then
                If RouterName <> realvalue Then
                    RouterName = realvalue
                    wasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "RouterDescription", StringComparison.OrdinalIgnoreCase) Then
                If RouterDescription <> realvalue Then
                    RouterDescription = realvalue
                    wasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "RouterSapPath", StringComparison.OrdinalIgnoreCase) Then
                Dim newSapPath As SapMessageAsSapObject = Nothing
                ' A CRLF is appended before parsing the path, and the stored path is replaced only
                ' when the parsed one is not equivalent to the current one.
                newSapPath = SapMessageAsSapObject.Parse(realvalue & ControlChars.CrLf)
                If newSapPath IsNot Nothing AndAlso Not SapMessage.IsEquivalentTo(Me.SyncItemSapPathMessage, newSapPath) Then
                    Me.SyncItemSapPathMessage = newSapPath
                    wasChanged = True
                End If
            End If

            If wasChanged Then
                results.Add(PropertyName)
            End If
            Return results
        End Function
        ''' <summary>
        ''' Names not handled here fall through to the base lookup; since RouterId and IsSynced are
        ''' boxed values, those names never reach the base.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "RouterId", StringComparison.OrdinalIgnoreCase) Then
                result = RouterId
            ElseIf String.Equals(propertyName, "RouterName", StringComparison.OrdinalIgnoreCase) Then
                result = RouterName
            ElseIf String.Equals(propertyName, "RouterDescription", StringComparison.OrdinalIgnoreCase) Then
                result = RouterDescription
            ElseIf String.Equals(propertyName, "RouterSapPath", StringComparison.OrdinalIgnoreCase) Then
                result = SyncItemSapPathMessage
            ElseIf String.Equals(propertyName, sm_IsSynced_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = IsSynced
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                result = FriendlyName
            End If

            If result Is Nothing Then
                result = MyBase.GetBasePropertyValueByName(propertyName)
            End If
            Return result
        End Function
    End Class

End Namespace
