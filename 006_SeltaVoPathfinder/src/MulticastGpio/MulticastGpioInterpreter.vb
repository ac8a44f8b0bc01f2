' Bridges multicast GPIO traffic between client connections and a tree of port pin-state strings,
' and turns pulses into timed pin changes. Bytes from each client are parsed into GPIO messages in
' m_Clients_BytesRx and dispatched by ProcessGpioMessage: reads are answered from the data root,
' pulse requests go to the pulse timer, and plain state changes are queued as data-root updates.
' The pulse timer's PulseCreated and PinPulse events write pin states back into the data root and,
' for non-authoritative pulses, tell consoles or nodes. Pin-state edits arriving through
' ProcessNonChangingUpdate are cancelled on the tree and sent out as messages instead. Outbound
' messages pick clients by remote port: 2060 for consoles, 2055 for nodes.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.ComponentModel
Imports SeltaVo.Pathfinder.Core
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.Pathfinder.Net.Rudp
Imports SeltaVo.Pathfinder.Net.Rudp.CMessage2
Imports SeltaVo.Pathfinder.Net.Udp
Imports SeltaVo.Pathfinder.Sap2
Imports System.Net
Imports SeltaVo.Collections.Generic
Imports SeltaVo.Pathfinder.Ssam
Imports System.Runtime.CompilerServices

