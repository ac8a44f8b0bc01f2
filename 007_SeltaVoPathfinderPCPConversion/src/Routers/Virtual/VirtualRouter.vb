' Turns a virtual router's SAP messages into virtual source and destination IOs with linked base
' IOs, and decides when the router counts as synced. ProcessSapRouterMessage records each base-IO
' link on its owning IO, queues that IO in the pending-reference dictionary, restarts a ten-second
' timer and raises NeedReference. CheckSync only marks the router synced after a done message
' inside the iteration window, and then only once the pending queue is empty or the timer has
' fired. The shared functions build SAP creation messages for a router and its IOs, compare two
' routers into delete and create messages, and check a temporary router for missing references.
' Get_hdrSToC_FullPBayInfo renders sources and destinations, in path order, as a PCP patch bay
' command under the base router's read lock.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports NLog
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual.IOs
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Utilities
Imports System.Timers

Namespace Routers.Virtual


''' <summary>
''' Reports itself as a lockable, virtual router without GPIO or meters, and keeps its own sync rule
''' that also waits on pending base-IO references.
''' </summary>
<SapObject()> _
Public Class VirtualRouter
    Inherits BaseRouter
    Implements IVirtualRouter

    ''' <summary>
    ''' Holds the virtual IOs whose base-IO links were added or repointed and still need a
    ''' reference; the AttemptIndex always starts at 0, and TryAdd keeps the existing entry if the
    ''' IO is already queued. Nothing in this class removes entries; PendingReferences hands out
    ''' this same dictionary.
    ''' </summary>
    Private cm_PendingReferences As New ConcurrentDictionary(Of IVirtualIo, AttemptIndex)
    ''' <summary>
    ''' Set once a done message arrives with an iteration inside the sync window; nothing in this
    ''' class clears it, so it is the first of the two conditions CheckSync needs.
    ''' </summary>
    Private m_PreSynced As Boolean = False
    Public Shared sm_Logger As Logger = LogManager.GetLogger(GetType(VirtualRouter).FullName)
    ''' <summary>
    ''' Ten-second timer; WithEvents wires its Elapsed event to the handler below, which turns it
    ''' into a one-shot countdown that ResetPendingReferencesTimeout restarts.
    ''' </summary>
    Private WithEvents m_PendingReferencesTimeout As Timers.Timer = New Timers.Timer(10000)
    ''' <summary>
    ''' Lets CheckSync finish syncing while references are still pending, once the timer has run
    ''' out.
    ''' </summary>
    Private m_PendingTimedOut As Boolean = False

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadOnly], SapPropertyAttribute.SyntaxTypes.[Boolean], False, False, "", False, "", "")> _
    Public Overrides ReadOnly Property CanLock As Boolean
        Get
            Return True
        End Get
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadOnly], SapPropertyAttribute.SyntaxTypes.[Boolean], False, False, "", False, "", "")> _
    Public Overrides ReadOnly Property HasGpio As Boolean
        Get
            Return False
        End Get
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadOnly], SapPropertyAttribute.SyntaxTypes.[Boolean], False, False, "", False, "", "")> _
    Public Overrides ReadOnly Property HasMeters As Boolean
        Get
            Return False
        End Get
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadOnly], SapPropertyAttribute.SyntaxTypes.[Boolean], False, False, "", False, "", "")> _
    Public Overrides ReadOnly Property IsGpioByPin As Boolean
        Get
            Return False
        End Get
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.[ReadOnly], SapPropertyAttribute.SyntaxTypes.[Boolean], False, False, "", False, "", "")> _
    Public Overrides ReadOnly Property IsVirtual As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the live field, so callers that add or remove entries change the queue CheckSync
    ''' tests.
    ''' </summary>
    Public ReadOnly Property PendingReferences As ConcurrentDictionary(Of IVirtualIo, AttemptIndex)
        Get
            Return cm_PendingReferences
        End Get
    End Property

    Public Overrides ReadOnly Property SystemIoType As SystemIoTypes
        Get
            Return SystemIoTypes.Virtual
        End Get
    End Property

    ''' <summary>
    ''' Raised each time a base IO is added or its path changes; the event args carry no data, so
    ''' handlers must read PendingReferences to see which IOs need work.
    ''' </summary>
    Public Event NeedReference As EventHandler(Of NeedReferenceEventArgs)
    ''' <summary>
    ''' Runs on the caller's thread, right after the IO was queued and the timer restarted.
    ''' </summary>
    Private Sub OnNeedReference()
        RaiseEvent NeedReference(Me, New NeedReferenceEventArgs())
    End Sub

    ''' <summary>
    ''' Each constructor only forwards its arguments to BaseRouter.
    ''' </summary>
    Public Sub New()

        MyBase.New()
    End Sub

    Public Sub New(ByVal routerId As Integer)

        MyBase.New(routerId)
    End Sub

    Public Sub New(ByVal routerId As Integer, ByVal routerName As String)

        MyBase.New(routerId, routerName)
    End Sub

    Public Sub New(ByVal routerId As Integer, ByVal routerName As String, ByVal sapPath As SapMessage)

        MyBase.New(routerId, routerName, sapPath)
    End Sub

    Public Sub New(ByVal routerId As Integer, ByVal sapPath As SapMessage)

        MyBase.New(routerId, sapPath)
    End Sub

    ''' <summary>
    ''' Reads the Trxi system item as an integer iteration; an empty or non-numeric value gives 0.
    ''' For example, Trxi "abc" yields 0. A done message whose iteration lies between
    ''' ROUTER_SYNC_ITERATOR_BASE and 15952, inclusive, sets m_PreSynced.
    ''' </summary>
    Protected Overrides Sub CheckSync(message As SapMessage)
        If (IsSynced = False) Then
            Dim iterator As String = message.GetTrxi
            Dim iteration As Integer
            ' A failed TryParse already leaves 0; the explicit assignment also covers the
            ' empty-string case, which skips parsing.
            If (iterator = String.Empty OrElse Integer.TryParse(iterator, iteration) = False) Then
                iteration = 0
            End If

            If (message.SystemItem_Done AndAlso _
                iteration >= ROUTER_SYNC_ITERATOR_BASE AndAlso _
                iteration <= 15952) Then
                m_PreSynced = True
            End If

            ' Runs for every message while unsynced, not only for the done message, so a pending
            ' queue that emptied meanwhile is noticed on the next message.
            CheckSync()
        End If
    End Sub

    ''' <summary>
    ''' Second stage of syncing: it needs m_PreSynced, then either an empty pending queue or a fired
    ''' timeout. The timer handler only sets the flag, so a timeout takes effect at the next call to
    ''' this method.
    ''' </summary>
    Public Overloads Sub CheckSync()
        If IsSynced = False _
            AndAlso m_PreSynced = True _
        Then
            If cm_PendingReferences.Count = 0 _
                OrElse m_PendingTimedOut = True Then

                IsSynced = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disabling before enabling restarts the full ten-second countdown from zero, so each new
    ''' pending reference extends the wait. Once synced, the timer stays off and the timeout flag is
    ''' left as it was.
    ''' </summary>
    Public Sub ResetPendingReferencesTimeout()
        m_PendingReferencesTimeout.Enabled = False

        If m_IsSynced = False Then
            m_PendingTimedOut = False

            m_PendingReferencesTimeout.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread; turning the timer off makes it fire once per reset instead of
    ''' every ten seconds.
    ''' </summary>
    Private Sub m_PendingReferencesTimeout_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_PendingReferencesTimeout.Elapsed
        m_PendingReferencesTimeout.Enabled = False
        m_PendingTimedOut = True
    End Sub

    ''' <summary>
    ''' Base processing runs first; only messages whose last path segment is a VirtualBaseIo go on
    ''' to link a base IO to its owning virtual source or destination.
    ''' </summary>
    Public Overrides Sub ProcessSapRouterMessage(message As SapMessage)
        MyBase.ProcessSapRouterMessage(message)

        Dim basePath As PathIO = Nothing
        Dim io As PathIO = Nothing
        Dim dic As ConcurrentDictionary(Of PathIO, PathIO) = Nothing

        Dim objects As IList(Of String) = message.GetEnumeratedObjectPath(False)
        Dim lastObject As Lwcp.LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(objects.Last)
        If (String.Equals(lastObject.Name, "VirtualBaseIo", StringComparison.OrdinalIgnoreCase)) Then

            Dim properties As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList

            Dim orderIndex As Integer = -1
            ' The OrderIndex property wins when it parses; otherwise the last segment's id is
            ' used, and a blank or non-numeric id gives -1. For example, no OrderIndex property
            ' and last segment id "2" gives orderIndex 2.
            If properties.ContainsKey("OrderIndex") AndAlso _
                Integer.TryParse(properties.Item("OrderIndex").Value, orderIndex) Then
            ElseIf lastObject.Id.Trim = String.Empty OrElse _
                Integer.TryParse(lastObject.Id, orderIndex) = False Then

                orderIndex = -1
            End If

            ' A message with three or fewer path segments, or without a Path property, is ignored.
            If (objects.Count > 3 AndAlso properties.ContainsKey("Path")) Then
                ' An unparsable Path or an orderIndex of -1 drops the message silently.
                If (PathIO.TryParse(properties.Item("Path").Value, basePath) AndAlso orderIndex > -1) Then

                    ' The first three segments address the owning IO, whose type is named in
                    ' segment index 2.
                    Dim sourceObjects As New List(Of String)
                    For i = 0 To 2
                        sourceObjects.Add(objects.Item(i))
                    Next
                    ' Only the path of this message matters; it exists just so GetSource and
                    ' GetDestination can look up the owner.
                    Dim sourceMessage As New SapMessage(message.Operation, _
                                                        String.Join(SapMessage.GetObjectSeparator, sourceObjects), _
                                                        Nothing, _
                                                        Nothing)

                    Dim virtualIo_Child As IVirtualIo = Nothing

                    ' Any other segment type leaves virtualIo_Child as Nothing and the message is
                    ' ignored.
                    If objects.Item(2).StartsWith(GetType(VirtualSource).Name) Then
                        Dim source As ISource = GetSource(sourceMessage)
                        virtualIo_Child = TryCast(source, IVirtualIo)
                    ElseIf objects.Item(2).StartsWith(GetType(VirtualDestination).Name) Then
                        Dim destination As IDestination = GetDestination(sourceMessage)
                        virtualIo_Child = TryCast(destination, IVirtualIo)
                    End If

                    If (virtualIo_Child IsNot Nothing) Then

                        Dim pendingAdded As Boolean = False
                        ' Same path and order index means the link is already known, so nothing is
                        ' queued. Same index with another path repoints the link, clears its
                        ' reference and queues the IO. For example, base IO index 1 at path A
                        ' receiving path B becomes path B with an empty reference.
                        For Each base As VirtualBaseIo In virtualIo_Child.BaseIos
                            If Object.Equals(base.Path, basePath) AndAlso _
                                base.OrderIndex = orderIndex Then
                                pendingAdded = True

                                Exit For
                            ElseIf Object.Equals(base.Path, basePath) = False AndAlso base.OrderIndex = orderIndex Then
                                pendingAdded = True

                                base.Path = basePath
                                base.Reference = String.Empty
                                ' If the IO is already pending, its existing AttemptIndex is kept.
                                cm_PendingReferences.TryAdd(virtualIo_Child, New AttemptIndex(0))
                                ResetPendingReferencesTimeout()
                                OnNeedReference()
                            End If
                        Next

                        ' No base IO carried this order index, so a new one is added, the owner is
                        ' queued, the countdown restarts and NeedReference is raised.
                        If pendingAdded = False Then
                            virtualIo_Child.BaseIos.TryAdd(New VirtualBaseIo(basePath, orderIndex), Nothing)
                            cm_PendingReferences.TryAdd(virtualIo_Child, New AttemptIndex(0))
                            ResetPendingReferencesTimeout()
                            OnNeedReference()
                        End If

                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles three object types: a VirtualBaseIo is removed from its parent IO's BaseIos, while a
    ''' VirtualSource or VirtualDestination is removed from the router.
    ''' </summary>
    Public Overrides Sub RemoveIo(message As SapMessage)
        Dim messageObjectType As String = message.GetMessageObjectType

        If String.Equals(messageObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualBaseIo)), StringComparison.OrdinalIgnoreCase) Then
            Dim parentIo As VirtualIo = Nothing
            Dim objects As List(Of String) = message.GetEnumeratedObjectPath(False).ToList
            ' Dropping the last segment leaves the parent IO's path.
            objects.Remove(objects.Last)
            Dim parentObjectPath As String = String.Join(SapMessage.GetObjectSeparator, objects)
            ' The Indi operation only carries the path, so GetMessageObjectType, GetSource and
            ' GetDestination can read it.
            Dim parentMessage As New SapMessage(SapMessage.Operations.Indi, parentObjectPath, Nothing, Nothing)
            Dim parentObjectType As String = parentMessage.GetMessageObjectType

            ' The id of the removed segment is the order index as text.
            Dim orderIndexStr As String = message.GetMessageObjectId
            If String.Equals(parentObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualSource)), StringComparison.OrdinalIgnoreCase) Then
                Dim source = GetSource(parentMessage)
                If source IsNot Nothing Then
                    parentIo = TryCast(source, VirtualIo)
                End If
            ElseIf String.Equals(parentObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualDestination)), StringComparison.OrdinalIgnoreCase) Then
                Dim destination As IDestination = GetDestination(parentMessage)
                If (destination IsNot Nothing) Then
                    parentIo = TryCast(destination, VirtualIo)
                End If
            End If

            If (parentIo Is Nothing = False) Then
                For Each io As VirtualBaseIo In parentIo.BaseIos
                    ' The match is a text comparison, so id "2" matches OrderIndex 2 but "02" does
                    ' not; only the first match is removed, and no match removes nothing.
                    If orderIndexStr = io.OrderIndex.ToString Then
                        parentIo.BaseIos.TryRemove(io, Nothing)

                        Exit For
                    End If
                Next
            End If

        ElseIf String.Equals(messageObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualSource)), StringComparison.OrdinalIgnoreCase) Then
            Dim source = GetSource(message)
            If (source Is Nothing = False) Then
                RemoveSource(source)
            End If

        ElseIf String.Equals(messageObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualDestination)), StringComparison.OrdinalIgnoreCase) Then
            Dim destination = GetDestination(message)
            If (destination Is Nothing = False) Then
                RemoveDestination(destination)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Empties destinations, then sources, through SilentClear, without taking the read/write lock.
    ''' </summary>
    Public Sub ClearAllIos() Implements IVirtualRouter.ClearAllIos
        m_Destinations.SilentClear()
        m_Sources.SilentClear()
    End Sub

    ''' <summary>
    ''' Builds patch bay command 16. Each entry is "{Id}_{Name}", then Reference, then Description,
    ''' joined by sm_CHR252; for example, Id 7, Name Mic, Reference R1 and Description Desk give
    ''' 7_Mic, R1 and Desk joined that way. Entries are joined by sm_End255, and sm_EOE separates
    ''' the source block from the destination block.
    ''' </summary>
    Public Function Get_hdrSToC_FullPBayInfo() As PcpCommand Implements IVirtualRouter.Get_hdrSToC_FullPBayInfo
        Dim command As New PcpCommand

        Dim sourceNames() As String = Nothing
        Dim destinationNames() As String = Nothing

        ' A timeout of -1 waits as long as needed for the read lock.
        If (m_ThreadLocker.TryEnterReadLock(-1) = True) Then

            Try
                'sources
                ' Sorting by Path.Sortable keeps the patch bay listing in the same order whatever
                ' order the collection holds.
                Dim sortedSources = Me.m_Sources.OrderBy(Function(io) io.Path.Sortable).ToList
                ' With no sources, ReDim to -1 gives an empty array, so that block joins to an
                ' empty string.
                ReDim sourceNames(sortedSources.Count - 1)
                Dim i_sources As Int32 = 0
                For Each item As IVirtualSource In sortedSources
                    sourceNames(i_sources) = String.Format("{1}_{2}{0}{3}{0}{4}", _
                            PcpCommand.sm_CHR252, _
                            item.Id.ToString, _
                            item.Name, _
                            item.Reference, _
                            item.Description)
                    i_sources += 1
                Next

                'destinations
                Dim sortedDestinations = Me.m_Destinations.OrderBy(Function(io) io.Path.Sortable).ToList
                ReDim destinationNames(sortedDestinations.Count - 1)
                Dim i_destinations As Int32 = 0
                For Each item As IVirtualDestination In sortedDestinations
                    destinationNames(i_destinations) = String.Format("{1}_{2}{0}{3}{0}{4}", _
                            PcpCommand.sm_CHR252, _
                            item.Id.ToString, _
                            item.Name, _
                            item.Reference, _
                            item.Description)
                    i_destinations += 1
                Next
            Catch ex As Exception
                sm_Logger.Log(LogLevel.Error, "VirtualRouter_Get_hdrSToC_FullPBayInfo" & ex.Message)
            End Try

            Me.m_ThreadLocker.ExitReadLock()
        End If

        ' The command is filled in even if the read lock was not obtained.
        With command
            .Command = 16
            .RouterId = Me.RouterId

            .Data = String.Format("{0}{1}{2}", String.Join(PcpCommand.sm_End255, sourceNames), _
                                  PcpCommand.sm_EOE, _
                                  String.Join(PcpCommand.sm_End255, destinationNames))
        End With

        Return command
    End Function

    ''' <summary>
    ''' Builds an Init message on path Routers#0.VirtualRouter that carries only the name property.
    ''' Trxi is a random non-negative number, so two calls never match on system items;
    ''' CompareRouterCreationMessages ignores system items for this reason.
    ''' </summary>
    Public Shared Function GetRouterCreationSapMessage(ByVal vRouter As IVirtualRouter) As SapMessage
        Dim routerCreationProperties As New List(Of String)

        routerCreationProperties.Add(New SapMessageProperty("name", vRouter.RouterName).ToString)

        Dim systemItems As New List(Of SapMessageSystemItem)
        systemItems.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Indi, String.Empty))
        systemItems.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, New Random().Next.ToString))

        Dim objectPath As String = String.Format("{0}#0.{1}", "Routers", "VirtualRouter")
        Return New SapMessage(SapMessage.Operations.Init, _
                                objectPath, _
                                routerCreationProperties, _
                                systemItems)
    End Function

    ''' <summary>
    ''' Builds creation messages for sources, then destinations, each ordered by Id: one Init per
    ''' IO, followed by messages for its base IOs. The ByRef router is never reassigned.
    ''' </summary>
    Public Shared Function GetIoCreationSapMessages(ByRef vRouter As IVirtualRouter) As IList(Of SapMessage)
        Dim returnMessages As IList(Of SapMessage) = New List(Of SapMessage)
        ' Despite its name, the lambda serves sources and destinations alike; ll_IoType gives the
        ' last path segment.
        Dim addSource As Func(Of IVirtualIo, String, IList(Of SapMessage)) = _
            Function(io As IVirtualIo, ll_IoType As String) As IList(Of SapMessage)

                Dim ioMessages As IList(Of SapMessage) = New List(Of SapMessage)

                If (io IsNot Nothing) Then
                    Dim objectPath As String = String.Format("{0}#0.{1}", _
                                                             "Routers", _
                                                             "VirtualRouter")

                    Dim systemItems As New List(Of SapMessageSystemItem)
                    systemItems.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Indi, String.Empty))

                    Dim propertyList As New List(Of String)
                    propertyList.Add(
                                    New SapMessageProperty("id", io.Id.ToString).ToString)
                    propertyList.Add(
                                    New SapMessageProperty("level", io.Path.Level).ToString)
                    propertyList.Add(
                                    New SapMessageProperty("name", io.Name).ToString)
                    propertyList.Add(
                                    New SapMessageProperty("description", io.Description).ToString)
                    ' The IO path holds its level, not its id; for example, level 2 of type
                    ' VirtualSource gives Routers#0.VirtualRouter#2.VirtualSource. The id travels
                    ' only as a property, which CompareIoCreationMessages appends again when
                    ' building deletes.
                    Dim objecctName = String.Format("{0}#{1}.{2}", objectPath, io.Path.Level, ll_IoType)
                    Dim initSource As New SapMessage(SapMessage.Operations.Init, _
                                                     objecctName, propertyList, systemItems)

                    ioMessages.Add(initSource)

                    ' Each comma-separated position in Reference is an order index; for example,
                    ' "A,B" gives positions 0 and 1. Base IOs whose order index has no position
                    ' produce no message.
                    Dim referenceArray() As String = io.Reference.Split(",")
                    Dim referenceCount As Integer = 0
                    For Each Reference In referenceArray
                        Dim newBaseIO As Boolean = False
                        ' Every base IO at this position with a non-null path yields an Init
                        ' message carrying orderIndex and path, under the parent path plus
                        ' #Id.VirtualBaseIo. All of them share the IO's systemItems list.
                        For Each base As VirtualBaseIo In io.BaseIos
                            If base.OrderIndex = referenceCount AndAlso base.Path IsNot Nothing Then

                                propertyList = New List(Of String)
                                propertyList.Add(
                                                New SapMessageProperty("orderIndex", base.OrderIndex.ToString).ToString)
                                propertyList.Add(
                                                New SapMessageProperty("path", base.Path.ToString).ToString)

                                Dim objectName As String = String.Format("{0}#{1}.{2}", objecctName, io.Id.ToString, "VirtualBaseIo")
                                Dim initBase As New SapMessage(SapMessage.Operations.Init, _
                                                        objectName, propertyList, systemItems)
                                ioMessages.Add(initBase)

                                newBaseIO = True
                            End If
                        Next
                        ' A position with no base IO whose reference text is "00000000" gets a Nop
                        ' message with a default PathIO path; CompareIoCreationMessages pairs it
                        ' by path and orderIndex alone.
                        If newBaseIO = False Then
                            If Reference = "00000000" Then
                                propertyList = New List(Of String)
                                propertyList.Add(
                                         New SapMessageProperty("orderIndex", referenceCount.ToString).ToString)
                                propertyList.Add(
                                                New SapMessageProperty("path", New PathIO().ToString).ToString)

                                Dim objectName As String = String.Format("{0}#{1}.{2}", objecctName, io.Id.ToString, "VirtualBaseIo")
                                Dim initBase As New SapMessage(SapMessage.Operations.Nop, _
                                                        objectName, propertyList, systemItems)
                                ioMessages.Add(initBase)

                            End If
                        End If
                        referenceCount += 1
                    Next
                End If

                Return ioMessages
            End Function

        Dim ioType As String = "VirtualSource"

        For Each source In vRouter.GetAllSources.OrderBy(Function(item) item.Id)
            Dim virtualSourceIo As IVirtualIo = TryCast(source, IVirtualIo)
            If (virtualSourceIo Is Nothing = False) Then
                Dim messagesAdded As IList(Of SapMessage)
                ' A failure on one IO is logged and that IO contributes no messages; the remaining
                ' IOs are still processed.
                Try
                    messagesAdded = addSource.Invoke(virtualSourceIo, ioType)
                Catch ex As Exception
                    sm_Logger.Log(LogLevel.Error, "Error getting virtual IO Source Creation message")
                    messagesAdded = New List(Of SapMessage)
                End Try

                For Each message In messagesAdded
                    returnMessages.Add(message)
                Next
            End If
        Next

        ioType = "VirtualDestination"
        For Each destination In vRouter.GetAllDestinations.OrderBy(Function(item) item.Id)
            Dim virtualDestinationIo As IVirtualIo = TryCast(destination, IVirtualIo)
            If (virtualDestinationIo Is Nothing = False) Then
                Dim messagesAdded As IList(Of SapMessage)
                Try
                    messagesAdded = addSource.Invoke(virtualDestinationIo, ioType)
                Catch ex As Exception
                    sm_Logger.Log(LogLevel.Error, "Error getting virtual IO Destination Creation message")
                    messagesAdded = New List(Of SapMessage)
                End Try

                For Each message In messagesAdded
                    returnMessages.Add(message)
                Next
            End If
        Next

        Return returnMessages
    End Function

    ''' <summary>
    ''' Operation and ObjectPath are compared case-insensitively, then the property counts. After
    ''' that, each original property must exist by name in the new message with a case-sensitively
    ''' equal value; the router id property is skipped unless IncludIdInAnalysis is set.
    ''' </summary>
    Private Shared Function CompareRouterCreationMessages(ByVal originalRouterMessage As SapMessage, _
                                                          ByVal newRouterMessage As SapMessage, _
                                                          Optional ByVal IncludIdInAnalysis As Boolean = False) As Boolean
        Dim messageEqual As Boolean = True

        If String.Equals(originalRouterMessage.Operation, newRouterMessage.Operation, StringComparison.OrdinalIgnoreCase) = False Then
            messageEqual = False
        End If

        If messageEqual AndAlso _
            String.Equals(originalRouterMessage.ObjectPath, newRouterMessage.ObjectPath, StringComparison.OrdinalIgnoreCase) = False Then
            messageEqual = False
        End If

        If messageEqual AndAlso _
            originalRouterMessage.PropertyList.Count <> newRouterMessage.PropertyList.Count Then
            messageEqual = False
        Else
            Dim originalRouterProperties As Dictionary(Of String, SapMessageProperty) = originalRouterMessage.GetPropertyList
            Dim newRouterProperties As Dictionary(Of String, SapMessageProperty) = newRouterMessage.GetPropertyList

            For Each [property] In originalRouterProperties.Values
                If String.Equals([property].Name, BaseRouter.sm_RouterId_PropertyName) = False OrElse _
                    IncludIdInAnalysis = True Then

                    If (newRouterProperties.ContainsKey([property].Name)) Then
                        Dim newProperty = newRouterProperties.Item([property].Name)
                        If (String.Equals(newProperty.Value, [property].Value)) Then

                        Else
                            messageEqual = False

                            Exit For
                        End If

                    Else
                        messageEqual = False

                        Exit For
                    End If
                End If
            Next
        End If

        Return messageEqual
    End Function

    ''' <summary>
    ''' Pairs off equivalent old and new messages, turns unmatched old messages into Del messages,
    ''' appends unmatched new messages, then adds base-IO creations for parents that are being
    ''' re-created.
    ''' </summary>
    Private Shared Function CompareIoCreationMessages(ByVal originalRouterMessages As IList(Of SapMessage), ByVal newRouterMessages As IList(Of SapMessage)) As List(Of SapMessage)
        '--------------------------------------------------------
        ' Declares
        '--------------------------------------------------------
        Dim returnMessages As List(Of SapMessage) = New List(Of SapMessage)

        '--------------------------------------------------------
        ' Removes Matches IO property changes
        '--------------------------------------------------------
        Dim newMessages As List(Of SapMessage) = newRouterMessages.ToList
        Dim oldMessages As List(Of SapMessage) = originalRouterMessages.ToList
        ' Walking backwards keeps RemoveAt(i) from shifting indexes not yet visited. The GoTo
        ' leaves the inner For Each right after newMessages.Remove, which matters because a List
        ' changed during enumeration throws on the next step.
        For i = oldMessages.Count - 1 To 0 Step -1
            Dim oldMessage = oldMessages(i)
            For Each newMessage In newMessages
                If (oldMessage.IsEquivalentTo(newMessage) = True) Then
                    newMessages.Remove(newMessage)
                    oldMessages.RemoveAt(i)

                    GoTo ContinueLoop
                ElseIf newMessage.Operation = SapMessage.Operations.Nop AndAlso _
                    String.Equals(oldMessage.ObjectPath, _
                                   newMessage.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                    Dim oldProperties As Dictionary(Of String, SapMessageProperty) = oldMessage.GetPropertyList
                    Dim newProperties As Dictionary(Of String, SapMessageProperty) = newMessage.GetPropertyList

                    If (oldProperties.ContainsKey("orderIndex") AndAlso _
                        newProperties.ContainsKey("orderIndex")) Then
                        Dim oldOrderIndex = oldProperties.Item("orderIndex")
                        Dim newOrderIndex = newProperties.Item("orderIndex")
                        If (oldOrderIndex.Value = newOrderIndex.Value) Then
                            newMessages.Remove(newMessage)
                            oldMessages.RemoveAt(i)

                            GoTo ContinueLoop
                        End If
                    End If
                End If
            Next
ContinueLoop:
        Next

        '--------------------------------------------------------
        ' Updates property changes
        '--------------------------------------------------------
        For Each message In oldMessages
            Dim objectPath As String = message.ObjectPath
            Dim properties As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList
            If objectPath.EndsWith(SapObject.GetSapObjectNameByType(GetType(VirtualSource)), StringComparison.OrdinalIgnoreCase) Then
                If properties.ContainsKey(BaseIO.sm_Id_PropertyName) Then
                    objectPath = String.Concat(objectPath, _
                                               Lwcp.LwcpMessageBase.GetIdSeparator, _
                                               properties.Item(BaseIO.sm_Id_PropertyName).Value)
                End If

            ElseIf objectPath.EndsWith(SapObject.GetSapObjectNameByType(GetType(VirtualDestination)), StringComparison.OrdinalIgnoreCase) Then
                If properties.ContainsKey(BaseIO.sm_Id_PropertyName) Then
                    objectPath = String.Concat(objectPath, _
                                               Lwcp.LwcpMessageBase.GetIdSeparator, _
                                               properties.Item(BaseIO.sm_Id_PropertyName).Value)
                End If

            ElseIf objectPath.EndsWith(SapObject.GetSapObjectNameByType(GetType(VirtualBaseIo)), StringComparison.OrdinalIgnoreCase) Then
                If properties.ContainsKey(VirtualBaseIo.sm_OrderIndex_PropertyName) Then
                    objectPath = String.Concat(objectPath, _
                                               Lwcp.LwcpMessageBase.GetIdSeparator, _
                                               properties.Item(VirtualBaseIo.sm_OrderIndex_PropertyName).Value)
                End If
            End If

            Dim removeMessage As New SapMessage(SapMessage.Operations.Del, objectPath, Nothing, Nothing)
            returnMessages.Add(removeMessage)
        Next
        ' Deletes come first in the output, so removals precede the creations that replace them.
        returnMessages.AddRange(newMessages)

        '--------------------------------------------------------
        ' Updates property changes
        ' This code is compensating for a change that happens ni the creation routine
        ' This code does not need to be modified if there is not a creation logic change.
        '--------------------------------------------------------
        For Each newMessage In newRouterMessages
            If String.Equals(newMessage.GetMessageObjectType, SapObject.GetSapObjectNameByType(GetType(VirtualBaseIo)), StringComparison.OrdinalIgnoreCase) = False Then
                Continue For
            End If
            Dim match As Boolean = False
            For Each returnMessage In returnMessages
                If returnMessage.IsEquivalentTo(newMessage) = True Then
                    match = True

                    Exit For
                End If
            Next
            'Currently only base IO create messages are treateds in a special way
            If match = False Then
                Dim parentPath As String = newMessage.GetParentObjectPath
                Dim parentId As String = parentPath.GetMessageObjectId
                ' Strips the parent id and one separator character; for example, a parent path
                ' ending VirtualSource#5 with id 5 loses two characters and ends in VirtualSource,
                ' matching the id-less Init path.
                parentPath = parentPath.Substring(0, parentPath.Length - parentId.Length - 1)

                Dim parentIdProperty As New SapMessageProperty("Id", parentId)
                Dim parentIdText = parentIdProperty.ToString
                For Each compareMessage In returnMessages
                    If String.Equals(compareMessage.Operation, SapMessage.Operations.Init, StringComparison.OrdinalIgnoreCase) AndAlso _
                        String.Equals(compareMessage.ObjectPath, parentPath, StringComparison.OrdinalIgnoreCase) AndAlso _
                        compareMessage.PropertyList.Contains(parentIdText, StringComparer.OrdinalIgnoreCase) Then
                        ' Adding to the list being enumerated is followed at once by Exit For, so
                        ' the enumerator never advances after the change.
                        returnMessages.Add(newMessage)

                        Exit For
                    End If
                Next
            End If
        Next


        Return returnMessages
    End Function

    ''' <summary>
    ''' A Nothing newRouter gives an empty list. A Nothing originalRouter gives full creation of the
    ''' new router. Matching router messages give only the IO differences. Otherwise the router is
    ''' deleted and fully re-created from newRouter.
    ''' </summary>
    Public Shared Function GenerateDifferencingMessages(ByVal originalRouter As IVirtualRouter, _
                                                        ByVal newRouter As IVirtualRouter) As List(Of SapMessage)
        Dim returnMessages As New List(Of SapMessage)
        Dim routerPropertiesUpdated As Boolean = False

        If newRouter Is Nothing = False Then
            If (originalRouter Is Nothing = False) Then
                Dim createNewRouterMessageRecipe As SapMessage = GetRouterCreationSapMessage(originalRouter)
                Dim createNewRouterMessageModified As SapMessage = GetRouterCreationSapMessage(newRouter)
                If (CompareRouterCreationMessages(createNewRouterMessageRecipe, createNewRouterMessageModified)) Then
                    Dim compareIoCreationMsgs = CompareIoCreationMessages(GetIoCreationSapMessages(originalRouter), _
                                                                          GetIoCreationSapMessages(newRouter))
                    returnMessages.AddRange(compareIoCreationMsgs)
                Else
                    ' The delete uses the original router's path; the creation messages added
                    ' below then rebuild it with the new name and every IO.
                    Dim deleteRouterMessage = New SapMessage(SapMessage.Operations.Del, _
                                                         createNewRouterMessageRecipe.ObjectPath, _
                                                         Nothing, _
                                                         Nothing)
                    returnMessages.Add(deleteRouterMessage)
                    routerPropertiesUpdated = True
                End If

            Else
                routerPropertiesUpdated = True
            End If
        End If

        If routerPropertiesUpdated = True Then
            returnMessages.Add(GetRouterCreationSapMessage(newRouter))
            returnMessages.AddRange(GetIoCreationSapMessages(newRouter))
        End If

        Return returnMessages
    End Function

    ''' <summary>
    ''' Fails on the first IO that has no base IOs while its Reference is not "00000000", or that
    ''' has any base IO with an empty Reference. For example, a base IO repointed by
    ''' ProcessSapRouterMessage fails until its reference is filled again.
    ''' </summary>
    Public Shared Function ValidateTempRouter(ByVal tempRouter As IVirtualRouter) As Boolean
        Dim validated As Boolean = True

        'check for unpopulated source reverse reference.
        For Each source As IVirtualSource In tempRouter.Sources
            If source.BaseIos.Count = 0 AndAlso source.Reference <> "00000000" Then
                validated = False
                Exit For
            End If
            For Each base As VirtualBaseIo In source.BaseIos
                If base.Reference = String.Empty Then
                    validated = False
                    Exit For
                End If
            Next
            If validated = False Then
                Exit For
            End If
        Next

        'check for unpopulated destination reverse reference.
        For Each destination As IVirtualDestination In tempRouter.Destinations
            If destination.BaseIos.Count = 0 AndAlso destination.Reference <> "00000000" Then
                validated = False
                Exit For
            End If
            For Each base As VirtualBaseIo In destination.BaseIos
                If base.Reference = String.Empty Then
                    validated = False
                    Exit For
                End If
            Next
            If validated = False Then
                Exit For
            End If
        Next

        Return validated
    End Function

    ''' <summary>
    ''' Only forwards to the base implementation.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        Return MyBase.SetPropertyValueByName(PropertyName, value)
    End Function

    ''' <summary>
    ''' Router-specific flags are matched case-insensitively. They are boxed Booleans and never
    ''' Nothing, so a matched name never falls through; any other name goes to the base lookup.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim returnObject As Object = Nothing
        If String.Equals(propertyName, "CanLock", StringComparison.OrdinalIgnoreCase) Then
            returnObject = CanLock
        ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then
            returnObject = HasGpio
        ElseIf String.Equals(propertyName, "HasGpio", StringComparison.OrdinalIgnoreCase) Then
            returnObject = HasGpio
        ElseIf String.Equals(propertyName, "IsGpioByPin", StringComparison.OrdinalIgnoreCase) Then
            returnObject = IsGpioByPin
        ElseIf String.Equals(propertyName, "IsVirtual", StringComparison.OrdinalIgnoreCase) Then
            returnObject = IsVirtual
        End If

        If returnObject Is Nothing Then
            returnObject = MyBase.GetPropertyValueByName(propertyName)
        End If

        Return returnObject
    End Function

End Class
End Namespace
