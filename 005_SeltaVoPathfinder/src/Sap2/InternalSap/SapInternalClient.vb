Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Internal
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.MessageLogging

Namespace Sap2.InternalSap
    ''' <summary>
    ''' One end of an in-process connection pair. Submit_Message hands each message to the paired
    ''' client in m_RemoteClient, and that client raises it upward. When either end disconnects, the
    ''' other end is torn down through the event handlers below.
    ''' </summary>
    <SapObject()>
    Public Class SapInternalClient
        Inherits InternalClientBase

        ''' <summary>
        ''' Declared WithEvents so the peer's connection events reach the handlers below. Assigning
        ''' a new value, including Nothing, unhooks the handlers from the previous peer.
        ''' </summary>
        Private WithEvents m_RemoteClient As SapInternalClient = Nothing
        Private m_ConnectToId As String = "9600" 'Per spec - internal connects always connect to 9600
        Private m_Connected As Boolean
        ''' <summary>
        ''' Outbound unless set through the listener's constructor; the listener-created peer is
        ''' Inbound.
        ''' </summary>
        Private m_Direction As ConnectionDirection = ConnectionDirection.Outbound
        Private m_ClientFrom As String = String.Empty
        Public Property IsServiceRedirectClient() As Boolean

        Public Event SapObjectForMountingRequested As EventHandler(Of NeedSapObjectForMountingEventArgs)


        Public Event RequestObjectReference As EventHandler(Of NeedSapObjectForMountingEventArgs)


        Private Sub OnSapObjectForMountingRequested(ByVal e As NeedSapObjectForMountingEventArgs)
            RaiseEvent SapObjectForMountingRequested(Me, e)
        End Sub

        Private Sub OnRequestObjectReference(e As NeedSapObjectForMountingEventArgs)
            RaiseEvent RequestObjectReference(Me, e)
        End Sub

        ''' <summary>
        ''' Creates a new unconnected internal client
        ''' </summary>
        Public Sub New()
            MyBase.New
            'These should never use the message queue, they pass messages through to their parent
            'who will do the ordering
            Me.m_UseMessageQueue = False
        End Sub

        ''' <summary>
        ''' Creates a new internal client which is an internal connection to the specified client
        ''' </summary>
        ''' <param name="remoteClient">the remote client to talk to</param>
        Public Sub New(ByVal remoteClient As SapInternalClient)
            Me.New() 'Call parameterless constructor
            Me.m_RemoteClient = remoteClient
        End Sub


        ''' <summary>
        ''' Used by listener to create a new internal client connection to the specified points
        ''' </summary>
        ''' <param name="remoteClient">The remote client on the other end of this one</param>
        ''' <param name="direction">whether inbound or outbound</param>
        ''' <param name="clientFrom">The name of the listener creating this client</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal remoteClient As SapInternalClient, ByVal direction As ConnectionDirection, ByVal clientFrom As String)
            Me.New(remoteClient)
            Me.m_Direction = direction
            Me.m_RemoteClient = remoteClient
            Me.m_ClientFrom = clientFrom
        End Sub

        ''' <summary>
        ''' Used on the connecting side: connectToId selects which registered listener
        ''' ConnectBlocking will pair with.
        ''' </summary>
        Public Sub New(ByVal connectToId As String, ByVal clientFrom As String)
            Me.New() 'Call Parameterless constructor
            Me.m_ConnectToId = connectToId
            Me.m_ClientFrom = clientFrom
        End Sub

