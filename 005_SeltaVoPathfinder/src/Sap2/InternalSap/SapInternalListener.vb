' Provides an in-process listener that internal SAP clients reach by id instead of over a socket.
' Start registers the listener in SapInternalConnectionPool.InternalConnections under its endpoint
' id, where SapInternalClient.ConnectBlocking looks it up and calls CompleteInternalConnection;
' Stop removes that entry. CompleteInternalConnection builds an inbound peer client, links the two
' clients to each other and hands the peer to the inherited client list. The socket-style hooks of
' the base listener are left empty, so the inherited listen thread only parks until Stop. A small
' event-args class carries a cluster item and mount flag alongside each internal message.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2.InternalSap
    <SapObjectAttribute("internal_listener", False, False, False)>
    Public Class SapInternalListener
        Inherits SapAsyncListener


        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapInternalListener).FullName)

        Private m_EndpointId As String
        Private m_Name As String

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below can forward sub-object add and remove
        ''' events from the settings object.
        ''' </summary>
        Private WithEvents m_Default_ClientSettings As SapProtocolSettings

        ''' <summary>
        ''' The default client settings for all clients connected to this endpoint
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapSubObject()>
        Public ReadOnly Property Default_ClientSettings As SapProtocolSettings
            Get
                Return Me.m_Default_ClientSettings
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Endpoint ID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapObjectId()>
        Public ReadOnly Property EndpointId() As String
            Get
                Return Me.m_EndpointId
            End Get
        End Property
        ''' <summary>
        ''' Gets the SAP ID for this listener
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SapId() As String
            Get
                Return Me.EndpointId
            End Get
        End Property

        ''' <summary>
        ''' Gets the name for this listener
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Name As String
            Get
                Return Me.m_Name
            End Get
        End Property

        ''' <summary>
        ''' Create a new internal listener with the given ID
        ''' </summary>
        ''' <param name="id">the ID for this listener</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal id As String)
            MyBase.New()
            ' The id is the pool key; a SapInternalClient built without an explicit id looks up
            ' "9600", so it connects only to a listener created with that id.
            Me.m_EndpointId = id
            ' m_Name is assigned nowhere else in this class, so Name, and with it the ClientFrom
            ' of every inbound peer, stays empty.
            Me.m_Name = String.Empty
            Me.m_Default_ClientSettings = New SapProtocolSettings()
        End Sub

        Public Sub New(id As String, autostart As Boolean)
            Me.New(id)
            If autostart Then
                ' Passing 0 picks this class's Start overload, so the listener is registered in
                ' the pool and its listen thread started before the constructor returns.
                Me.Start(0)
            End If
        End Sub


#Region "Private Functions"

#Region "Event Handlers"

        Private Sub m_Default_ClientSettings_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Default_ClientSettings.SubObjectAdded
            ' Re-raises the settings object's event through this listener, keeping the original
            ' sender, so observers of the listener see changes below Default_ClientSettings.
            Me._SubObjectAdded(sender, e)
        End Sub

        Private Sub m_Default_ClientSettings_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Default_ClientSettings.SubObjectRemoved
            Me._SubObjectRemoved(sender, e)
        End Sub
#End Region

#End Region


#Region "Listener Functions"

        Public Overloads Sub Start(Optional backlog As Integer = 0)
            ' The backlog is stored under the write lock because ListenLoop reads m_Start_Backlog
            ' under the same lock on its own thread.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Start_Backlog = backlog
                Me.m_ThreadLocker.ExitWriteLock()
            End If
            ' Registration happens before MyBase.Start, so a client can connect as soon as this
            ' line runs, even while the listen thread is still starting.
            SapInternalConnectionPool.InternalConnections.TryAdd(Me.m_EndpointId, Me)
            MyBase.Start()

        End Sub

        Public Overrides Sub [Stop]()
            Dim connection As Sap2.InternalSap.SapInternalListener = Nothing
            ' Removing the pool entry stops later ConnectBlocking calls from finding this
            ' listener; clients already in the list stay connected.
            SapInternalConnectionPool.InternalConnections.TryRemove(Me.m_EndpointId, connection)
            MyBase.Stop()
        End Sub

        Public Sub CompleteInternalConnection(ByRef client As SapInternalClient)
            ' The peer is inbound and points back at the caller, so GetRemoteEndpointUri on the
            ' peer asks the caller for its local endpoint, while the caller, being outbound,
            ' reports a URI built from its connect id.
            Dim node As SapInternalClient = New SapInternalClient(client, ConnectionDirection.Inbound, Name)
            ' After this call each client holds the other as m_RemoteClient, so Submit_Message on
            ' either side calls HandleMessage on the other, and a disconnect of either runs
            ' CompleteDisconnection on the other.
            client.SetRemoteClient(node)
            ' AddClient runs last, so the pair is fully linked before ConnectionEstablished is
            ' raised and the peer starts receiving.
            AddClient(node)
        End Sub
