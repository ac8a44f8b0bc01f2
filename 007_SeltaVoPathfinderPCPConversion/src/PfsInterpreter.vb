Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.PCPConversion.Clients
Imports SeltaVo.Pathfinder.PCPConversion.Routers
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Livewire.IOs
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Virtual.IOs
Imports SeltaVo.Pathfinder.PCPConversion.Scenes

''' <summary>
''' The PCP/SAP engine behind PathfinderClassicEmulator: it answers the PCP commands of the
''' clients from its DataRoot and asks the emulator to send SAP and PCP messages through events.
''' </summary>
<SapObject()>
Public Class PfsInterpreter
    Inherits SapObject

    ''' <summary>
    ''' Requests that wait for SAP replies: their trxi, from 19000 up, is the SyncItemId.
    ''' </summary>
    Private ReadOnly m_PendingRequests As New List(Of PendingPcpRequestItem)
    Private ReadOnly m_PendingReplies As New Dictionary(Of String, List(Of SapMessage))
    Private Shared ReadOnly sm_RequestIdGenerator As New SyncIdGenerator(19000, 950)
    ''' <summary>
    ''' The gain objects the open meters follow, with the clients that have each open, the
    ''' meter's point (router, source and destination id) by object path, and the clients by id.
    ''' </summary>
    Private WithEvents m_MeterSubscriptions As New SubscriptionCache
    Private ReadOnly m_MeterPoints As New ConcurrentDictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_MeterClients As New ConcurrentDictionary(Of String, IPcpClient)
    ''' <summary>
    ''' The device objects of the points whose silence clients follow, the point's silence key
    ''' by object path, and the clients by id.
    ''' </summary>
    Private WithEvents m_SilenceSubscriptions As New SubscriptionCache
    Private ReadOnly m_SilencePoints As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_SilenceClients As New ConcurrentDictionary(Of String, IPcpClient)
    ''' <summary>
    ''' New virtual routers whose creation over SAP is awaited, by the creation's trxi.
    ''' </summary>
    Private ReadOnly m_PendingVRouterCreates As New ConcurrentDictionary(Of String, PendingVRouterCreate)

    Public Event NeedRaiseDebugMessage(ByVal sender As Object, ByVal e As DebugMessageEventArgs)
    Public Event SceneListChanged As EventHandler(Of SceneListChangedEventArgs)
    Public Event SendRouterDefinitionChange As EventHandler(Of RouterDefinitionChangedEventArgs)
    Public Event SendPanelDefinitionChange As EventHandler(Of PanelDefinitionChangedEventArgs)
    Public Event SendPcpMessage(ByVal sender As Object, ByVal e As PcpMessageEventArgs)
    Public Event SendSapMessage(ByVal sender As Object, ByVal e As SendSapMessageEventArgs)

    Public ReadOnly Property DataRoot As New PfsDataRoot

    Public Property SapLoginState As Boolean

    Public Property SapSecurity As IUserSecurity

    Protected Sub OnSendPcpMessage(command As PcpCommand, client As IPcpClient)
        If command IsNot Nothing Then RaiseEvent SendPcpMessage(Me, New PcpMessageEventArgs(command, client))
    End Sub

    Protected Sub OnSendSapMessage(message As SapMessage)
        RaiseEvent SendSapMessage(Me, New SendSapMessageEventArgs(message))
    End Sub

    Private Sub OnDebug(text As String)
        RaiseEvent NeedRaiseDebugMessage(Me, New DebugMessageEventArgs(text))
    End Sub

    ''' <summary>
    ''' Sends a SAP Get whose replies (up to the one marked Done) come back to AnswerPending with
    ''' the request.
    ''' </summary>
    Private Sub RequestFromSap(e As PcpMessageEventArgs, message As SapMessage)
        Dim trxi As String = sm_RequestIdGenerator.GetNewSyncTxid().ToString
        message.SystemItem_Done = True
        If Not message.TrySetSystemItemByName(Of String)(SapMessageSystemItem.Types.Trxi, trxi) Then
            message.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, trxi))
        End If
        SyncLock m_PendingRequests
            m_PendingRequests.Add(New PendingPcpRequestItem(e, trxi))
            m_PendingReplies(trxi) = New List(Of SapMessage)
        End SyncLock
        OnSendSapMessage(message)
    End Sub

    ''' <summary>
    ''' Answers one command of a client.
    ''' </summary>
    Public Sub ProcessPcpMessage(e As PcpMessageEventArgs)
        Dim message As PcpCommand = e.PcpMessage
        Dim router As IRouter = DataRoot.GetRouter(message.RouterId)
        Select Case CType(message.Command, PcpClientToServerCommands)
            Case PcpClientToServerCommands.hdrCToS_UserPanelPing
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_IsAliveResponse, message.RouterId, 0, 0, String.Empty), e.Client)

            Case PcpClientToServerCommands.hdrCToS_NeedPassword
                ' The client is told to send its name and password.
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_LoginApproval, 0, 0, 0, String.Empty), e.Client)

            Case PcpClientToServerCommands.hdrCToS_RequestLogin
                ' Data: user, LoginBreaker, password. The user and its security are read from SAP.
                Dim user As String = If(message.Data, String.Empty).Split({PcpCommand.sm_LoginBreaker}, 2, StringSplitOptions.None)(0)
                RequestFromSap(e, New SapMessage(SapMessage.Operations.Get, UserPath(user), {"Password"}.ToList, Nothing))

            Case PcpClientToServerCommands.hdrCToS_GetLicenseType
                ' The emulator knows of no licence; the type is left empty.
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_LicType, 0, 0, 0, String.Empty), e.Client)

            Case PcpClientToServerCommands.hdrCToS_GetPBayList
                ' One "id_name|||description" entry per router, in router id order.
                Dim entries = From r As IRouter In DataRoot.Routers.Values Order By r.RouterId Select $"{r.RouterId}_{r.RouterName}|||{r.RouterDescription}"
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_PBayList, 0, 0, 0, String.Join(PcpCommand.sm_End255, entries)), e.Client)

            Case PcpClientToServerCommands.hdrCToS_RegisterRouterOpen
                If router IsNot Nothing Then
                    e.Client.AddOpenRouter(router.RouterId)
                    For Each reply As PcpCommand In {router.Get_hdrSToC_PatchColNames, router.Get_hdrSToC_PatchNames, router.Get_hdrSToC_PatchStats, DataRoot.Get_hdrSToC_SceneChangeList(router.RouterId)}
                        OnSendPcpMessage(reply, e.Client)
                    Next
                End If

            Case PcpClientToServerCommands.hdrCToS_RegisterRouterClose
                e.Client.RemoveOpenRouter(message.RouterId)

            Case PcpClientToServerCommands.hdrCToS_GetPatchNames
                OnSendPcpMessage(DataRoot.Get_hdrSToC_PatchNames(message.RouterId), e.Client)

            Case PcpClientToServerCommands.hdrCToS_GetPatchStat
                OnSendPcpMessage(DataRoot.Get_hdrSToC_PatchStats(message.RouterId), e.Client)

            Case PcpClientToServerCommands.hdrCToS_ChangeRoute
                ' The routing server makes the route; its indication updates the destination, and
                ' the clients with the router open get the new stats.
                Dim destination As IDestination = router?.GetDestination(message.DestinationId)
                Dim source As ISource = router?.GetSource(message.SourceId)
                If destination IsNot Nothing AndAlso source IsNot Nothing AndAlso Not destination.Locked Then
                    SetOnSap(destination, "CurrentSourcePath", source.Path.ToString)
                ElseIf router IsNot Nothing Then
                    OnSendPcpMessage(router.Get_hdrSToC_PatchStats, e.Client)
                End If

            Case PcpClientToServerCommands.hdrCToS_LockRoute, PcpClientToServerCommands.hdrCToS_UnlockRoute
                Dim destination As IDestination = router?.GetDestination(message.DestinationId)
                If destination IsNot Nothing AndAlso router.CanLock Then
                    Dim state As RoutableLockStates = If(message.Command = PcpClientToServerCommands.hdrCToS_LockRoute, RoutableLockStates.LockedUser, RoutableLockStates.Unlocked)
                    SetOnSap(destination, "LockState", state.ToString)
                End If

            Case PcpClientToServerCommands.hdrCToS_SetClearRouteFlag
                ' A route to source 0 clears the destination.
                Dim destination As IDestination = router?.GetDestination(message.DestinationId)
                If destination IsNot Nothing AndAlso Not destination.Locked Then
                    SetOnSap(destination, "CurrentSourcePath", String.Empty)
                End If

            Case PcpClientToServerCommands.hdrCToS_SearchRouters
                ' Each hit: router id, S or D, IO id and name, CHR252 between them.
                Dim hits As New List(Of String)
                For Each r As IRouter In DataRoot.Routers.Values.OrderBy(Function(x) x.RouterId)
                    For Each io As IIO In r.GetAllSources.OrderBy(Function(x) x.Path.Sortable).Cast(Of IIO).Concat(r.GetAllDestinations.OrderBy(Function(x) x.Path.Sortable))
                        If Not String.IsNullOrEmpty(message.Data) AndAlso (io.Name.IndexOf(message.Data, StringComparison.OrdinalIgnoreCase) >= 0 OrElse (io.Description IsNot Nothing AndAlso io.Description.IndexOf(message.Data, StringComparison.OrdinalIgnoreCase) >= 0)) Then
                            hits.Add(String.Join(PcpCommand.sm_CHR252, r.RouterId, If(TypeOf io Is IDestination, "D", "S"), io.Id, io.Name))
                        End If
                    Next
                Next
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_SearchResults, 0, 0, 0, String.Join(PcpCommand.sm_End255, hits)), e.Client)

            Case PcpClientToServerCommands.hdrCToS_getLocationDetails
                If router IsNot Nothing Then OnSendPcpMessage(router.Get_hdrCToS_getLocationDetails(message), e.Client)

            Case PcpClientToServerCommands.hdrCToS_IoAddress
                ' The path of the destination, or of the source when no destination is named.
                Dim io As IIO = GetPoint(router, message)
                If io IsNot Nothing Then OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_IoAddress, message.RouterId, message.SourceId, message.DestinationId, io.Path.ToString), e.Client)

            Case PcpClientToServerCommands.hdrCToS_GetSceneList
                OnSendPcpMessage(DataRoot.Get_hdrSToC_SceneChangeList(message.RouterId), e.Client)

            Case PcpClientToServerCommands.hdrCToS_GetSceneRoutingInfo
                ' The scene's steps in order, "order CHR252 change message", joined by End255.
                Dim scene As Scene = GetScene(message.Data)
                If scene IsNot Nothing Then
                    Dim steps = From item As ISceneItem In scene.SceneItems Order By item.OrderIndex Select item.OrderIndex & PcpCommand.sm_CHR252 & item.ChangeMessage.ToMessageString(False)
                    OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_RtsMadeInScene, message.RouterId, 0, 0, String.Join(PcpCommand.sm_End255, steps)), e.Client)
                End If

            Case PcpClientToServerCommands.hdrCToS_ActivateScene, PcpClientToServerCommands.hdrCToS_ActivateSceneSilent
                ' Each step's change goes to SAP in order; only the plain activation tells the client.
                Dim scene As Scene = GetScene(message.Data)
                If scene IsNot Nothing Then
                    For Each item As ISceneItem In scene.SceneItems.OrderBy(Function(i) i.OrderIndex)
                        OnSendSapMessage(item.ChangeMessage.ShallowCopy)
                    Next
                    If message.Command = PcpClientToServerCommands.hdrCToS_ActivateScene Then
                        OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_MessageToDisplay, message.RouterId, 0, 0, "Scene " & scene.SceneName & " activated"), e.Client)
                    End If
                End If

            Case PcpClientToServerCommands.hdrCToS_DeleteScene
                If Not String.IsNullOrEmpty(message.Data) Then OnSendSapMessage(New SapMessage(SapMessage.Operations.Del, Scene.SCENE_ROOT_PLUS_ID_SEPERATOR & SapMessage.EncapsulateObjectId(message.Data), Nothing, Nothing))

            Case PcpClientToServerCommands.hdrCToS_AddSceneChange
                ' The scene (data: its name) is written again over SAP with the route as its last step.
                Dim destination As IDestination = router?.GetDestination(message.DestinationId)
                Dim source As ISource = router?.GetSource(message.SourceId)
                If destination IsNot Nothing AndAlso source IsNot Nothing Then
                    Dim scene As Scene = GetScene(message.Data)
                    Dim steps As New List(Of SapMessage)
                    If scene IsNot Nothing Then steps.AddRange(scene.SceneItems.OrderBy(Function(i) i.OrderIndex).Select(Function(i) i.ChangeMessage))
                    steps.Add(SetMessage(destination, "CurrentSourcePath", source.Path.ToString))
                    For Each sapMessage As SapMessage In Scene.GenerateSceneCreationSapMessages(message.Data, steps)
                        OnSendSapMessage(sapMessage)
                    Next
                End If

            Case PcpClientToServerCommands.hdrCToS_OpenUserPanel
                ' Data: the panel's name; its properties and its controls' properties come back.
                If DataRoot.Panels.ContainsKey(If(message.Data, String.Empty)) Then
                    e.Client.AddOpenUserPanel(message.Data)
                    For Each reply As PcpCommand In DataRoot.GetCurrentPanelPropertyPcpMessages(message.Data, True)
                        OnSendPcpMessage(reply, e.Client)
                    Next
                End If

            Case PcpClientToServerCommands.hdrCToS_PanelControlAction
                ' Data as in PanelProperty: panel, control, property and value, End255 between them.
                Dim parts() As String = If(message.Data, String.Empty).Split({PcpCommand.sm_End255}, StringSplitOptions.None)
                If parts.Length = 4 Then SetOnControl(parts(0), parts(1), parts(2), parts(3))

            Case PcpClientToServerCommands.hdrCToS_OpenMeter, PcpClientToServerCommands.hdrCToS_CloseMeter
                ' A meter follows the gain object of the IO's device: the first client to open it
                ' subscribes over SAP, the last to close it unsubscribes. Opening answers MeterInfo,
                ' "name␟gain in dB␟gain abilities", with the gain read from the device's object.
                Dim io As LivewireIO = GetMeterIo(router, message)
                Dim subscription As SapMessage = io?.GenerateGainSubscriptionMessage
                If io IsNot Nothing AndAlso message.Command = PcpClientToServerCommands.hdrCToS_OpenMeter Then
                    If subscription IsNot Nothing Then
                        m_MeterPoints(subscription.ObjectPath) = {message.RouterId, message.SourceId, message.DestinationId}
                        m_MeterClients(e.Client.Id) = e.Client
                        m_MeterSubscriptions.AddSubsription(subscription, e.Client.Id)
                        RequestFromSap(e, New SapMessage(SapMessage.Operations.Get, subscription.ObjectPath, Nothing, Nothing))
                    Else
                        OnSendPcpMessage(MeterInfo(io, message), e.Client)
                    End If
                ElseIf subscription IsNot Nothing Then
                    m_MeterSubscriptions.RemoveSubscription(subscription, e.Client.Id)
                End If

            Case PcpClientToServerCommands.hdrCToS_GainChange, PcpClientToServerCommands.hdrCToS_MeterFaderButton
                ' Data: the gain; for a fader button, the button (ChannelOn, PGM1 to PGM4) and its
                ' state (True or False), End255 between them. The device's control object is set
                ' over SAP.
                Dim io As LivewireIO = GetMeterIo(router, message)
                Dim parts() As String = If(message.Data, String.Empty).Split({PcpCommand.sm_End255}, 2, StringSplitOptions.None)
                Dim change As SapMessage = Nothing
                If io IsNot Nothing AndAlso message.Command = PcpClientToServerCommands.hdrCToS_GainChange Then
                    change = io.GetGainControlChangeMessage(DevicePath(io), message.Data)
                ElseIf io IsNot Nothing AndAlso parts.Length = 2 Then
                    change = io.GetGainControlChangeMessage(DevicePath(io), parts(1), parts(0))
                End If
                If change IsNot Nothing Then OnSendSapMessage(change)

            Case PcpClientToServerCommands.hdrCToS_GetVirtMeterPoints
                ' The router's points that have a meter, "S|D␝id␝name" each, End255 between them.
                Dim points As New List(Of String)
                If router IsNot Nothing AndAlso router.HasMeters Then
                    For Each io As IIO In router.GetAllSources.OrderBy(Function(x) x.Id).Cast(Of IIO).Concat(router.GetAllDestinations.OrderBy(Function(x) x.Id))
                        Dim isDestination As Boolean = TypeOf io Is IDestination
                        If GetMeterIo(router, New PcpCommand(message.Command, router.RouterId, If(isDestination, 0, io.Id), If(isDestination, io.Id, 0), String.Empty)) IsNot Nothing Then
                            points.Add(String.Join(PcpCommand.sm_CHR252, If(isDestination, "D", "S"), io.Id, io.Name))
                        End If
                    Next
                End If
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_VirtualMeter, message.RouterId, 0, 0, String.Join(PcpCommand.sm_End255, points)), e.Client)

            Case PcpClientToServerCommands.hdrCToS_UserPanelButtonPress
                ' Data: panel, button and state (True pressed, False released), End255 between
                ' them; the button's Pressed property is set over SAP.
                Dim parts() As String = If(message.Data, String.Empty).Split({PcpCommand.sm_End255}, StringSplitOptions.None)
                If parts.Length = 3 Then SetOnControl(parts(0), parts(1), "Pressed", parts(2))

            Case PcpClientToServerCommands.hdrCToS_ChangeSilenceSubscrip
                ' The client's silence list for the router is replaced: the device objects of the
                ' points it drops are unsubscribed and those of the new ones subscribed (once for
                ' all clients).
                Dim client As PcpClientTcp = TryCast(e.Client, PcpClientTcp)
                If client IsNot Nothing Then
                    Dim prefix As String = message.RouterId & "_"
                    Dim oldList As New SilenceSubsriptionList, newList As SilenceSubsriptionList = SilenceSubsriptionList.GetSilenceListFromMessage(message)
                    oldList.AddRange(client.SilenceList.Where(Function(k) k.StartsWith(prefix)))
                    Dim changes As SilenceSubsriptionList.CompareResults = SilenceSubsriptionList.CompareSilenceLists(oldList, newList)
                    m_SilenceClients(client.Id) = client
                    For Each key As String In changes.UnsubscribeFrom.Concat(changes.SubscribeTo)
                        Dim path As String = SilencePath(key)
                        If path Is Nothing Then Continue For
                        m_SilencePoints(path) = key
                        If changes.SubscribeTo.Contains(key) Then
                            m_SilenceSubscriptions.AddSubsription(New SapMessage(SapMessage.Operations.Sub, path, Nothing, Nothing), client.Id)
                        Else
                            m_SilenceSubscriptions.RemoveSubscription(New SapMessage(SapMessage.Operations.Sub, path, Nothing, Nothing), client.Id)
                        End If
                    Next
                    Dim kept As New SilenceSubsriptionList
                    kept.AddRange(client.SilenceList.Where(Function(k) Not k.StartsWith(prefix)).Concat(newList))
                    client.SilenceList = kept
                End If

            Case PcpClientToServerCommands.hdrCToS_StoreUserPanel
                ' Data: the panel's name and its definition (PanelFileXml), End255 between them. A
                ' panel the emulator knows is set, a new one is made (init) over SAP.
                Dim parts() As String = If(message.Data, String.Empty).Split({PcpCommand.sm_End255}, 2, StringSplitOptions.None)
                If parts.Length = 2 AndAlso parts(0) <> String.Empty Then
                    Dim store As SapMessage
                    If DataRoot.Panels.ContainsKey(parts(0)) Then
                        store = New SapMessage(SapMessage.Operations.Set, UserPanels.UserPanel.sm_Panels_Root & SapMessage.GetObjectSeparator & UserPanels.UserPanel.sm_Panel_Request_Type & LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(parts(0)), Nothing, Nothing)
                    Else
                        store = New SapMessage(SapMessage.Operations.Init, UserPanels.UserPanel.sm_Panels_Root & SapMessage.GetObjectSeparator & UserPanels.UserPanel.sm_Panel_Request_Type, Nothing, Nothing)
                        store.PropertyList.Add(New SapMessageProperty("Name", parts(0)).ToString)
                    End If
                    store.PropertyList.Add(New SapMessageProperty(UserPanels.UserPanel.sm_PanelFileXMLPropertyName, parts(1)).ToString)
                    OnSendSapMessage(store)
                End If

            Case PcpClientToServerCommands.hdrCToS_GetVirtRoutePoints
                ' The router's points a virtual router can be built on, "reference␝id_name" each
                ' (the reference is router and IO id, 4 hex digits each), sources EOE destinations.
                If router IsNot Nothing Then
                    Dim points = Function(ios As IEnumerable(Of IIO)) String.Join(PcpCommand.sm_End255, ios.OrderBy(Function(io) io.Id).Select(Function(io) Reference(router, io) & PcpCommand.sm_CHR252 & io.Id & "_" & io.Name))
                    OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_VirtRoutePoints, router.RouterId, 0, 0, points(router.GetAllSources) & PcpCommand.sm_EOE & points(router.GetAllDestinations)), e.Client)
                End If

            Case PcpClientToServerCommands.hdrCToS_GetVirtFullRouterInfo
                Dim virtualRouter As VirtualRouter = TryCast(router, VirtualRouter)
                If virtualRouter IsNot Nothing Then
                    ResolveReferences(virtualRouter, Nothing)
                    OnSendPcpMessage(virtualRouter.Get_hdrSToC_FullPBayInfo, e.Client)
                End If

            Case PcpClientToServerCommands.hdrCToS_GetVirtPointDetails
                ' The base points of a virtual point, "order␝reference␝path" each.
                Dim virtualRouter As VirtualRouter = TryCast(router, VirtualRouter)
                Dim point As IVirtualIo = TryCast(GetPoint(router, message), IVirtualIo)
                If virtualRouter IsNot Nothing AndAlso point IsNot Nothing Then
                    ResolveReferences(virtualRouter, Nothing)
                    Dim details = point.BaseIos.OrderBy(Function(b) b.OrderIndex).Select(Function(b) String.Join(PcpCommand.sm_CHR252, b.OrderIndex, b.Reference, b.Path))
                    OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_VPPointDetails, message.RouterId, message.SourceId, message.DestinationId, String.Join(PcpCommand.sm_End255, details)), e.Client)
                End If

            Case PcpClientToServerCommands.hdrCToS_StoreVirtualRouter
                ' Data: the name, EOE, the sources, EOE, the destinations, each "id_name␝references␝
                ' description" as in FullPbayInfo (references comma separated). Router 0 is a new
                ' router: it is made first and its points once the routing server has given its id.
                Dim sections() As String = If(message.Data, String.Empty).Split({PcpCommand.sm_EOE}, StringSplitOptions.None)
                Dim original As VirtualRouter = TryCast(router, VirtualRouter)
                If sections.Length = 3 AndAlso (original IsNot Nothing OrElse message.RouterId = 0) Then
                    Dim stored As New VirtualRouter(message.RouterId, sections(0))
                    Dim unknown As Boolean = False, id As Integer
                    For i As Integer = 1 To 2
                        For Each entry As String In sections(i).Split({PcpCommand.sm_End255}, StringSplitOptions.RemoveEmptyEntries)
                            Dim fields() As String = entry.Split({PcpCommand.sm_CHR252}, StringSplitOptions.None)
                            Dim idName() As String = fields(0).Split({"_"c}, 2)
                            If idName.Length < 2 OrElse Not Integer.TryParse(idName(0), id) Then
                                unknown = True
                                Continue For
                            End If
                            Dim point As VirtualIo = If(i = 1, CType(New VirtualSource(id, idName(1), If(fields.Length > 2, fields(2), String.Empty), If(fields.Length > 1, fields(1), String.Empty)), VirtualIo), New VirtualDestination(id, idName(1), If(fields.Length > 2, fields(2), String.Empty), If(fields.Length > 1, fields(1), String.Empty)))
                            point.Path = New PathIO With {.Level = message.RouterId.ToString, .Direction = If(i = 1, PathIO.PathIODirectionType.src, PathIO.PathIODirectionType.dst), .HostIOID = idName(0), .IOType = SystemIoTypes.Virtual}
                            For Each base As VirtualBaseIo In point.BaseIos
                                base.Path = FindPath(base.Reference, i = 2)
                            Next
                            If i = 1 Then stored.AddSource(point) Else stored.AddDestination(point)
                        Next
                    Next
                    unknown = unknown OrElse stored.GetAllSources.Cast(Of IVirtualIo).Concat(stored.GetAllDestinations.Cast(Of IVirtualIo)).Any(Function(point) point.BaseIos.Any(Function(b) b.Path Is Nothing))
                    If unknown OrElse Not VirtualRouter.ValidateTempRouter(stored) Then
                        OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_MessageToDisplay, message.RouterId, 0, 0, "Virtual router " & sections(0) & " not stored: unknown points"), e.Client)
                    ElseIf original Is Nothing Then
                        Dim create As SapMessage = VirtualRouter.GetRouterCreationSapMessage(stored)
                        m_PendingVRouterCreates(create.GetTrxi) = New PendingVRouterCreate(create.GetTrxi, stored)
                        OnSendSapMessage(create)
                    Else
                        For Each change As SapMessage In VirtualRouter.GenerateDifferencingMessages(original, stored)
                            OnSendSapMessage(change)
                        Next
                    End If
                End If

            Case PcpClientToServerCommands.hdrCToS_SendDeviceCommand
                ' Data: a command line for the device of the point (the destination, else the
                ' source); its LWRP interpreter sends it (SendLwrpCommand over SAP).
                Dim io As LivewireIO = GetMeterIo(router, message)
                If io IsNot Nothing AndAlso Not String.IsNullOrEmpty(message.Data) Then
                    Dim command As New SapMessage(SapMessage.Operations.Set, DevicePath(io) & SapMessage.GetObjectSeparator & "LwrpInterpreter" & LwcpMessageBase.GetIdSeparator & "0", Nothing, Nothing)
                    command.PropertyList.Add(New SapMessageProperty("SendLwrpCommand", message.Data).ToString)
                    OnSendSapMessage(command)
                End If

            Case PcpClientToServerCommands.hdrCToS_GetEvents
                ' The routing server holds no events, so the list is empty.
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_EventList, message.RouterId, 0, 0, String.Empty), e.Client)

            Case Else
                OnDebug("PCP command not handled: " & PcpCommand.ToLoggingString(message, True))
        End Select
    End Sub

    ''' <summary>
    ''' The Livewire IO a meter command names (the destination, else the source), its routing
    ''' device taken from the device that its SapDeviceIoPath names; Nothing without a device.
    ''' </summary>
    Private Function GetMeterIo(router As IRouter, message As PcpCommand) As LivewireIO
        Dim io As LivewireIO = TryCast(GetPoint(router, message), LivewireIO)
        If io IsNot Nothing AndAlso io.RoutingDevice Is Nothing AndAlso Not String.IsNullOrEmpty(io.SapDeviceIoPath?.ObjectPath) Then
            Dim path As IList(Of String) = io.SapDeviceIoPath.GetEnumeratedObjectPath(False)
            Dim device As SapDevices.IPcpSapDevice = Nothing
            If path.Count > 1 AndAlso DataRoot.Devices.TryGetValue(path(1), device) Then io.RoutingDevice = device
        End If
        Return If(io?.RoutingDevice Is Nothing, Nothing, io)
    End Function

    ''' <summary>
    ''' The point a command names: its destination, else its source; Nothing when there is none.
    ''' </summary>
    Private Shared Function GetPoint(router As IRouter, message As PcpCommand) As IIO
        Return If(CType(router?.GetDestination(message.DestinationId), IIO), router?.GetSource(message.SourceId))
    End Function

    ''' <summary>
    ''' Sets a property of a panel's control over SAP; nothing when the panel or control is unknown.
    ''' </summary>
    Private Sub SetOnControl(panelName As String, controlName As String, propertyName As String, value As String)
        Dim panel As UserPanels.IUserPanel = Nothing
        If Not DataRoot.Panels.TryGetValue(panelName, panel) OrElse panel.GetControl(controlName) Is Nothing Then Return
        Dim change As New SapMessage(SapMessage.Operations.Set, panel.GetControl(controlName).SapPath.ObjectPath, Nothing, Nothing)
        change.PropertyList.Add(New SapMessageProperty(propertyName, value).ToString)
        OnSendSapMessage(change)
    End Sub

    ''' <summary>
    ''' The device's object path, the first two parts of the IO's SapDeviceIoPath.
    ''' </summary>
    Private Shared Function DevicePath(io As IIO) As String
        Return String.Join(SapMessage.GetObjectSeparator, io.SapDeviceIoPath.GetEnumeratedObjectPath(False).Take(2))
    End Function

    ''' <summary>
    ''' The device object of a silence key's point ("router_source_0", "router_0_destination");
    ''' Nothing when the point or its device path is unknown.
    ''' </summary>
    Private Function SilencePath(key As String) As String
        Dim ids() As Integer = key.Split("_"c).Select(Function(part) CInt(part)).ToArray
        Dim router As IRouter = DataRoot.GetRouter(ids(0))
        Dim io As IIO = If(ids(1) > 0, CType(router?.GetSource(ids(1)), IIO), router?.GetDestination(ids(2)))
        Return If(String.IsNullOrEmpty(io?.SapDeviceIoPath?.ObjectPath), Nothing, io.SapDeviceIoPath.ObjectPath)
    End Function

    ''' <summary>
    ''' A change of a followed device object goes to the clients that follow it as UnitStateChange
    ''' for the point, data its properties ("name=value"), End255 between them.
    ''' </summary>
    Private Sub SendSilenceChange(message As SapMessage)
        Dim key As String = Nothing
        Dim clients = m_SilenceSubscriptions.GetClientList(message)
        If clients Is Nothing OrElse Not m_SilencePoints.TryGetValue(message.ObjectPath, key) Then Return
        Dim ids() As Integer = key.Split("_"c).Select(Function(part) CInt(part)).ToArray
        Dim change As New PcpCommand(PcpServerToClientCommands.hdrSToC_UnitStateChange, ids(0), ids(1), ids(2), String.Join(PcpCommand.sm_End255, message.PropertyList))
        For Each id As String In clients.Keys
            Dim client As IPcpClient = Nothing
            If m_SilenceClients.TryGetValue(id, client) Then OnSendPcpMessage(change, client)
        Next
    End Sub

    ''' <summary>
    ''' A gain change of a meter's object (its gain in tenths of a dB) gives the point that gain
    ''' and goes to the clients with the meter open, as MeterInfo.
    ''' </summary>
    Private Sub SendMeterChange(message As SapMessage)
        Dim ids() As Integer = Nothing
        Dim clients = m_MeterSubscriptions.GetClientList(message)
        If clients Is Nothing OrElse Not m_MeterPoints.TryGetValue(message.ObjectPath, ids) Then Return
        Dim point As New PcpCommand(PcpServerToClientCommands.hdrSToC_MeterInfo, ids(0), ids(1), ids(2), String.Empty)
        Dim io As LivewireIO = GetMeterIo(DataRoot.GetRouter(ids(0)), point)
        If io Is Nothing OrElse Not TakeGain(io, message) Then Return
        point = MeterInfo(io, point)
        For Each id As String In clients.Keys
            Dim client As IPcpClient = Nothing
            If m_MeterClients.TryGetValue(id, client) Then OnSendPcpMessage(point, client)
        Next
    End Sub

    ''' <summary>
    ''' The point takes the gain (in tenths of a dB) of its device object's message, if it holds one.
    ''' </summary>
    Private Shared Function TakeGain(io As LivewireIO, message As SapMessage) As Boolean
        Dim gain As SapMessageProperty = message.GetPropertyList.Values.FirstOrDefault(Function(p) p.Name.EndsWith("Gain", StringComparison.OrdinalIgnoreCase))
        Return Not String.IsNullOrEmpty(gain.Name) AndAlso io.SetPropertyValueByName("Gain", gain.Value).Count > 0
    End Function

    Private Shared Function MeterInfo(io As LivewireIO, point As PcpCommand) As PcpCommand
        Return New PcpCommand(PcpServerToClientCommands.hdrSToC_MeterInfo, point.RouterId, point.SourceId, point.DestinationId, String.Join(PcpCommand.sm_End255, io.Name, io.GetPcpGainValue, io.GetGainAbilitiesPcpData))
    End Function

    ''' <summary>
    ''' A point's reference: its router's and its own id, 4 hex digits each.
    ''' </summary>
    Private Shared Function Reference(router As IRouter, io As IIO) As String
        Return router.RouterId.ToString("X4") & io.Id.ToString("X4")
    End Function

    ''' <summary>
    ''' The path of the real point a reference names; Nothing when there is none.
    ''' </summary>
    Private Function FindPath(reference As String, destination As Boolean) As PathIO
        Dim routerId, ioId As Integer
        If reference Is Nothing OrElse reference.Length <> 8 OrElse Not Integer.TryParse(reference.Substring(0, 4), Globalization.NumberStyles.HexNumber, Nothing, routerId) OrElse Not Integer.TryParse(reference.Substring(4), Globalization.NumberStyles.HexNumber, Nothing, ioId) Then Return Nothing
        Dim router As IRouter = DataRoot.GetRouter(routerId)
        Return If(destination, CType(router?.GetDestination(ioId), IIO), router?.GetSource(ioId))?.Path
    End Function

    ''' <summary>
    ''' Fills the references of a virtual router's pending points: each base point's path is
    ''' looked up among the real routers' sources or destinations. A point whose base points are
    ''' all found leaves the pending list, and the router may then be synced.
    ''' </summary>
    Private Sub ResolveReferences(sender As Object, e As NeedReferenceEventArgs)
        Dim virtualRouter As VirtualRouter = DirectCast(sender, VirtualRouter)
        For Each pending In virtualRouter.PendingReferences.ToList
            Dim isDestination As Boolean = TypeOf pending.Key Is IDestination
            For Each base As VirtualBaseIo In pending.Key.BaseIos.Where(Function(b) b.Path IsNot Nothing AndAlso b.Reference = String.Empty).ToList
                For Each r As IRouter In DataRoot.Routers.Values.Where(Function(x) Not x.IsVirtual)
                    Dim found As IIO = If(isDestination, r.GetAllDestinations.Cast(Of IIO), r.GetAllSources.Cast(Of IIO)).FirstOrDefault(Function(io) Object.Equals(io.Path, base.Path))
                    If found IsNot Nothing Then base.Reference = Reference(r, found)
                Next
            Next
            If pending.Key.BaseIos.All(Function(b) b.Reference <> String.Empty) Then
                virtualRouter.PendingReferences.TryRemove(pending.Key, Nothing)
            Else
                pending.Value.Attempts += 1
            End If
        Next
        virtualRouter.CheckSync()
    End Sub

    Private Sub m_MeterSubscriptions_NeedsSubscription(sender As Object, e As SendSapMessageEventArgs) Handles m_MeterSubscriptions.NeedsSubscription, m_MeterSubscriptions.NeedsUnSubscription, m_SilenceSubscriptions.NeedsSubscription, m_SilenceSubscriptions.NeedsUnSubscription
        OnSendSapMessage(e.Message)
    End Sub

    Private Shared Function UserPath(user As String) As String
        Return "Users#0.SapUser" & LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(user)
    End Function

    Private Shared Function SetMessage(io As IIO, propertyName As String, value As String) As SapMessage
        Dim message As New SapMessage(SapMessage.Operations.Set, io.SapPathObjectPath, Nothing, Nothing)
        message.PropertyList.Add(New SapMessageProperty(propertyName, value).ToString)
        Return message
    End Function

    Private Sub SetOnSap(io As IIO, propertyName As String, value As String)
        OnSendSapMessage(SetMessage(io, propertyName, value))
    End Sub

    Private Function GetScene(name As String) As Scene
        Dim scene As Scene = Nothing
        DataRoot.Scenes.TryGetValue(If(name, String.Empty), scene)
        Return scene
    End Function

    ''' <summary>
    ''' Answers a request once its last SAP reply has come.
    ''' </summary>
    Private Sub AnswerPending(request As PcpMessageEventArgs, replies As IList(Of SapMessage))
        Select Case CType(request.PcpMessage.Command, PcpClientToServerCommands)
            Case PcpClientToServerCommands.hdrCToS_RequestLogin
                ' First the user's password is checked, then its security tells the level. LoginLvl
                ' data: 0 refused, 1 user, 2 administrator.
                Dim parts() As String = If(request.PcpMessage.Data, String.Empty).Split({PcpCommand.sm_LoginBreaker}, 2, StringSplitOptions.None)
                Dim level As Integer = 0
                Dim found As New SapMessageProperty
                Dim security As SapMessage = replies.FirstOrDefault(Function(m) m.TryGetProperty(UserSecurityBase.sm_IsAdmin_PropertyName, found))
                If security IsNot Nothing Then
                    level = If(UserSecurityBase.FromSapMessage(security).IsAdmin, 2, 1)
                ElseIf replies.Any(Function(m) m.TryGetProperty("Password", found)) AndAlso CryptSharp.Crypter.CheckPassword(If(parts.Length > 1, parts(1), String.Empty), LwcpMessageProperty.CleanString(found.Value)) Then
                    RequestFromSap(request, New SapMessage(SapMessage.Operations.Get, UserPath(parts(0)) & ".UserSecurity" & LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(parts(0)), Nothing, Nothing))
                    Return
                End If
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_LoginLvl, 0, 0, 0, level.ToString), request.Client)
            Case PcpClientToServerCommands.hdrCToS_OpenMeter
                Dim io As LivewireIO = GetMeterIo(DataRoot.GetRouter(request.PcpMessage.RouterId), request.PcpMessage)
                If io Is Nothing Then Return
                For Each reply As SapMessage In replies
                    TakeGain(io, reply)
                Next
                OnSendPcpMessage(MeterInfo(io, request.PcpMessage), request.Client)
        End Select
    End Sub

    ''' <summary>
    ''' Takes in a SAP message from home: replies to pending requests, and the routers with their
    ''' IOs.
    ''' </summary>
    Public Sub ProcessSapMessage(message As SapMessage)
        Dim trxi As String = message.GetTrxi
        Dim pending As PendingPcpRequestItem = Nothing
        SyncLock m_PendingRequests
            If trxi <> String.Empty AndAlso m_PendingReplies.ContainsKey(trxi) Then
                m_PendingReplies(trxi).Add(message)
                If message.SystemItem_Done Then pending = m_PendingRequests.FirstOrDefault(Function(p) p.SyncItemId = trxi)
            End If
        End SyncLock
        If pending IsNot Nothing Then
            Dim replies As List(Of SapMessage) = m_PendingReplies(trxi)
            SyncLock m_PendingRequests
                m_PendingRequests.Remove(pending)
                m_PendingReplies.Remove(trxi)
            End SyncLock
            AnswerPending(pending.Message, replies)
            Return
        End If
        ' The reply to a new virtual router's creation names its id: its points are made then.
        Dim create As PendingVRouterCreate = Nothing
        If trxi <> String.Empty AndAlso m_PendingVRouterCreates.TryRemove(trxi, create) Then
            Dim newId As Integer
            If Integer.TryParse(message.GetMessageObjectId, newId) Then
                create.Router.RouterId = newId
                For Each point As IIO In create.Router.GetAllSources.Cast(Of IIO).Concat(create.Router.GetAllDestinations)
                    point.Path.Level = newId.ToString
                Next
                For Each pointMessage As SapMessage In VirtualRouter.GetIoCreationSapMessages(create.Router)
                    OnSendSapMessage(pointMessage)
                Next
            End If
        End If

        If m_SilenceSubscriptions.ContainsSubscriptions(message) Then SendSilenceChange(message)
        If m_MeterSubscriptions.ContainsSubscriptions(message) Then SendMeterChange(message)
        Dim path As IList(Of String) = message.GetEnumeratedObjectPath(False)
        If path.Count < 2 Then Return
        If path(0).StartsWith("Routers", StringComparison.OrdinalIgnoreCase) Then
            ProcessRouterMessage(message, path)
        ElseIf path(0).StartsWith("Scenes", StringComparison.OrdinalIgnoreCase) Then
            ProcessSceneMessage(message, path)
        ElseIf path(0).StartsWith("LegacyPanels", StringComparison.OrdinalIgnoreCase) Then
            ProcessPanelMessage(message, path)
        ElseIf path(0).StartsWith("Devices", StringComparison.OrdinalIgnoreCase) AndAlso path.Count = 2 Then
            ProcessDeviceMessage(message, path(1))
        End If
    End Sub

    ''' <summary>
    ''' Devices#0.Type#id makes the device (BaseDevice.GetNewDevice, audio or GPIO devices only)
    ''' that the IOs' SapDeviceIoPath names; later messages set its properties.
    ''' </summary>
    Private Sub ProcessDeviceMessage(message As SapMessage, key As String)
        Dim device As SapDevices.IPcpSapDevice = Nothing
        If IsRemoval(message) Then
            DataRoot.Devices.TryRemove(key, device)
        ElseIf DataRoot.Devices.TryGetValue(key, device) Then
            For Each p As SapMessageProperty In message.GetPropertyList.Values
                device.SetPropertyValueByName(p.Name, p.Value)
            Next
        Else
            device = SapDevices.BaseDevice.GetNewDevice(message)
            If device IsNot Nothing Then DataRoot.Devices.TryAdd(key, device)
        End If
    End Sub

    ''' <summary>
    ''' LegacyPanels#0.LegacyPanel#name makes the panel (and syncs it); the messages below it are
    ''' its properties and controls. A change is sent to the clients that have it open.
    ''' </summary>
    Private Sub ProcessPanelMessage(message As SapMessage, path As IList(Of String))
        Dim name As String = LwcpMessageObjectFullName.Parse(path(1)).Id
        Dim panel As UserPanels.IUserPanel = Nothing
        If Not DataRoot.Panels.TryGetValue(name, panel) Then
            panel = UserPanels.UserPanel.CreatePanel(message)
            If panel Is Nothing OrElse Not DataRoot.Panels.TryAdd(name, panel) Then Return
            AddHandler panel.NeedSendSapMessage, AddressOf Router_NeedSendSapMessage
            AddHandler panel.PanelDefinitionChanged, Sub(sender, e) RaiseEvent SendPanelDefinitionChange(Me, e)
            AddHandler panel.PanelPropertyChanged, Sub(sender, e) RaiseEvent SendPanelDefinitionChange(Me, New PanelDefinitionChangedEventArgs(name))
            panel.SendSyncMessages()
        End If
        Dim createdControl As Boolean = False
        panel.ProcessSapUserPanelMessage(message, createdControl)
        If createdControl Then RaiseEvent SendPanelDefinitionChange(Me, New PanelDefinitionChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Scenes#0.Scene#name makes the scene (and syncs it); its SceneItem#n, with order and
    ''' changeMessage, are its steps.
    ''' </summary>
    Private Sub ProcessSceneMessage(message As SapMessage, path As IList(Of String))
        Dim name As String = LwcpMessageObjectFullName.Parse(path(1)).Id
        If name.StartsWith("[") AndAlso name.EndsWith("]") Then name = name.Substring(1, name.Length - 2)
        Dim scene As Scene = GetScene(name)
        If path.Count = 2 AndAlso IsRemoval(message) Then
            If scene IsNot Nothing AndAlso DataRoot.Scenes.TryRemove(name, scene) Then RaiseEvent SceneListChanged(Me, New SceneListChangedEventArgs(scene, System.ComponentModel.ListChangedType.ItemDeleted))
            Return
        End If
        If String.IsNullOrEmpty(name) Then Return
        If scene Is Nothing Then
            scene = New Scene(name)
            If Not DataRoot.Scenes.TryAdd(name, scene) Then Return
            AddHandler scene.NeedSendSapMessage, AddressOf Router_NeedSendSapMessage
            scene.SendSyncMessages()
            RaiseEvent SceneListChanged(Me, New SceneListChangedEventArgs(scene, System.ComponentModel.ListChangedType.ItemAdded))
        End If
        Dim order As Integer
        Dim orderProperty As New SapMessageProperty, changeProperty As New SapMessageProperty
        If path.Count = 3 AndAlso message.TryGetProperty(Scene.ORDER_PROPERTY_NAME, orderProperty) AndAlso Integer.TryParse(orderProperty.Value, order) AndAlso message.TryGetProperty(Scene.CHANGE_MESSAGE_PROPERTY_NAME, changeProperty) Then
            Dim change As SapMessage = SapMessage.Parse(LwcpMessageProperty.CleanString(changeProperty.Value) & vbCrLf)
            ' A route (a change on a router's IO) is a RouteSceneItem, which gives the scene its router.
            If change IsNot Nothing AndAlso scene.GetSceneItem(order) Is Nothing Then scene.SceneItems.TryAdd(If(change.ObjectPath.StartsWith("Routers", StringComparison.OrdinalIgnoreCase), New RouteSceneItem(order, change), New SceneItem(order, change)), Nothing)
        End If
        Dim trxi As Integer
        If message.SystemItem_Done AndAlso Integer.TryParse(message.GetTrxi, trxi) AndAlso trxi > Scene.SCENE_SYNC_ITERATOR_BASE AndAlso trxi <= Scene.SCENE_SYNC_ITERATOR_BASE + Scene.SCENE_MAX_ITERATOR Then scene.IsSynced = True
    End Sub

    Private Sub ProcessRouterMessage(message As SapMessage, path As IList(Of String))
        Dim routerId As Integer
        If Not Integer.TryParse(LwcpMessageObjectFullName.Parse(path(1)).Id, routerId) Then Return
        Dim router As IRouter = DataRoot.GetRouter(routerId)
        If path.Count = 2 AndAlso IsRemoval(message) Then
            If router IsNot Nothing AndAlso DataRoot.Routers.TryRemove(routerId, router) Then OnRouterDefinitionChanged(router, New RouterDefinitionChangedEventArgs(routerId))
            Return
        End If
        If router Is Nothing Then
            router = BaseRouter.CreateRouter(message)
            If router Is Nothing OrElse Not DataRoot.Routers.TryAdd(routerId, router) Then Return
            AddHandler router.RouterIoChanged, AddressOf Router_RouterIoChanged
            AddHandler router.RouterDefinitionChanged, AddressOf OnRouterDefinitionChanged
            AddHandler router.NeedSendSapMessage, AddressOf Router_NeedSendSapMessage
            AddHandler router.IsSyncedChanged, AddressOf Router_IsSyncedChanged
            If TypeOf router Is VirtualRouter Then AddHandler DirectCast(router, VirtualRouter).NeedReference, AddressOf ResolveReferences
            ' The router's IOs come with its own sync.
            router.BackgroundSyncRouter()
        End If
        If path.Count > 2 AndAlso IsRemoval(message) Then
            router.RemoveIo(message)
        Else
            router.ProcessSapRouterMessage(message)
        End If
    End Sub

    Private Shared Function IsRemoval(message As SapMessage) As Boolean
        Return String.Equals(message.Operation, SapMessage.Operations.Del, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(message.Operation, SapMessage.Operations.Led, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub OnRouterDefinitionChanged(sender As Object, e As RouterDefinitionChangedEventArgs)
        RaiseEvent SendRouterDefinitionChange(Me, e)
    End Sub

    ''' <summary>
    ''' A new route or lock on a destination is sent, with the names, to the clients that have
    ''' the router open.
    ''' </summary>
    Private Sub Router_RouterIoChanged(sender As Object, e As RouterIoChangedEventArgs)
        If TypeOf e.Io Is IDestination AndAlso (e.PropertyName = "CurrentSourceId" OrElse e.PropertyName = "LockState") Then
            RaiseEvent SendRouterDefinitionChange(Me, New RouterDefinitionChangedEventArgs(e.RouterId))
        End If
    End Sub

    Private Sub Router_NeedSendSapMessage(sender As Object, e As SapMessage)
        OnSendSapMessage(e)
    End Sub

    Private Sub Router_IsSyncedChanged(sender As Object, e As IsSyncedChangedEventArgs)
        Dim router As IRouter = TryCast(sender, IRouter)
        If router IsNot Nothing AndAlso e.IsSynced Then
            router.SyncAllRouteStats()
            RaiseEvent SendRouterDefinitionChange(Me, New RouterDefinitionChangedEventArgs(router.RouterId))
        End If
    End Sub

    ''' <summary>
    ''' Drops the requests of a client that has gone.
    ''' </summary>
    Public Sub ClearClientFromPendingRequests(client As IPcpClient)
        SyncLock m_PendingRequests
            For Each item In m_PendingRequests.Where(Function(p) p.Message.Client Is client).ToList
                m_PendingRequests.Remove(item)
                m_PendingReplies.Remove(item.SyncItemId)
            Next
        End SyncLock
        ' Its meter and silence subscriptions end with it.
        If m_MeterClients.TryRemove(client.Id, Nothing) Then
            For Each path As String In m_MeterPoints.Keys
                m_MeterSubscriptions.RemoveSubscription(New SapMessage(SapMessage.Operations.Sub, path, Nothing, Nothing), client.Id)
            Next
        End If
        Dim tcpClient As PcpClientTcp = TryCast(client, PcpClientTcp)
        If tcpClient IsNot Nothing AndAlso m_SilenceClients.TryRemove(tcpClient.Id, Nothing) Then
            For Each path As String In tcpClient.SilenceList.Select(AddressOf SilencePath).Where(Function(p) p IsNot Nothing)
                m_SilenceSubscriptions.RemoveSubscription(New SapMessage(SapMessage.Operations.Sub, path, Nothing, Nothing), tcpClient.Id)
            Next
        End If
    End Sub

    Public Overrides Function GetSapObjectName() As String
        Return "PfsInterpreter"
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Return MyBase.GetBasePropertyValueByName(propertyName)
    End Function

    Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
        Return New List(Of String)
    End Function

End Class