Namespace MulticastGpio
    ''' <summary>
    ''' Implements functionality to at least interpret GPIO from MGPIO clients for pulse conversion.
    ''' </summary>
    <SapObject("mginterpreter", False, False)>
    Public Class MulticastGpioInterpreter : Inherits Lwrp.Devices.InterpreterBase
        Implements INeedIdFromParent

        ''' <summary>
        ''' Tree of ports and their pin-state strings; its bubble events are re-raised by this
        ''' interpreter with itself appended to the object path.
        ''' </summary>
        Private WithEvents m_GpioRoot As MulticastGpioDataRoot

        ''' <summary>
        ''' Clients whose BytesRx is wired to m_Clients_BytesRx while they are in the collection;
        ''' the one list holds both console and node connections.
        ''' </summary>
        Private WithEvents m_Clients As IBubblingNotifyingCollection(Of MulticastGpioProtocolClient)

        ''' <summary>
        ''' Its PulseCreated and PinPulse events turn one pulse into two pin changes in the data
        ''' root.
        ''' </summary>
        Private WithEvents m_PulseTimer As PulseTimer

        ''' <summary>
        ''' Remote port that marks a client as a console in SendToConsole.
        ''' </summary>
        Private Const CONSOLEPORT As Integer = 2060

        ''' <summary>
        ''' Remote port that marks a client as a node in SendToNode.
        ''' </summary>
        Private Const NODEDPORT As Integer = 2055

        ''' <summary>Given by the manager when home inits the interpreter; 0 until then.</summary>
        Private m_Id As String

        Public Overrides ReadOnly Property SapId As String
            Get
                ' Reports "0" until SetId has been called with a value other than Nothing.
                Return If(m_Id, "0")
            End Get
        End Property

        Public ReadOnly Property IsIdSet As Boolean Implements INeedIdFromParent.IsIdSet
            Get
                Return m_Id IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' SetId(Nothing) leaves IsIdSet False and SapId keeps reporting "0".
        ''' </summary>
        Public Sub SetId(id As String) Implements INeedIdFromParent.SetId
            m_Id = id
        End Sub

        Public Overrides ReadOnly Property Clients As System.Collections.Generic.IList(Of IProtocolClient)
            Get
                ' Builds a fresh list on each call, so callers get a snapshot and changing it does
                ' not touch m_Clients.
                Dim Result As IList(Of IProtocolClient) = New System.Collections.Generic.List(Of IProtocolClient)

                For Each aClient As IProtocolClient In m_Clients
                    Result.Add(aClient)
                Next
                Return Result
            End Get
        End Property

        <SapSubObjectList(GetType(MulticastGpioProtocolClient))>
        Public ReadOnly Property MClients As IBubblingNotifyingCollection(Of MulticastGpioProtocolClient)
            Get
                Return m_Clients
            End Get
        End Property

        Protected Overrides ReadOnly Property DataRoot As IDataRoot
            Get
                Return m_GpioRoot
            End Get
        End Property

        <SapSubObject()>
        Public ReadOnly Property GpioDataRoot As MulticastGpioDataRoot
            Get
                Return m_GpioRoot
            End Get
        End Property

        <SapSubObject()>
        Public ReadOnly Property Pulses As PulseTimer
            Get
                Return m_PulseTimer
            End Get
        End Property

        Public Sub New(Optional authoritativeSource As AuthoritativeSource = 0)
            Me.New(Nothing, Nothing, authoritativeSource)
        End Sub

        Public Sub New(ByVal client As MulticastGpioProtocolClient, Optional authoritativeSource As AuthoritativeSource = 0)
            Me.New(Nothing, client, authoritativeSource)
        End Sub

        Public Sub New(ByVal multicastIp As String, ByVal port As Integer)
            Me.New()

            ' IPAddress.Parse throws on a malformed address; the client listens on any local
            ' address for the given group and port, and is connected only if the collection
            ' accepted it.
            Dim aClient As New MulticastGpioProtocolClient(New MulticastUdpClient(TimeSpan.FromSeconds(Nothing), IPAddress.Any, Nothing, IPAddress.Parse(multicastIp), port))

            If m_Clients.TryAdd(aClient) Then
                aClient.Connect()
            End If
        End Sub

        Public Sub New(ByVal root As MulticastGpioDataRoot, ByVal client As MulticastGpioProtocolClient, Optional authoritativeSource As AuthoritativeSource = 0)
            MyBase.New(authoritativeSource)

            ' A timeout of -1 waits without limit for the base class's write lock; all fields are
            ' set up while it is held.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_PulseTimer = New PulseTimer

                ' A root passed in is reused as is; its changing and changed bubbles also feed the
                ' base class's data-root handlers.
                m_GpioRoot = If(root Is Nothing, New MulticastGpioDataRoot, root)
                AddHandler m_GpioRoot.BubblePropertyChanging, AddressOf m_DataRoot_DataRootChanging
                AddHandler m_GpioRoot.BubblePropertyChanged, AddressOf m_DataRoot_DataRootChanged

                m_Clients = New BubblingNotifyingCollection(Of MulticastGpioProtocolClient)
                AddHandler m_Clients.CollectionChanged, AddressOf MyBase.m_Clients_CollectionChanged

                If client IsNot Nothing Then
                    m_Clients.TryAdd(client)
                End If

                m_ShortId = String.Empty

                Call m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Only MulticastGpioProtocolClient senders are handled; packets whose parsed payload is
        ''' not a CMessage2 are dropped without notice.
        ''' </summary>
        Private Sub m_Clients_BytesRx(ByVal sender As Object, ByVal e As TimestampedBytesEventArgs)
            Dim aClient As MulticastGpioProtocolClient = TryCast(sender, MulticastGpioProtocolClient)
            If aClient IsNot Nothing Then
                Dim aRudpPacket As RudpPacket = RudpPacket.FromBytes(e.Bytes)
                Dim aMessage As Net.Rudp.CMessage2.CMessage2 = TryCast(aRudpPacket.ParsedPayload, Net.Rudp.CMessage2.CMessage2)

                If aMessage IsNot Nothing Then
                    Dim GpioMsg As MulticastGpioMessage = MulticastGpioMessage.FromCMessage2(aMessage)

                    Call ProcessGpioMessage(sender, GpioMsg)
                End If
            End If

        End Sub

        Private Sub m_Objects_BubblePropertyChanged(ByVal sender As Object, e As ComponentModel.IBubblePropertyChangedEventArgs) Handles m_GpioRoot.BubblePropertyChanged, m_Clients.BubblePropertyChanged, m_PulseTimer.BubblePropertyChanged
            ' Copies the args with this interpreter added to the object path before re-raising, so
            ' listeners see where the change came from.
            Dim EventArgs As IBubblePropertyChangedEventArgs = e.CopyAndAppendObjectPath(Me)

            Call OnBubblePropertyChanged(EventArgs)
        End Sub

        Private Sub m_Objects_BubblePropertyChanging(ByVal sender As Object, e As ComponentModel.IBubblePropertyChangingEventArgs) Handles m_GpioRoot.BubblePropertyChanging, m_Clients.BubblePropertyChanging, m_PulseTimer.BubblePropertyChanging
            ' A cancel by any listener above is pushed back to the original args, so the object
            ' that raised the change sees the veto.
            Dim EventArgs As IBubblePropertyChangingEventArgs = e.AppendObjectPath(Me)
            Call OnBubblePropertyChanging(EventArgs)
            If EventArgs.Cancelled Then
                e.Cancel()
            End If
        End Sub

        ''' <summary>
        ''' Keeps BytesRx subscriptions in step with membership: added clients start feeding
        ''' m_Clients_BytesRx, deleted ones stop. Other change kinds and non-client items are
        ''' ignored.
        ''' </summary>
        Protected Sub m_Clients_CollectionChanged(sender As Object, e As Collections.Concurrent.IConcurrentCollectionChangedEventArgs) Handles m_Clients.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim aClient As MulticastGpioProtocolClient = TryCast(e.ChangedItem, MulticastGpioProtocolClient)

                If aClient IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler aClient.BytesRx, AddressOf Me.m_Clients_BytesRx
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler aClient.BytesRx, AddressOf Me.m_Clients_BytesRx
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Flips the pulse item's state, so a pulse recorded as Low yields High here and vice
        ''' versa. The change is written into the data root with no sending client and, for
        ''' non-authoritative GPI pulses, also reported to consoles; GPO items send nothing out
        ''' here.
        ''' </summary>
        Private Sub m_PulseTimer_PinPulse(sender As Object, e As PinPulseEventArgs) Handles m_PulseTimer.PinPulse
            Dim GpioMsg As New MulticastGpioMessage
            Dim aPinChange As New PinChange
            With aPinChange
                .GpioType = e.PulseItem.GpioType
                .LivewireChannel = e.PulseItem.LwChannel

                ' GPI changes travel as INDI indications, all others as WRNI writes.
                If .GpioType = PinChange.Gpio_Type.GPI_Type Then
                    GpioMsg.MessageType = "INDI"
                Else
                    GpioMsg.MessageType = "WRNI"
                End If
                .Pin = e.PulseItem.Pin
                If e.PulseItem.PinState = MulticastGpioPort.PinStates.Low Then
                    .PinState = MulticastGpioPort.PinStates.High
                Else
                    .PinState = MulticastGpioPort.PinStates.Low
                End If

            End With
            GpioMsg.PinChanges.Add(aPinChange)

            Dim Changes As IList(Of ComponentModel.IBubblePropertyChangingEventArgs) = m_GpioRoot.PrepareUpdate(Of MulticastGpioMessage)(GpioMsg)
            QueueUpdates(Nothing, Changes)

            ' Pulses added by ProcessGpioMessage are authoritative, and those are not echoed back
            ' out.
            If e.PulseItem.Authoritative = False Then

                For Each aChg As PinChange In GpioMsg.PinChanges
                    If e.PulseItem.GpioType = PinChange.Gpio_Type.GPI_Type Then

                        'console High = End of Pulse exec end of pulse, console low - begining of pulse exec on begining of pulse..
                        'pass duration = 0 to end pulse. input pulses always pass zero duration.
                        SendPinChangeToConsole(aChg.LivewireChannel, aChg.Pin, 0, aChg.PinState)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes the pulse item's own state into the data root. For non-authoritative pulses, GPI
        ''' changes are reported to consoles with zero duration and GPO changes are sent to nodes
        ''' carrying the full pulse duration.
        ''' </summary>
        Private Sub m_PulseTimer_PulseCreated(sender As Object, e As PinPulseEventArgs) Handles m_PulseTimer.PulseCreated
            Dim GpioMsg As New MulticastGpioMessage
            Dim aPinChange As New PinChange
            With aPinChange
                .GpioType = e.PulseItem.GpioType
                .LivewireChannel = e.PulseItem.LwChannel

                If .GpioType = PinChange.Gpio_Type.GPI_Type Then
                    GpioMsg.MessageType = "INDI"
                Else
                    GpioMsg.MessageType = "WRNI"
                End If
                .Pin = e.PulseItem.Pin
                .PinState = e.PulseItem.PinState
            End With
            GpioMsg.PinChanges.Add(aPinChange)

            Dim Changes As IList(Of ComponentModel.IBubblePropertyChangingEventArgs) = m_GpioRoot.PrepareUpdate(Of MulticastGpioMessage)(GpioMsg)
            QueueUpdates(Nothing, Changes)

            If e.PulseItem.Authoritative = False Then

                For Each aChg As PinChange In GpioMsg.PinChanges
                    If aChg.GpioType = PinChange.Gpio_Type.GPI_Type Then

                        'console High = End of Pulse exec end of pulse, console low - begining of pulse exec on begining of pulse..
                        'pass duration = 0 to end pulse. input pulses always pass zero duration.
                        SendPinChangeToConsole(aChg.LivewireChannel, aChg.Pin, 0, aChg.PinState)
                    ElseIf aChg.GpioType = PinChange.Gpio_Type.GPO_Type Then
                        'console High = End of Pulse exec when high, console low - begining of pulse exec on when low.
                        'pass the pulse to the console as a pulse.
                        SendPinChangeAsConsole(aChg.LivewireChannel, aChg.Pin, e.PulseItem.Duration, aChg.PinState)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Sends to each client whose remote port is CONSOLEPORT; it loops over the Clients
        ''' snapshot, so adds or removes during the loop do not disturb it.
        ''' </summary>
        Private Sub SendToConsole(message As MulticastGpioMessage)
            For Each aClient As MulticastGpioProtocolClient In Me.Clients
                If aClient.GetRemoteEndpointUri.Port = CONSOLEPORT Then
                    aClient.SubmitCMessage(message.ToCMessage2)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same as SendToConsole but for clients on NODEDPORT.
        ''' </summary>
        Private Sub SendToNode(message As MulticastGpioMessage)
            For Each aClient As MulticastGpioProtocolClient In Me.Clients
                If aClient.GetRemoteEndpointUri.Port = NODEDPORT Then
                    aClient.SubmitCMessage(message.ToCMessage2)
                End If
            Next
        End Sub

        Protected Overrides Sub Check_IsLevelTwoSyncComplete()

        End Sub

        ''' <summary>
        ''' Traffic is taken as bytes in m_Clients_BytesRx; string receipts do nothing here.
        ''' </summary>
        Protected Overrides Sub m_Client_StringRx(sender As Object, e As TimestampedStringEventArgs)

        End Sub

        Protected Overrides Sub ProcessChangingUpdate(e As ComponentModel.IBubblePropertyChangingEventArgs, Optional excludedClients As IList(Of IStringProtocolClient) = Nothing)
            'MulticastGpioInterpreter should not manifest changes in the pinstates to the data tree until it produces messages to the nodes and consoles.
            'thus the values once changed remain the old value untill the MulticastGpioInterpreter has had the opportunity to process the outbound messages.

        End Sub

        Protected Overrides Sub ProcessNonChangingUpdate(e As ComponentModel.IBubblePropertyChangingEventArgs, Optional excludedClients As IList(Of IStringProtocolClient) = Nothing)
            ' Cancelling first means the data root never takes the proposed value; the change only
            ' goes out as messages below.
            e.Cancel()
            'so we preserve principles of encapsulation and ensure the datarooot does not change. 

            If String.Equals(e.PropertyName, "pinstates", StringComparison.InvariantCultureIgnoreCase) Then
                Dim CurrentPinState As String = e.CurrentValue.ToString
                Dim ProposedPinState As String = e.ProposedValue.ToString
                Dim aGpio As Gpio = TryCast(e.ObjectPath.Last, Gpio)

                ' Only a pinstates change on a Gpio whose current string is at least as long as
                ' the proposed one is processed, which keeps Substring(j, 1) on the current string
                ' in range.
                If aGpio IsNot Nothing AndAlso CurrentPinState.Length >= ProposedPinState.Length Then

                    Dim aPort As Short
                    ' The port id must parse as a Short; it is used as the Livewire channel number
                    ' in the outgoing message.
                    If Short.TryParse(aGpio.PortId, aPort) Then

                        ' Each character is one pin, numbered j + 1. Example: current "HHLL",
                        ' proposed "hLxL": pin 1 matches ignoring case, pin 2 goes H to L and is
                        ' sent, pin 3 'x' is neither l nor h and is skipped, pin 4 matches.
                        For j As Integer = 0 To ProposedPinState.Length - 1
                            Dim PinState As String = ProposedPinState.Substring(j, 1)

                            If String.Equals(PinState, "l", StringComparison.InvariantCultureIgnoreCase) OrElse _
                               String.Equals(PinState, "h", StringComparison.InvariantCultureIgnoreCase) Then
                                'proposed state is high or low need to interpret as a pin change.

                                Dim CurState As String = CurrentPinState.Substring(j, 1)

                                If Not String.Equals(PinState, CurState, StringComparison.InvariantCultureIgnoreCase) Then
                                    'pin states are different so a pin change needs to be sent to the node.

                                    Dim aGpi As Gpi = TryCast(e.ObjectPath.Last, Gpi)
                                    ' A GPI change is reported to consoles; a GPO change is sent
                                    ' to nodes in console form, both with zero duration.
                                    If aGpi IsNot Nothing Then

                                        'console high high = end pulse
                                        'console low low = end pulse
                                        'console high low = begin pulse

                                        SendPinChangeToConsole(aPort, j + 1, 0, PinState)
                                    Else
                                        Dim aGpo As Gpo = TryCast(e.ObjectPath.Last, Gpo)
                                        If aGpo IsNot Nothing Then
                                            'silently force the GPO to high or low
                                            SendPinChangeAsConsole(aPort, j + 1, 0, PinState)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Builds a console-bound message; if the builder returns Nothing, nothing is sent.
        ''' </summary>
        Private Sub SendPinChangeToConsole(channelNum As Short, pin As Integer, duration As Int64, pinState As String)
            Dim GpioMessage = MulticastGpioMessage.GetToConsoleMessage(channelNum, pin, duration, pinState)

            If GpioMessage IsNot Nothing Then
                Call SendToConsole(GpioMessage)
            End If

        End Sub

        ''' <summary>
        ''' Builds a message in console form and sends it to node clients; a Nothing message is
        ''' skipped.
        ''' </summary>
        Private Sub SendPinChangeAsConsole(channelNum As Short, pin As Integer, duration As Int64, pinState As String)
            Dim GpioMessage = MulticastGpioMessage.GetAsConsoleMessage(channelNum, pin, duration, pinState)

            If GpioMessage IsNot Nothing Then
                Call SendToNode(GpioMessage)
            End If

        End Sub

        ''' <summary>
        ''' Handles one parsed message from a client. Only WRNI, WRIN, READ and INDI types are acted
        ''' on, and within them only pin changes with channel and pin above zero.
        ''' </summary>
        Private Sub ProcessGpioMessage(ByVal sender As Object, msg As MulticastGpioMessage)
            Dim ResponseMessage As MulticastGpioMessage
            Dim RidDataItem As ICMessage2Item = Nothing
            Dim FoundState As String = String.Empty
            Dim DesiredState As String = String.Empty
            ' A MID item in the request is shallow-copied and retagged RID so any reply can carry
            ' it back.
            Dim MidTag As Byte() = SsaMessage.MessageTypes.CMSG_MID
            Dim MidDataItem As ICMessage2Item = msg.FindDataItem(MidTag)

            If MidDataItem IsNot Nothing Then
                RidDataItem = MidDataItem.ShallowCopy
                RidDataItem.ItemTag = SsaMessage.MessageTypes.CMSG_RID
            End If

            Select Case msg.MessageType
                Case SsaMessage.MessageTypes.CMSG_WRNI, _
                     SsaMessage.MessageTypes.CMSG_WRIN, _
                     SsaMessage.MessageTypes.CMSG_READ, _
                     SsaMessage.MessageTypes.CMSG_INDI

                    For Each pinchg As PinChange In msg.PinChanges
                        If pinchg.LivewireChannel > 0 _
                                            AndAlso pinchg.Pin > 0 Then

                            If msg.MessageType = SsaMessage.MessageTypes.CMSG_READ Then
                                'we do not deal with subscribes or 
                                'reads apparently need to force a broadcast

                                Dim GpioPort As MulticastGpioPort = m_GpioRoot.FindPort(pinchg.LivewireChannel)

                                If GpioPort IsNot Nothing Then

                                    If Not GpioPort.Silent Then

                                        If pinchg.GpioType = PinChange.Gpio_Type.GPI_Type Then
                                            DesiredState = GpioPort.Gpi.PinStates
                                        ElseIf pinchg.GpioType = PinChange.Gpio_Type.GPO_Type Then
                                            DesiredState = GpioPort.Gpo.PinStates
                                        End If


                                        'consoles only understand readpin or readport
                                        If DesiredState.Length >= pinchg.Pin _
                                            AndAlso pinchg.Pin > 0 Then

                                            ' Pins are 1-based: with pin states "LHLL" and Pin 2,
                                            ' FoundState is "H".
                                            FoundState = DesiredState.Substring(pinchg.Pin - 1, 1)

                                            'modify message for the outputting invocation.
                                            ResponseMessage = New MulticastGpioMessage
                                            If RidDataItem IsNot Nothing Then ResponseMessage.AdditionalDataItems.Add(RidDataItem)

                                            ResponseMessage.MessageType = SsaMessage.MessageTypes.CMSG_INDI 'reads return indications

                                            Dim aPinChange As New PinChange
                                            With aPinChange
                                                .GpioType = pinchg.GpioType
                                                .LivewireChannel = pinchg.LivewireChannel
                                                .SetPulseLength(0) 'make sure there is one and add it.
                                                .Pin = pinchg.Pin
                                                .PinState = FoundState
                                            End With
                                            ResponseMessage.PinChanges.Add(aPinChange)

                                            ' Marks the reply as a response; the request's AUX
                                            ' item is copied over when present.
                                            Dim ResponseMessageClass As ICMessage2Item = SsaMessageItem.GetMessageClass(SsaMessageItem.MessageClassValue.Response) 'Add message class = 0 for a response - legacy processor implies this is to the console - 1 otherwise.
                                            ResponseMessage.AdditionalDataItems.Add(ResponseMessageClass)

                                            Dim AuxDataItem As ICMessage2Item = msg.FindDataItem(SsaMessage.MessageTypes.CMSG_AUX)
                                            If AuxDataItem IsNot Nothing Then
                                                ResponseMessage.AdditionalDataItems.Add(AuxDataItem)
                                            End If

                                            ' GPI readings are answered to consoles, all others to
                                            ' nodes.
                                            If pinchg.GpioType = PinChange.Gpio_Type.GPI_Type Then

                                                SendToConsole(ResponseMessage)

                                            Else
                                                SendToNode(ResponseMessage)


                                            End If
                                        End If
                                    End If

                                End If

                            Else 'the message is an outbound message for a new state.

                                ' A nonzero pulse length hands the change to the pulse timer as
                                ' authoritative, so its pin changes update the tree but are not
                                ' echoed back out.
                                If pinchg.PulseLength > 0 Then
                                    'received a pulse message to pass through to nodes
                                    m_PulseTimer.AddPulse(pinchg.LivewireChannel, pinchg.Pin, pinchg.PulseLength, pinchg.PinState, pinchg.GpioType, True)

                                Else

                                    ' Without a pulse, the data root prepares its changes from the
                                    ' whole received message and they are queued with the sending
                                    ' client as sender.
                                    Dim Changes As IList(Of ComponentModel.IBubblePropertyChangingEventArgs) = m_GpioRoot.PrepareUpdate(Of MulticastGpioMessage)(msg)
                                    QueueUpdates(sender, Changes)

                                End If
                            End If
                        End If

                    Next
            End Select

        End Sub

        Public Overrides Sub Sync(client As IProtocolClient)

        End Sub

        ''' <summary>
        ''' Forwards data-root sub-object additions and removals to the base class handlers.
        ''' </summary>
        Private Sub m_GpioRoot_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_GpioRoot.SubObjectAdded
            _SubObjectAdded(sender, e)
        End Sub

        Private Sub m_GpioRoot_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_GpioRoot.SubObjectRemoved
            _SubObjectRemoved(sender, e)
        End Sub

        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable)
            ' Adds the client list under the key "MClients"; Dictionary.Add throws if the base
            ' already returned that key.
            Dim lists As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists()
            lists.Add(NameOf(MClients), MClients)
            Return lists
        End Function

        Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject)
            ' Appends the GPIO data root after whatever sub-objects the base returns.
            Dim subObjects As List(Of ISapObject) = MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts)
            subObjects.Add(GpioDataRoot)
            Return subObjects
        End Function

    End Class

End Namespace