#Region "Private Helper Functions"
        'Connection to a local listener should never fail - errors on the remote end should be ignored and we complete the disconnection
        Private Sub CompleteDisconnection()
            'This stops the remote client trying to close the connection
            If Me.m_RemoteClient Is Nothing = False Then
                ' Clearing the peer first makes this run once. The events raised below reach the
                ' peer's handlers, so the peer completes its own disconnection. Because this
                ' client has stopped listening to the peer, the peer's events do not loop back
                ' here.
                Me.m_RemoteClient = Nothing
                Me.Connection.DisconnectBlocking()
                Me.m_Connected = False
                ' Raised after m_Connected is cleared, so handlers that read Connected see False.
                Me.OnConnectedChanged(New ConnectedChangedEventArgs(Me, False))
                Me.OnConnection_Disconnected()
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Gets whether this client is connected
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public Overrides ReadOnly Property Connected() As Boolean
            Get
                Return Me.m_Connected
            End Get
        End Property

        ''' <summary>
        ''' Gets the direction of this connection
        ''' </summary>
        Public Overrides ReadOnly Property Direction() As ConnectionDirection
            Get
                Return Me.m_Direction
            End Get
        End Property

        ''' <summary>
        ''' Gets the ClientFrom name for this client
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ClientFrom() As String
            Get
                Return Me.m_ClientFrom
            End Get
        End Property

        ''' <summary>
        ''' Empty when no peer is attached, e.g. after CompleteDisconnection.
        ''' </summary>
        Public ReadOnly Property RemoteClientFrom() As String
            Get
                Dim result As String = String.Empty
                If Me.m_RemoteClient Is Nothing = False Then
                    result = Me.m_RemoteClient.ClientFrom
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Gets the remote endpoint URI for this client, or nothing if none can be determined
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Overridden for internal clients that have no URI</remarks>
        Public Overrides Function GetRemoteEndpointUri() As System.Uri
            ' Outbound ends report the fake URI built from the connect ID. Inbound ends report the
            ' peer's local endpoint URI. An unpaired inbound end falls back to the base lookup.
            Dim result As Uri
            If Me.m_Direction = ConnectionDirection.Outbound Then
                result = New Uri("lfake://127.0.0.1:" & Me.m_ConnectToId)
            ElseIf Me.m_RemoteClient Is Nothing = False Then
                result = Me.m_RemoteClient.GetLocalEndpointUri
            Else
                result = MyBase.GetRemoteEndpointUri
            End If
            Return result
        End Function

        ''' <summary>
        ''' Called by the peer's Submit_Message on the peer's thread. When queueing is off, which
        ''' the constructors here always set, messages are raised straight up. When queueing is on,
        ''' a non-internal originator is raised directly. A Nothing originator or an internal one
        ''' goes to the ordered queue.
        ''' </summary>
        Public Sub HandleMessage(message As SapMessage,
                                 originatingClient As ISapClient,
                                 clusterItem As Clustering.IClusterItem,
                                 isPathMounted As Boolean)
            Dim args As New SapInternalMessageReceivedEventArgs(message, clusterItem, isPathMounted)
            Dim sourceAsISapClient As SapInternalClient
            Dim raiseDirectly As Boolean = False
            If MyBase.m_UseMessageQueue Then
                If originatingClient Is Nothing = False Then
                    sourceAsISapClient = TryCast(originatingClient, SapInternalClient)
                    If sourceAsISapClient Is Nothing Then
                        raiseDirectly = True
                    End If
                End If
            Else
                raiseDirectly = True
            End If
            If raiseDirectly Then

                'Handle message handles the queueing and returning of the message to 
                'the doc subscribers, we just pass it straight back up the tree
                MyBase.OnMessageRx(originatingClient, args)
            Else
                ' The originating client is queued with the args so the base queue can deliver in
                ' order and still report the source.
                MyBase.m_OrderedMessageQueue.Add(New SapOrderedMessageQueueMessage(originatingClient, args))
            End If
        End Sub

        ''' <summary>
        ''' Runs on the receiving end of RequestMount. A logging failure is caught and written to
        ''' NLog, so it never stops the event below. Such a failure includes a Nothing
        ''' MountRequestingObject.
        ''' </summary>
        Public Sub HandleMountRequests(ByVal mountArgs As NeedSapObjectForMountingEventArgs)
            If MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Both OrElse
               MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Outgoing Then
                Try
                    MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, MessageLogType.SapV2Internal, LogOptionTypes.Outgoing,
                               "HandleMountRequest:" & mountArgs.MountRequestingObject.PrimaryObjectPath & "=>" & mountArgs.ObjectPath,
                               Me.GetRemoteEndpointUri.ToString)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Mount request handling:" & mountArgs.ObjectPath)
                End Try
            End If
            ' Raised whether or not logging is enabled or succeeded.
            OnSapObjectForMountingRequested(mountArgs)
        End Sub

        Public Sub HandleObjectReferenceRequest(ObjectArgs As NeedSapObjectForMountingEventArgs)
            OnRequestObjectReference(ObjectArgs)
        End Sub

#Region "Event Handlers"
        ''' <summary>
        ''' Only the transition to disconnected matters; a connect notification from the peer is
        ''' ignored.
        ''' </summary>
        Private Sub m_RemoteClient_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles m_RemoteClient.ConnectedChanged
            'Try to disconnect locally
            If e.Connected = False Then
                Me.CompleteDisconnection()
            End If
        End Sub

        ''' <summary>
        ''' Every way the peer can lose its connection ends this side too, so a pair is never left
        ''' half-open.
        ''' </summary>
        Private Sub m_RemoteClient_Connection_Disconnected(sender As Object, e As System.EventArgs) Handles m_RemoteClient.Connection_Disconnected
            Me.CompleteDisconnection()
        End Sub

        Private Sub m_RemoteClient_Connection_Lost(sender As Object, e As System.EventArgs) Handles m_RemoteClient.Connection_Lost
            Me.CompleteDisconnection()
        End Sub

        Private Sub m_RemoteClient_Connection_Refused(sender As Object, e As System.EventArgs) Handles m_RemoteClient.Connection_Refused
            Me.CompleteDisconnection()
        End Sub

        Private Sub m_RemoteClient_Connection_TimedOut(sender As Object, e As System.EventArgs) Handles m_RemoteClient.Connection_TimedOut
            Me.CompleteDisconnection()
        End Sub

#End Region


#Region "Connection Management"

        ''' <summary>
        ''' The listener calls this to close the loop of the pair. Because the field is WithEvents,
        ''' this also subscribes to the new peer's events.
        ''' </summary>
        Public Sub SetRemoteClient(ByVal remoteClient As SapInternalClient)
            Me.m_RemoteClient = remoteClient
        End Sub
        ''' <summary>
        ''' Attempts to connect to the remote end - the server cannot block or disallow this, so the connection should
        ''' succeed for a connected client, fail for an unconnected client
        ''' </summary>
        Public Overrides Sub ConnectBlocking()
            ' With no listener registered under the ID, nothing happens: no exception, and
            ' Connected stays False.
            If SapInternalConnectionPool.InternalConnections.ContainsKey(Me.m_ConnectToId) Then
                Dim listener As SapInternalListener = SapInternalConnectionPool.InternalConnections(Me.m_ConnectToId)
                ' The listener creates the inbound peer and links it to this client before this
                ' side is marked connected.
                listener.CompleteInternalConnection(Me)
                Me.m_Connected = True
                MyBase.ConnectBlocking()
            End If
        End Sub


        Public Overrides Sub Submit_Message(message As SapMessage)
            ' With no originator, a peer that uses its message queue will queue the message rather
            ' than raise it directly.
            Me.Submit_Message(message, Nothing)
        End Sub

        ''' <summary>
        ''' Overload to pass the originating client through
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="originatingClient"></param>
        ''' <remarks></remarks>
        Public Overloads Sub Submit_Message(ByVal message As SapMessage,
                                            ByVal originatingClient As ISapClient)
            Me.Submit_Message(message, originatingClient, Nothing, False)
        End Sub

        ''' <summary>
        ''' Overload that passes through all extra params
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="originatingClient"></param>
        ''' <param name="clusterItem"></param>
        ''' <param name="isPathMounted"></param>
        ''' <remarks></remarks>
        Public Overloads Sub Submit_Message(message As SapMessage,
                                            originatingClient As ISapClient,
                                            clusterItem As Clustering.IClusterItem,
                                            isPathMounted As Boolean)
            ' An unpaired client drops the message silently.
            If Me.m_RemoteClient Is Nothing = False Then

                If MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Both OrElse
                   MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Outgoing Then
                    Try
                        MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now,
                                       MessageLogType.SapV2Internal,
                                       LogOptionTypes.Outgoing,
                                       message.ToMessageString(False),
                                       Me.GetRemoteEndpointUri.ToString)
                    Catch ex As Exception
                        ' The catch also covers a Nothing message, which it logs as "NoMessage".
                        If Not message Is Nothing Then
                            sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & message.ToMessageString)
                        Else
                            sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:NoMessage")
                        End If
                    End Try
                End If

                ' Delivery is synchronous: the peer's HandleMessage runs on the caller's thread.
                Me.m_RemoteClient.HandleMessage(message.ShallowCopy, originatingClient, clusterItem, isPathMounted)
            End If
        End Sub

        ''' <summary>
        ''' Logged here as Incoming. The peer's HandleMountRequests then logs it as Outgoing and
        ''' raises SapObjectForMountingRequested on the peer. Unpaired clients drop the request.
        ''' </summary>
        Public Sub RequestMount(mountArgs As NeedSapObjectForMountingEventArgs)
            If Me.m_RemoteClient Is Nothing = False Then

                If MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Both OrElse
                   MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = LogOptionTypes.Incoming Then
                    Try
                        MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now,
                                       MessageLogType.SapV2Internal,
                                       LogOptionTypes.Incoming,
                                       "RequestMount:" & mountArgs.MountRequestingObject.PrimaryObjectPath & "=>" & mountArgs.ObjectPath,
                                       Me.GetRemoteEndpointUri.ToString)
                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Mount request:" & mountArgs.ObjectPath)
                    End Try
                End If

                Me.m_RemoteClient.HandleMountRequests(mountArgs)
            End If
        End Sub

        Public Sub SetRemoteClientIsServiceRedirect(ByVal value As Boolean)
            Me.m_RemoteClient.IsServiceRedirectClient = value
        End Sub

#End Region

    End Class

End Namespace
