' Hosts one SAP interpreter and a list of listeners, and wires them together so connections
' accepted by any listener become clients of the interpreter. When a listener is added, the
' CollectionChanged handler subscribes to its ConnectionEstablished event; each new connection is
' passed to the interpreter as a client. When a client reports it has disconnected, it is removed
' from the interpreter and from every listener. The interpreter's requests for mounted objects and
' for sending messages home are re-raised as this core's own events. The constructor must run Init
' first, because nearly every member dereferences the listener list or the interpreter.
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Net.Sap2
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.Tree


Namespace DeviceManagement.Devices.TORVAVO
<SapObject()> _
Public Class PathfinderCore
    Inherits Clustering.ClusterItemBase
    Implements IDisposable
    Implements IDevice
    Implements Sap2.IRaiseSapIdChange

#Region "building"

    ''' <summary>
    ''' Set after the first Dispose call, so any later call skips the cleanup block.
    ''' </summary>
    Private m_DisposedValue As Boolean 'To detect redundant calls
    ''' <summary>
    ''' Settings used by the endpoint overload of AddListener when the caller passes none.
    ''' </summary>
    Private m_Default_ClientSettings As SapProtocolSettings

    <SapSubObjectList()> _
    Public ReadOnly Property SapDataRoot() As ISapRoot
        Get
            ' Managers added through AddManager are stored in this root, which belongs to the
            ' interpreter rather than to the core.
            Return m_Interpreter.SapDataRoot
        End Get
    End Property

    <SapSubObject()> _
    Public ReadOnly Property Interpreter() As ISapInterpreter
        Get
            Return m_Interpreter
        End Get
    End Property
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach automatically once Init assigns the
    ''' interpreter.
    ''' </summary>
    Private WithEvents m_Interpreter As ISapInterpreter

    <SapSubObjectList(GetType(SapTcpListener), GetType(Sap2.InternalSap.SapInternalListener))> _
     Public ReadOnly Property Listeners() As SapObjectList(Of ISapListener)
        Get
            Return m_Listeners
        End Get
    End Property
    ''' <summary>
    ''' Init assigns this field, which attaches the Handles clauses for sub-object add/remove and
    ''' for CollectionChanged.
    ''' </summary>
    Private WithEvents m_Listeners As SapObjectList(Of ISapListener)
    ''' <summary>
    ''' Self Managed. the identifying object property (reletive to other mounted objects) Used To route the messages.
    ''' use the most unique value that makes sense.
    ''' for a mounted UI, it might be the sap id of the mounted object for
    ''' for this class, might be a combination, or the name of the child list and the sap id of the mounted object.
    ''' 
    ''' messages from mounted object would be in the form of
    ''' UI://2f@MainFrame
    ''' device//0@systemmanager@pathfindercore/2LightsGrid/0
    ''' where 0 corisponds to this value and the 2 is the SapId of the mounted object.
    ''' </summary>
    ''' <value>identifier</value>
    ''' <returns>identifier for the object</returns>
    <SapObjectId(), SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.None, False, False, "", False, "", "")> _
    Public Property DeviceId() As Guid Implements IDevice.DeviceId
        Set(value As Guid)
            ' Ids are compared as strings, so assigning the current Guid again changes nothing and
            ' raises no event.
            Dim oldId = m_DeviceId.ToString()
            Dim newId = value.ToString()
            If Not String.Equals(newId, oldId) Then
                m_DeviceId = value
                ' Raised after the field is updated, so handlers that read SapId already see the
                ' new id.
                OnSapIdChanged(New SapIdChangedEventArgs(oldId, newId))
            End If
        End Set
        Get
            Return m_DeviceId
        End Get
    End Property
    Private m_DeviceId As Guid
    Private m_ClusterId As Guid

    Public Overrides ReadOnly Property SapId() As String
        Get
            ' The SAP id is always the string form of DeviceId, so the DeviceId setter is what
            ' raises SapIdChanged.
            Return DeviceId.ToString()
        End Get
    End Property

    Public Event SapIdChanged As EventHandler(Of SapIdChangedEventArgs) Implements IRaiseSapIdChange.SapIdChanged
    Protected Sub OnSapIdChanged(e As SapIdChangedEventArgs)
        RaiseEvent SapIdChanged(Me, e)
    End Sub

    Public Event NeedMountedSapObject As EventHandler(Of NeedSapObjectForMountingEventArgs)
    Private Sub OnNeedMountedSapObject(e As NeedSapObjectForMountingEventArgs)
        RaiseEvent NeedMountedSapObject(Me, e)
    End Sub

    Public Event NeedSendSapMessageHome(ByVal sender As Object, ByVal e As SapMessage)
    Private Sub OnNeedSendSapMessageHome(e As SapMessage)
        RaiseEvent NeedSendSapMessageHome(Me, e)
    End Sub

    Private Sub m_Various_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) _
    Handles m_Listeners.SubObjectAdded
        _SubObjectAdded(sender, e)
    End Sub
    Private Sub m_Various_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) _
    Handles m_Listeners.SubObjectRemoved
        _SubObjectRemoved(sender, e)
    End Sub

    Private Sub m_Interpreter_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Interpreter.SubObjectAdded
        _SubObjectAdded(sender, e)
        ' A sub-object that is an ISapClient also gets a ConnectedChanged subscription, so a
        ' dropped connection can be cleaned up later.
        If e.AddedOrRemoved IsNot Nothing Then
            Dim client As ISapClient = TryCast(e.AddedOrRemoved, ISapClient)
            If client IsNot Nothing Then AddHandler client.ConnectedChanged, AddressOf client_ConnectedChanged
        End If
    End Sub
    Private Sub m_Interpreter_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Interpreter.SubObjectRemoved
        _SubObjectRemoved(sender, e)
        If e.AddedOrRemoved IsNot Nothing Then
            Dim client As ISapClient = TryCast(e.AddedOrRemoved, ISapClient)
            ' Unsubscribes when the interpreter drops the client, so a removed client no longer
            ' triggers cleanup here.
            If client IsNot Nothing Then RemoveHandler client.ConnectedChanged, AddressOf client_ConnectedChanged
        End If
    End Sub
    Private Sub client_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs)
        ' Only a disconnect is acted on; a change to connected is ignored.
        If Not e.Connected Then
            Dim client As ISapClient = TryCast(e.Client, ISapClient)
            If client IsNot Nothing Then
                ' The client is removed from the interpreter and then from each listener, so no
                ' listener keeps a dead connection.
                m_Interpreter.RemoveClient(client)
                For Each listener As ISapListener In m_Listeners
                    listener.RemoveConnection(client)
                Next

            End If
        End If
    End Sub

    Private Sub m_Interpreter_NeedMountedSapObject(sender As Object, e As NeedSapObjectForMountingEventArgs) Handles m_Interpreter.NeedMountedSapObject
        OnNeedMountedSapObject(e)
    End Sub

    Private Sub m_Interpreter_NeedSendSapMessageHome(sender As Object, e As SapMessage) Handles m_Interpreter.NeedSendSapMessageHome
        OnNeedSendSapMessageHome(e)
    End Sub

    Private Sub Init(Optional ByVal interpreter As ISapInterpreter = Nothing, Optional ByVal clientSettings As SapProtocolSettings = Nothing)
        m_Listeners = New SapObjectList(Of ISapListener)
        ' Uses the supplied interpreter, or else a new one built with AuthoritativeSource.Any.
        m_Interpreter = If(interpreter, New SapInterpreter(AuthoritativeSource.Any))

        If clientSettings Is Nothing Then
            m_Default_ClientSettings = New SapProtocolSettings
        Else
            m_Default_ClientSettings = clientSettings
        End If
    End Sub
    ''' <summary>
    ''' Calls Init, so every core has its listener list and an interpreter.
    ''' </summary>
    Public Sub New(Optional ByVal interpreter As ISapInterpreter = Nothing, Optional ByVal clientSettings As SapProtocolSettings = Nothing)
        MyBase.New()
        Init(interpreter, clientSettings)
    End Sub
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
        Dispose(True)
        ' Cleanup already ran through Dispose(True), so the finalizer is not needed.
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_DisposedValue Then
            ' With disposing True, all listeners are stopped before the list is cleared, and then
            ' the interpreter is disposed.
            If disposing Then
                For Each listener As ISapListener In m_Listeners 'stop all listeners
                    listener.Stop()
                Next
                m_Listeners.SilentClear()
                m_Interpreter.Dispose()
            End If
        End If
        ' The flag is set whatever disposing is.
        Me.m_DisposedValue = True
    End Sub

    Private Sub m_Listener_ConnectionEstablished(sender As Object, e As ListenerConnectionEventArgs)
        ' Attached to each listener in m_Listeners_CollectionChanged; every accepted connection
        ' becomes an interpreter client here.
        m_Interpreter.AddClient(e.Connection)
    End Sub
    Public Sub AddListener(ByVal localEndpoint As System.Net.IPEndPoint, Optional ByVal clientSettings As SapProtocolSettings = Nothing, Optional ByVal autostart As Boolean = False)
        ' Builds a TCP listener from the endpoint's address and port. Settings passed in take
        ' precedence over the core's default settings.
        AddListener(New SapTcpListener(localEndpoint.Address, localEndpoint.Port, If(clientSettings, m_Default_ClientSettings)), autostart)
    End Sub
    Public Sub AddListener(ByVal listener As ISapListener, Optional ByVal autoStart As Boolean = False)
        ' The listener goes into the list before it is started, so the CollectionChanged handler
        ' can attach ConnectionEstablished first.
        m_Listeners.Add(listener)
        If autoStart Then listener.Start()
    End Sub
    Public Sub AddManagers(ByVal ParamArray managers() As Object)
        For Each item In managers
            AddManager(item)
        Next
    End Sub
    Public Sub AddManager(ByVal manager As Object)
        m_Interpreter.SapDataRoot.Add(manager)
    End Sub
    Public Sub StartListeners()
        For Each listener As ISapListener In m_Listeners
            ' Only inactive listeners are started, so calling this again does not restart
            ' listeners that are already running.
            If Not listener.Active Then listener.Start()
        Next
    End Sub
    Public Sub StopListeners(Optional ByVal disconnectClients As Boolean = True)
        For Each listener As ISapListener In m_Listeners
            If listener.Active Then listener.Stop()
        Next
        ' Each client is detached from the interpreter first and then disconnected, waiting for
        ' the disconnect to finish.
        If disconnectClients Then
            For Each client As ISapClient In m_Interpreter.Clients
                m_Interpreter.RemoveClient(client)
                client.DisconnectBlocking()
            Next
        End If
    End Sub
    Public Function GetPrimaryListeningPort() As Integer
        ' If no TCP listener is present, the default port is returned.
        Dim port = File.MasterSettings.DEFAULT_SAP_PORT
        For Each listener As ISapListener In m_Listeners
            Dim tcp = TryCast(listener, SapTcpListener)
            If tcp IsNot Nothing Then
                Dim parts = tcp.EndpointId.Split(":"c)
                If parts.Length = 2 Then
                    If Not Int32.TryParse(parts(1), port) Then port = File.MasterSettings.DEFAULT_SAP_PORT
                End If
                ' Only the first TCP listener in the list is examined.
                Exit For
            End If
        Next
        Return port
    End Function