#End Region

        ''' <summary>
        ''' Empty because there is no socket to open; connections arrive only through
        ''' CompleteInternalConnection, so ListenLoop just blocks on its event until Stop or Dispose
        ''' sets it.
        ''' </summary>
        Protected Overrides Sub StartListener(Optional backlog As Integer = -1)
        End Sub

        Protected Overrides Sub CompleteConnection(asyncResult As System.IAsyncResult)
        End Sub

        Protected Overrides Sub BeginActiveListening()
        End Sub

        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim result As New List(Of ISapObject)
            ' Default_ClientSettings is listed first, ahead of whatever the base listener returns.
            result.Add(Me.Default_ClientSettings)

            result.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return result
        End Function


        Public Overrides Function GetSapObjectName() As String
            Return "internal_listener"
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim changed As Boolean = False
            Dim tmp As String

            tmp = LwcpMessageProperty.CleanString(value)
            Dim changes As New List(Of String)
            If changed = True Then
                changes.Add(PropertyName)
            End If


            Return changes
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            ' Names are matched ignoring case; ConnectionCount and Active come back boxed and so
            ' are never Nothing.
            If String.Equals(propertyName, "Default_ClientSettings", StringComparison.OrdinalIgnoreCase) Then
                result = Me.Default_ClientSettings
            ElseIf String.Equals(propertyName, "EndpointId", StringComparison.OrdinalIgnoreCase) Then
                result = Me.EndpointId
            ElseIf String.Equals(propertyName, "ConnectionCount", StringComparison.OrdinalIgnoreCase) Then
                result = Me.ConnectionCount
            ElseIf String.Equals(propertyName, "Active", StringComparison.OrdinalIgnoreCase) Then
                result = Me.Active
            End If

            If result Is Nothing Then
                ' Unmatched names, or an EndpointId of Nothing, fall through to
                ' SapAsyncListener.GetPropertyValueByName, which in turn falls back to
                ' GetBasePropertyValueByName.
                result = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return result
        End Function
    End Class


    ''' <summary>
    ''' EventArgs DTO for Internal Message Received
    ''' </summary>
    Public Class SapInternalMessageReceivedEventArgs
        Inherits Lwcp.MessageReceivedEventArgs(Of SapMessage)

        ''' <summary>
        ''' Filled by SapInternalClient.HandleMessage from the values passed to Submit_Message; the
        ''' shorter Submit_Message overloads pass Nothing and False.
        ''' </summary>
        Public Property ClusterItem As Clustering.IClusterItem
            Get
                Return Me._ClusterItem
            End Get
            Set(value As Clustering.IClusterItem)
                Me._ClusterItem = value
            End Set
        End Property
        Private _ClusterItem As Clustering.IClusterItem

        Public Property IsPathMounted As Boolean
            Get
                Return Me._IsPathMounted
            End Get
            Set(value As Boolean)
                Me._IsPathMounted = value
            End Set
        End Property
        Private _IsPathMounted As Boolean


        Public Sub New()
            MyBase.New()
            Me.ClusterItem = Nothing
            Me.IsPathMounted = False
        End Sub

        ''' <summary>
        '''     Creates a new EventArgs object with the specified message and default values for other properties
        ''' </summary>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Sub New(message As SapMessage)
            MyBase.New(message)
            Me.ClusterItem = Nothing
            Me.IsPathMounted = False
        End Sub

        ''' <summary>
        ''' Chains to the message-only constructor, which resets both extras, then overwrites them
        ''' with the given values.
        ''' </summary>
        Public Sub New(ByVal message As SapMessage, clusterItem As Clustering.IClusterItem, ByVal isPathMounted As Boolean)
            Me.New(message)
            Me.ClusterItem = clusterItem
            Me.IsPathMounted = isPathMounted
        End Sub

    End Class
End Namespace
