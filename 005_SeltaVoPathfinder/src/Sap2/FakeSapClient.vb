' Holds per-client protocol settings, a small pairing of a sub-object list with its attribute, and
' an ISapClient implementation that keeps its connection as a flag and sends nothing.
' SapProtocolSettings guards its scalar fields with one reader-writer lock and passes add and
' remove events from its Subscriptions list on to the SapObject base. FakeSapClient owns one
' settings instance, passes that instance's add and remove events on in the same way, and lists it
' first among its sub-objects. Connecting or disconnecting flips a flag and raises
' ConnectedChanged. Lookups by property name match known names case-insensitively and fall back to
' the base for the rest.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security

Namespace Sap2
    <SapObjectAttribute()> Public NotInheritable Class SapProtocolSettings
        Inherits SapObject


        ''' <summary>
        ''' Set once, in the constructor, from Guid.NewGuid, so each instance (a clone included)
        ''' gets its own value.
        ''' </summary>
        Private m_Guid As Guid
        ''' <summary>
        ''' One lock guards the scalar fields of this class; cm_Subscriptions is read without it.
        ''' </summary>
        Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
        Private m_UseShortIds As Boolean
        Private m_LeftOverInput As ParsingLeftover
        Private m_Username As String

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below attach as soon as the constructor
        ''' assigns the list.
        ''' </summary>
        Private WithEvents cm_Subscriptions As SapObjectList(Of SapMessage)

        Private m_UserSecurity As IUserSecurity

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO)>
        Public Overloads ReadOnly Property Guid As Guid
            Get
                Dim ReturnValue As Guid
                ' A timeout of -1 waits with no limit; ExitReadLock runs only after a successful
                ' enter, and if the enter fails the getter returns the Guid type's default.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ReturnValue = Me.m_Guid
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property LeftOverInput As ParsingLeftover
            Get
                ' Starts as Nothing, so a failed lock enter returns Nothing rather than a
                ' ParsingLeftover.
                Dim ReturnValue As ParsingLeftover = Nothing
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ReturnValue = Me.m_LeftOverInput
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW)>
        Public Property Username As String
            Get
                ' A failed lock enter returns String.Empty, while a stored Nothing is returned as
                ' Nothing.
                Dim ReturnValue As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ReturnValue = Me.m_Username
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
            Set(value As String)
                ' If the write lock cannot be entered, the assignment is skipped and the old value
                ' stays.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_Username = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Whether objects are named to this client by their short ids.
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public Property UseShortIds As Boolean
            Get
                Dim ReturnValue As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ReturnValue = Me.m_UseShortIds
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
            Set(value As Boolean)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_UseShortIds = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the list object itself, not a copy, so callers add to and remove from the live
        ''' subscriptions.
        ''' </summary>
        <SapSubObjectList()>
        Public ReadOnly Property Subscriptions As SapObjectList(Of SapMessage)
            Get
                Return Me.cm_Subscriptions
            End Get
        End Property

        ''' <summary>
        ''' Not one of the names matched in GetPropertyValueByName, so a lookup by name goes to the
        ''' base.
        ''' </summary>
        Public Property UserSecurity As IUserSecurity
            Get
                Dim ReturnValue As IUserSecurity = Nothing
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ReturnValue = Me.m_UserSecurity
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
            Set(value As IUserSecurity)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_UserSecurity = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Every constructor overload ends in the ParsingLeftover overload; this one gives an empty
        ''' subscription array, String.Empty as the username and a new ParsingLeftover.
        ''' </summary>
        Public Sub New()
            MyClass.New(New SapMessage() {})
        End Sub

        Public Sub New(ByVal ParamArray subscriptions() As SapMessage)
            MyClass.New(String.Empty, subscriptions)
        End Sub

        Public Sub New(ByVal username As String, ByVal ParamArray subscriptions() As SapMessage)
            MyClass.New(New ParsingLeftover(), username, subscriptions)
        End Sub

        Public Sub New(ByVal leftOverInput As ParsingLeftover, ByVal username As String, ByVal ParamArray subscriptions() As SapMessage)
            ' The fields are written under the write lock; the subscriptions are added only after
            ' the lock is released.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_UserSecurity = Nothing
                m_Guid = Guid.NewGuid()
                m_LeftOverInput = leftOverInput
                m_Username = username
                ' Assigning the WithEvents field here hooks the handlers, so the adds in the loop
                ' below reach them.
                cm_Subscriptions = New SapObjectList(Of SapMessage)()
                m_ThreadLocker.ExitWriteLock()
            End If

            ' The result of TryAdd is ignored, so an item that the list refuses is dropped with no
            ' notice.
            For Each item In subscriptions
                cm_Subscriptions.TryAdd(item)
            Next
        End Sub

        ''' <summary>
        ''' Settings with short ids on or off and, when securityName is not empty, the security of a
        ''' non-admin user by that name with the given paths.
        ''' </summary>
        Public Sub New(ByVal useShortIds As Boolean, ByVal username As String, ByVal securityName As String, ByVal securityPaths As String, ByVal ParamArray subscriptions() As SapMessage)
            ' Chains to the username overload, so LeftOverInput is a fresh ParsingLeftover;
            ' UseShortIds and UserSecurity are then set through their locked setters. For example,
            ' (True, "u", "ops", paths) gives short ids on and a UserSecurityBase named "ops",
            ' while a null or empty securityName leaves UserSecurity as Nothing, the value the
            ' constructor set.
            MyClass.New(username, subscriptions)
            Me.UseShortIds = useShortIds
            If Not String.IsNullOrEmpty(securityName) Then
                Me.UserSecurity = New UserSecurityBase(securityName, False, securityPaths)
            End If
        End Sub

        Public Function Clone() As SapProtocolSettings
            Return Clone(Me)
        End Function

        ''' <summary>
        ''' The clone gets a new Guid, a shallow copy of LeftOverInput, the same username and the
        ''' same SapMessage instances. The overload it calls takes no UseShortIds or UserSecurity,
        ''' so the clone has False and Nothing for these. target must not be Nothing.
        ''' </summary>
        Public Shared Function Clone(ByVal target As SapProtocolSettings) As SapProtocolSettings
            Dim ReturnValue As SapProtocolSettings
            ' Copies the live list into a List before the call, because the constructor takes a
            ' ParamArray.
            Dim _SubList As New List(Of SapMessage)
            For Each item In target.Subscriptions
                _SubList.Add(item)
            Next

            ReturnValue = New SapProtocolSettings(target.LeftOverInput.ShallowCopy(), target.Username, _SubList.ToArray())

            Return ReturnValue
        End Function

        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            Dim ReturnValue As Dictionary(Of String, System.Collections.IEnumerable)
            ' The base builds the dictionary, and this adds the Subscriptions entry to it;
            ' Dictionary.Add throws if the base has already used that key.
            ReturnValue = MyBase.GetSapSubObjectLists()

            ReturnValue.Add("Subscriptions", Me.Subscriptions)

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Sends the list's add event to the SapObject base handler, which also keeps change
        ''' notices from the subscriptions flowing up through this object.
        ''' </summary>
        Private Sub m_Subscriptions_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Subscriptions.SubObjectAdded
            Me._SubObjectAdded(sender, e, False)
        End Sub

        Private Sub m_Subscriptions_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Subscriptions.SubObjectRemoved
            Me._SubObjectRemoved(sender, e, False)
        End Sub

        ''' <summary>
        ''' Only Username can be set by name, with the name matched case-insensitively and the value
        ''' passed through CleanString first. The result holds the name as given when the value
        ''' changed; for example, "USERNAME" with a new name returns a list with the single entry
        ''' "USERNAME". Any other name, UseShortIds included, leaves every field as it was and
        ''' returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim ReturnValue As New List(Of String)
            Dim ValueChanged As Boolean = False
            Dim PreppedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Username", StringComparison.OrdinalIgnoreCase) Then
                ' VB string <> treats Nothing and "" as equal, so a stored Nothing against a value
                ' that cleans to "" counts as no change. The read and the write take the lock
                ' separately.
                If Me.Username <> PreppedValue Then
                    Me.Username = PreppedValue
                    ValueChanged = True
                End If
            End If

            If ValueChanged Then
                ReturnValue.Add(PropertyName)
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Guid is boxed and never Nothing, so that name never reaches the base; UseShortIds,
        ''' LeftOverInput and UserSecurity are not matched here and go to the base.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ReturnValue As Object = Nothing
            If String.Equals(propertyName, "Guid", StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.Guid
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.FriendlyName
            ElseIf String.Equals(propertyName, "Username", StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.Username
            ElseIf String.Equals(propertyName, "Subscriptions", StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.Subscriptions
            End If

            ' A matched property whose value is Nothing, such as a Username of Nothing, also falls
            ' through to the base lookup.
            If ReturnValue Is Nothing Then
                'Check the base
                ReturnValue = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return ReturnValue
        End Function


    End Class

    ''' <summary>
    ''' A mutable pair that ties an enumerable sub-object list to the SapSubObjectListAttribute
    ''' describing it.
    ''' </summary>
    Public Class SapSubObjectLocation
        Public Property List As System.Collections.IEnumerable
        Public Property Attribute As SapSubObjectListAttribute

        Public Sub New(ByVal list As System.Collections.IEnumerable, ByVal attribute As SapSubObjectListAttribute)
            Me.List = list
            Me.Attribute = attribute
        End Sub
    End Class


    <SapObjectAttribute()> Public Class FakeSapClient
        Inherits SapObject
        Implements ISapClient

        ''' <summary>
        ''' Stores the username and security on Settings, not on this client's own UserName
        ''' property, which keeps its separate value.
        ''' </summary>
        Public Sub SetAuthentication(ByVal authenticationValue As Boolean, ByVal username As String, ByVal security As IUserSecurity) Implements ISapClient.SetAuthentication
            Me.Settings.Username = username
            Me.Settings.UserSecurity = security
        End Sub

        Public Event StringRx As EventHandler(Of ReceivedStringEventArgs) Implements ISapClient.StringRx
        Public Event MessageRx As MessageReceivedEventHandler Implements ISapClient.MessageRx


        ''' <summary>
        ''' Completes at once through ConnectBlocking, so ConnectedChanged has fired before
        ''' StartConnect returns.
        ''' </summary>
        Public Sub StartConnect() Implements ISapClient.StartConnect
            MyClass.ConnectBlocking()
        End Sub

        Public Sub Submit_Bytes(ByVal dataToSend() As Byte) Implements ISapClient.Submit_Bytes

        End Sub

        Public Sub StartReceiving() Implements ISapClient.StartReceiving

        End Sub

        ''' <summary>
        ''' The state is not checked first, so two calls in a row raise ConnectedChanged twice with
        ''' True.
        ''' </summary>
        Public Sub ConnectBlocking() Implements ISapClient.ConnectBlocking
            Me.m_Connected = True
            MyClass.OnConnectedChanged(New ConnectedChangedEventArgs(Me, True))
        End Sub

        Public Sub DisconnectBlocking() Implements ISapClient.DisconnectBlocking
            Me.m_Connected = False
            MyClass.OnConnectedChanged(New ConnectedChangedEventArgs(Me, False))
        End Sub

        Public Sub EndConnect(asyncResult As IAsyncResult) Implements ISapClient.EndConnect

        End Sub

        ''' <summary>
        ''' The local and the remote endpoint are the same fixed URI.
        ''' </summary>
        Public Function GetLocalEndpointUri() As Uri Implements ISapClient.GetLocalEndpointUri
            Return New Uri("fake://")
        End Function

        Public Function GetRemoteEndpointUri() As Uri Implements ISapClient.GetRemoteEndpointUri
            Return New Uri("fake://")
        End Function

        Public Sub Submit_Login() Implements ISapClient.Submit_Login

        End Sub

        Public Sub Submit_String(stringToSend As String) Implements ISapClient.Submit_String

        End Sub

        Public Sub Submit_String_If_Send_Buffer_Empty(stringToSend As String) Implements ISapClient.Submit_String_If_Send_Buffer_Empty
            Submit_String(stringToSend)
        End Sub

        Public Sub Submit_Message(message As SapMessage) Implements ISapClient.Submit_Message

        End Sub

        ''' <summary>
        ''' Written by ConnectBlocking and DisconnectBlocking and read by Connected without
        ''' m_Threadlocker, unlike UserName and Password.
        ''' </summary>
        Private m_Connected As Boolean
        ''' <summary>
        ''' Is this ISapClient connected to the remote server?
        ''' </summary>
        Public ReadOnly Property Connected As Boolean Implements ISapClient.Connected
            Get
                Return m_Connected
            End Get
        End Property

        Public ReadOnly Property Connection As IConnection Implements ISapClient.Connection
            Get
                Return Nothing
            End Get
        End Property


        Public ReadOnly Property Direction As ConnectionDirection Implements ISapClient.Direction
            Get
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' WithEvents, so the SubObjectAdded and SubObjectRemoved handlers below attach when the
        ''' constructor assigns it.
        ''' </summary>
        Private WithEvents m_Settings As SapProtocolSettings
        <SapSubObjectAttribute()>
        Public ReadOnly Property Settings As SapProtocolSettings Implements ISapClient.Settings
            Get
                Return Me.m_Settings
            End Get
        End Property

        ''' <summary>
        ''' Authenticated is fixed at True, and Login_Required and Login_Submitted are fixed at
        ''' False, whatever SetAuthentication receives.
        ''' </summary>
        Public ReadOnly Property Authenticated As Boolean Implements ISapClient.Authenticated
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Login_Required As Boolean Implements ISapClient.Login_Required
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Login_Submitted As Boolean Implements ISapClient.Login_Submitted
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' A separate lock from the one inside SapProtocolSettings; it guards only UserName and
        ''' Password.
        ''' </summary>
        Private m_Threadlocker As New System.Threading.ReaderWriterLockSlim
        Private m_UserName As String
        Public Property UserName As String Implements ISapClient.UserName
            Get
                Dim ReturnValue As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    ReturnValue = m_UserName
                    m_Threadlocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
            Set(value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_UserName = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_Password As String
        Public Property Password As String Implements ISapClient.Password
            Get
                Dim ReturnValue As String = String.Empty
                If m_Threadlocker.TryEnterReadLock(-1) Then
                    ReturnValue = m_Password
                    m_Threadlocker.ExitReadLock()
                End If
                Return ReturnValue
            End Get
            Set(value As String)
                If m_Threadlocker.TryEnterWriteLock(-1) Then
                    m_Password = value
                    m_Threadlocker.ExitWriteLock()
                End If
            End Set
        End Property


        Private WithEvents m_OrderedMessageQueue As New SapOrderedMessageQueue

        ''' <summary>
        ''' Returns the same SapMessage instance built in the constructor on each call, so changes
        ''' made through it are seen by later callers.
        ''' </summary>
        Public ReadOnly Property LockedSystemItems As SapMessage Implements ISapClient.LockedSystemItems
            Get
                Return Me.m_LockedSystemItems
            End Get
        End Property
        Private m_LockedSystemItems As SapMessage


        Public Sub New()
            'Initialize some generic user with full access security
            m_Settings = New SapProtocolSettings()
            ' Overwrites the Nothing that the parameterless SapProtocolSettings constructor left
            ' in UserSecurity.
            m_Settings.UserSecurity = SapUsers.Security.UserSecurity.GetFullAccessSecurity("FullAccess_FakeSapClient")
            m_UserName = String.Empty
            m_Password = String.Empty
            m_LockedSystemItems = New SapMessage(SapMessage.Operations.Get, SapMessage.GetObjectSeparator)
        End Sub

        ''' <summary>
        ''' The getter always reports None, and the setter discards its value.
        ''' </summary>
        Public Property LoginState As LoginStates Implements ISapClient.LoginState
            Get
                Return LoginStates.None
            End Get
            Set(value As LoginStates)

            End Set
        End Property


        ''' <summary>
        ''' A fixed ASCII encoding.
        ''' </summary>
        Public ReadOnly Property Encoding As System.Text.Encoding Implements ISapClient.Encoding
            Get
                Return System.Text.Encoding.ASCII
            End Get
        End Property


        Public Event Connection_Disconnected As EventHandler Implements ISapClient.Connection_Disconnected
        Public Event Connection_Established As EventHandler Implements ISapClient.Connection_Established
        Public Event Connection_Lost As EventHandler Implements ISapClient.Connection_Lost
        Public Event Connection_Refused As EventHandler Implements ISapClient.Connection_Refused
        Public Event Connection_TimedOut As EventHandler Implements ISapClient.Connection_TimedOut
        Public Event ConnectedChanged As EventHandler(Of ConnectedChangedEventArgs) Implements ISapClient.ConnectedChanged
        Public Event LoginStateChanged As EventHandler(Of LoginStateChangedEventArgs) Implements ISapClient.LoginStateChanged

        ''' <summary>
        ''' The only place in this class that raises an event; ConnectBlocking and
        ''' DisconnectBlocking call it with the new state.
        ''' </summary>
        Protected Sub OnConnectedChanged(e As ConnectedChangedEventArgs)
            RaiseEvent ConnectedChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Settings comes first, ahead of the base sub-objects, whatever the two flags are, because
        ''' they are passed only to the base call.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim ReturnValue As New List(Of ISapObject)
            ReturnValue.Add(Me.Settings)
            ReturnValue.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Passes the settings' add event on, in the same way SapProtocolSettings passes on its
        ''' subscription events, so changes nested in Settings reach this object's listeners.
        ''' </summary>
        Private Sub m_Settings_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectAdded
            Me._SubObjectAdded(sender, e, False)
        End Sub
        Private Sub m_Settings_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectRemoved
            Me._SubObjectRemoved(sender, e, False)
        End Sub


        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim ReturnValue As New List(Of String)
            Dim ValueChanged As Boolean = False
            Dim PreppedValue As String = LwcpMessageProperty.CleanString(value)

            If ValueChanged Then
                ReturnValue.Add(PropertyName)
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Only "Settings" and the friendly name are matched here; every other name, including
        ''' Connected and UserName, goes to the base lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ReturnValue As Object = Nothing
            If String.Equals(propertyName, "Settings", StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.Settings
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = Me.FriendlyName
            End If

            If ReturnValue Is Nothing Then
                'Check the base
                ReturnValue = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return ReturnValue
        End Function
    End Class

End Namespace