#End Region

#Region "listening"

    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(PathfinderCore).FullName)

#End Region

#Region "events"

    Private Sub m_Listeners_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs) Handles m_Listeners.CollectionChanged
        ' On add, the listener's ConnectionEstablished event is hooked; on delete, it is unhooked.
        ' Other change types are ignored.
        If e.ChangedItem IsNot Nothing Then
            Dim listener = TryCast(e.ChangedItem, ISapListener)
            If listener IsNot Nothing Then
                If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                    AddHandler listener.ConnectionEstablished, AddressOf m_Listener_ConnectionEstablished
                    ' The shared master listen port is taken from the first TCP listener whose
                    ' endpoint resolves; the flag stops later listeners from overwriting it.
                    If Not File.MasterSettings.sm_MasterListenPortSet Then
                        Dim tcp = TryCast(listener, SapTcpListener)
                        If tcp IsNot Nothing Then
                            Dim endpoint = File.MasterSettings.GetEndpoint(tcp.EndpointId)
                            ' If the endpoint does not resolve, the flag stays unset, so a
                            ' listener added later can still set the port.
                            If endpoint IsNot Nothing Then
                                File.MasterSettings.sm_MasterListenPort = endpoint.Port
                                File.MasterSettings.sm_MasterListenPortSet = True
                            End If
                        End If
                    End If
                ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                    RemoveHandler listener.ConnectionEstablished, AddressOf m_Listener_ConnectionEstablished
                End If
            End If
        End If
    End Sub

