' Abstract base for interpreters that own a list of protocol clients, keep those clients'
' credentials in step with its own, start their connections and hand each connected client to a
' subclass's per-client Sync. BackgroundConnectAndSync only calls StartConnect on each client;
' ConnectionEstablished then logs in a connected client when it needs it and calls Sync(client). A
' ReaderWriterLockSlim guards ShortId and the constructor and disposal writes, while credentials
' and AuthoritativeSource are read and written without it. Subclasses supply Sync(client),
' DataRoot and Check_IsLevelTwoSyncComplete, and must assign cm_Clients before Clients is used.
Imports System.Threading

<SAP2.SapObjectAttribute()> _
Public MustInherit Class InterpreterBase
    Inherits SeltaVo.Pathfinder.Sap2.SapObject
    Implements IInterpreter
    Implements IDisposable

#Region " IDisposable Support "

    ''' <summary>
    ''' Set at the end of the first Dispose call, so any later call skips the whole cleanup block.
    ''' </summary>
    Protected m_DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not m_DisposedValue Then
            If disposing Then
                ' A timeout of -1 waits without limit, so m_Disposing is written under the same
                ' lock that guards the other shared fields.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Disposing = True
                    m_ThreadLocker.ExitWriteLock()
                End If
                'Untie Clients
                For Each client As IProtocolClient In Clients
                    'Disconnect Data Connections First Blocking...
                    client.DisconnectBlocking()
                Next
                Clients.SilentClear()
                'Dispose Timers
                m_LevelTwo_SyncCompleteTimer.Dispose()
                ' After disposal the timer field is Nothing, so any code that touches it later has
                ' to check for that first.
                m_LevelTwo_SyncCompleteTimer = Nothing
            End If
        End If
        ' Set outside the disposing branch, so the object counts as disposed on either path.
        Me.m_DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Protected m_Disposing As Boolean
    ''' <summary>
    ''' Field initializers run before the constructor body, so the lock already exists when New
    ''' takes the write lock.
    ''' </summary>
    Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
    Protected m_ShortId As String
    Protected m_AuthoritativeSource As AuthoritativeSource
    Protected m_LevelOne_SyncComplete As Boolean
    Protected m_LevelOne_Syncing As Boolean
    Protected m_LevelTwo_SyncComplete As Boolean
    Protected m_LevelTwo_Syncing As Boolean
    ''' <summary>
    ''' This timer's callback is Check_IsLevelTwoSyncComplete.
    ''' </summary>
    Protected m_LevelTwo_SyncCompleteTimer As Timer
    Protected m_LevelTwo_SyncCompleteTimer_CheckDelay As TimeSpan
    Protected m_LevelTwo_SyncCompleteTimer_Set As Boolean
    Protected m_UserName As String
    Protected m_Password As String
    ''' <summary>
    ''' WithEvents attaches the Handles clause of m_Clients_CollectionChanged whenever this field is
    ''' assigned. Until a subclass assigns it, Clients returns Nothing.
    ''' </summary>
    Protected WithEvents cm_Clients As Sap2.SapObjectList(Of IProtocolClient)

    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(InterpreterBase).FullName)

    Public Sub New(Optional ByVal authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_AuthoritativeSource = authoritativeSource

            m_Disposing = False
            m_LevelOne_SyncComplete = False
            m_LevelOne_Syncing = False
            m_LevelTwo_SyncComplete = False
            m_LevelTwo_Syncing = False

            ' The single-argument Timer constructor sets an infinite due time and period, so the
            ' callback does not run until something calls Change on the timer.
            m_LevelTwo_SyncCompleteTimer = New Timer(New TimerCallback(AddressOf Check_IsLevelTwoSyncComplete))
            ' Default check delay of 15 seconds, stored here for the level-two sync check.
            m_LevelTwo_SyncCompleteTimer_CheckDelay = TimeSpan.FromSeconds(15)
            m_LevelTwo_SyncCompleteTimer_Set = False
            m_UserName = String.Empty
            m_Password = String.Empty

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Public Property ShortId() As String Implements IInterpreter.ShortId
        Get
            Dim retVal As String = String.Empty
            ' Read locks let several readers in at once. The value is Nothing until the setter
            ' runs, because the constructor never assigns it.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                retVal = m_ShortId
                m_ThreadLocker.ExitReadLock()
            End If
            Return retVal
        End Get
        Set(ByVal value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ShortId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property AuthoritativeSource() As AuthoritativeSource Implements IInterpreter.AuthoritativeSource
        Get
            ' Unlike ShortId, this value is read and written without the lock.
            Return m_AuthoritativeSource
        End Get
        Set(ByVal value As AuthoritativeSource)
            m_AuthoritativeSource = value
        End Set
    End Property

    ''' <summary>
    ''' Only senders that are IProtocolClient are handled, and anything else is ignored. Sync is
    ''' called as soon as Submit_Login returns, without waiting here for the login result.
    ''' </summary>
    Protected Sub ConnectionEstablished(sender As Object, e As EventArgs)
        Dim client As IProtocolClient = TryCast(sender, IProtocolClient)
        If client IsNot Nothing Then
            With client
                If Not .Connected Then
                    'Connection Failed
                    sm_Logger.Trace(".{0}: Client is not Connected. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                ' Connected is read a second time here. If it turns False between the two reads,
                ' neither branch runs and the client is neither logged in nor synced.
                ElseIf .Connected Then
                    'Connection Succeeded
                    sm_Logger.Trace(".{0}: Client is Connected. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                    If .Login_Required Then
                        'Log in if login is required.
                        sm_Logger.Trace(".{0}: Client requires Login, Submitting. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                        .Submit_Login()
                        sm_Logger.Trace(".{0}: Login submitted. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                    Else
                        'No Login Needed
                        sm_Logger.Trace(".{0}: Client does not require Login. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                    End If
                    'Call sync function...
                    sm_Logger.Trace(".{0}: Calling Sync Method on Client. {1}", New StackTrace().GetFrame(0).GetMethod.Name, client.GetLocalEndpointUri)
                    Me.Sync(client)
                End If
            End With
        End If
        Return
    End Sub

    Protected MustOverride Sub Check_IsLevelTwoSyncComplete()

    ''' <summary>
    ''' Together with the UserName and Password setters, this keeps every client's credentials equal
    ''' to the interpreter's, including clients added after the credentials were set.
    ''' </summary>
    Protected Overridable Sub m_Clients_CollectionChanged(ByVal sender As Object, ByVal e As Collections.ISACollectionChangedEventArgs) Handles cm_Clients.CollectionChanged
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
            If e.ChangedItem IsNot Nothing Then
                Dim oClient As IProtocolClient = TryCast(e.ChangedItem, IProtocolClient)
                If oClient IsNot Nothing Then
                    'Update new clients with proper Username and Passwords.
                    oClient.UserName = Me.UserName
                    oClient.Password = Me.Password
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This only starts the connections. Any syncing here comes later, when ConnectionEstablished
    ''' calls Sync(client).
    ''' </summary>
    Public Sub BackgroundConnectAndSync() Implements IInterpreter.BackgroundConnectAndSync
        If Clients.Count() > 0 Then
            For Each client As IProtocolClient In Clients
                'connect
                client.StartConnect()
            Next
        Else
            sm_Logger.Trace("No clients to call BackgroundConnectAndSync on.")

        End If
    End Sub

    Public Sub Sync() Implements IInterpreter.Sync
        Dim iClients As New List(Of IProtocolClient)
        ' Iterating a snapshot means Sync(client) can add or remove clients without breaking this
        ' loop.
        iClients.AddRange(Me.Clients)
        For Each client As IProtocolClient In iClients
            Me.Sync(client)
        Next
        Return
    End Sub

    ''' <summary>
    ''' Per-client sync supplied by the subclass. Both Sync() and ConnectionEstablished call it.
    ''' </summary>
    Public MustOverride Sub Sync(client As IProtocolClient) Implements IInterpreter.Sync


    ''' <summary>
    ''' The tree this interpreter serves.
    ''' </summary>
    Protected MustOverride ReadOnly Property DataRoot As IDataRoot

    Public Function GetSerializedDataRoot() As String Implements IInterpreter.GetSerializedDataRoot
        ' Serialization is delegated to the subclass's data root.
        Return Me.DataRoot.Serialize
    End Function

    Public Property UserName() As String Implements IInterpreter.UserName
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
            ' Pushes the new value to every client already in the list, and
            ' m_Clients_CollectionChanged covers clients added later.
            For Each client As IProtocolClient In Clients
                client.UserName = value
            Next
        End Set
    End Property

    Public Property Password() As String Implements IInterpreter.Password
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
            ' Same propagation as UserName: the stored value plus every current client.
            For Each client As IProtocolClient In Clients
                client.Password = value
            Next
        End Set
    End Property


    Public Overridable ReadOnly Property Clients As Sap2.SapObjectList(Of IProtocolClient) Implements Pathfinder.IInterpreter.Clients
        Get
            Return cm_Clients
        End Get
    End Property
    ''' <summary>
    ''' isSAPObjectProperty is never set True, so every call returns an empty list whatever the name
    ''' or value.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
        'Manage Properties of the class here...
        'Properties have been hidden as we now use the serialized rules to collect data..
        Dim isSAPObjectProperty As Boolean = False
        Dim newvalue As String = Lwcp.LwcpMessageProperty.CleanString(value)
        Dim retVal As New List(Of String)
        If isSAPObjectProperty Then
            retVal.Add(PropertyName)
        End If
        Return retVal
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim retVal As Object = Nothing
        ' The comparison ignores case, so "friendlyname" also matches sm_FriendlyName.
        If String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then retVal = Me.FriendlyName

        ' The base lookup also runs when the name matched but FriendlyName was Nothing.
        If retVal Is Nothing Then retVal = GetBasePropertyValueByName(propertyName)
        Return retVal

    End Function


    ''' <summary>
    ''' These events are raised only through the On methods below, which subclasses call at their
    ''' sync transitions.
    ''' </summary>
    Public Event LevelOne_SyncStarted As EventHandler Implements IInterpreter.LevelOne_SyncStarted
    Public Event LevelOne_SyncComplete As EventHandler Implements IInterpreter.LevelOne_SyncComplete
    Public Event LevelTwo_SyncStarted As EventHandler Implements IInterpreter.LevelTwo_SyncStarted
    Public Event LevelTwo_SyncComplete As EventHandler Implements IInterpreter.LevelTwo_SyncComplete

    ''' <summary>
    ''' Overridable, so subclasses can act before or after raising. RaiseEvent with no handlers
    ''' attached does nothing.
    ''' </summary>
    Protected Overridable Sub OnLevelOne_SyncStarted(e As EventArgs)
        RaiseEvent LevelOne_SyncStarted(Me, e)
    End Sub
    Protected Overridable Sub OnLevelOne_SyncComplete(e As EventArgs)
        RaiseEvent LevelOne_SyncComplete(Me, e)
    End Sub
    Protected Overridable Sub OnLevelTwo_SyncStarted(e As EventArgs)
        RaiseEvent LevelTwo_SyncStarted(Me, e)
    End Sub
    Protected Overridable Sub OnLevelTwo_SyncComplete(e As EventArgs)
        RaiseEvent LevelTwo_SyncComplete(Me, e)
    End Sub

End Class