#End Region

#Region "sap object stuff"

    Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable)
        Dim vals = MyBase.GetSapSubObjectLists()

        ' Dictionary.Add throws ArgumentException if the base result already has either key.
        vals.Add(NameOf(SapDataRoot), Me.SapDataRoot)
        vals.Add(NameOf(Listeners), Me.Listeners)

        Return vals
    End Function

    Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject)
        ' The interpreter is listed ahead of the sub-objects returned by the base class.
        Dim vals As New List(Of ISapObject) From {
            Me.Interpreter
        }

        vals.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
        Return vals
    End Function

    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        'clean 
        value = Lwcp.LwcpMessageProperty.CleanString(value)

        Dim hit As Boolean = False

        Dim tempID As Guid
        ' Only DeviceId can be set here, and the name is matched case-insensitively. An unparsable
        ' Guid leaves the id unchanged. The returned list holds the property name only when the
        ' value was applied; otherwise it is empty.
        If String.Equals(PropertyName, NameOf(DeviceId), StringComparison.OrdinalIgnoreCase) AndAlso Guid.TryParse(value, tempID) Then DeviceId = New Guid(value) : hit = True
        Dim ret As New List(Of String) : If hit Then ret.Add(PropertyName)
        Return ret
    End Function
    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim ret = DirectCast(Nothing, Object)
        ' Names are matched case-insensitively against the core's own properties first.
        If String.Equals(propertyName, "SapDataRoot", StringComparison.OrdinalIgnoreCase) Then
            ret = Me.SapDataRoot
        ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            ret = Me.FriendlyName
        ElseIf String.Equals(propertyName, NameOf(Interpreter), StringComparison.OrdinalIgnoreCase) Then
            ret = Me.Interpreter()
        ElseIf String.Equals(propertyName, NameOf(Listeners), StringComparison.OrdinalIgnoreCase) Then
            ret = Me.Listeners()
        ElseIf String.Equals(propertyName, NameOf(DeviceId), StringComparison.OrdinalIgnoreCase) Then
            ret = Me.DeviceId
        End If
        ' The base lookup runs when no name matched, and also when a matched property returned
        ' Nothing, such as a null SapDataRoot.
        If ret Is Nothing Then ret = MyBase.GetPropertyValueByName(propertyName)

        Return ret
    End Function

#End Region

End Class
End Namespace
