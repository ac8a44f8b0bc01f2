' Provides an in-process ISapClient that exchanges SapMessage objects through events instead of a
' network link, and serves as the base that a concrete client extends by supplying Submit_Message.
' Its Connection is an InternalConnection, whose fixed fake endpoint URIs also give the client its
' Id and SapId. Received messages enter through OnMessageRx, either directly or through
' m_OrderedMessageQueue, whose ProcessMessage handler calls back into OnMessageRx; that method
' optionally logs the message and then raises MessageRx. Login and authentication members return
' fixed values, and ConnectBlocking and DisconnectBlocking raise events without changing the
' connection's own Connected flag.
Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2


Namespace Internal

    <SapObjectAttribute>
    Public MustInherit Class InternalClientBase
        Inherits SapObject
        Implements ISapClient


#Region "Thread Locking"

        ''' <summary>
        ''' Guards the queue flag and the credential fields; the field initializer creates it, so it
        ''' already exists when the constructor body takes the write lock.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim = New ReaderWriterLockSlim()

#End Region 'Thread Locking


#Region "Private Member Variables"

        ''' <summary>
        ''' Declared WithEvents so that SubObjectAdded and SubObjectRemoved raised by the settings
        ''' reach the forwarding handlers below once the constructor assigns it.
        ''' </summary>
        Private WithEvents m_Settings As SapProtocolSettings

        Private m_Connection As InternalConnection

        ''' <summary>
        ''' Messages added here come back through the ProcessMessage handler below, which routes
        ''' them into OnMessageRx; the field is Protected so subclasses can enqueue directly.
        ''' </summary>
        Protected WithEvents m_OrderedMessageQueue As SapOrderedMessageQueue

        ''' <summary>
        ''' Protected so subclasses can test it directly; the UseMessageQueue property reads and
        ''' writes the same value under m_ThreadLocker.
        ''' </summary>
        Protected m_UseMessageQueue As Boolean

        Private m_Username As String

        Private m_Password As String

        ''' <summary>
        ''' Built once in the constructor as a Get message on the object separator and returned as
        ''' is by LockedSystemItems.
        ''' </summary>
        Private m_LockedSystemItems As SapMessage

        ''' <summary>
        ''' Shared by every instance and every subclass; the shared constructor creates it under the
        ''' InternalClientBase type name.
        ''' </summary>
        Protected Shared sm_Logger As NLog.Logger

#End Region 'Private Member Variables


#Region "Properties"

        Public ReadOnly Property LockedSystemItems As SapMessage Implements ISapClient.LockedSystemItems
            Get
                Return m_LockedSystemItems
            End Get
        End Property

        Public Property UseMessageQueue As Boolean
            Get
                Dim returnBool As Boolean = False

                ' A timeout of -1 waits without limit, so the lock is normally taken; if it is
                ' not, the getter returns False instead of the stored value.
                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    returnBool = m_UseMessageQueue
                    m_ThreadLocker.ExitReadLock()
                End If

                Return returnBool
            End Get
            Set(value As Boolean)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    m_UseMessageQueue = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property UserName As String Implements ISapClient.UserName
            Get
                Dim returnString As String = String.Empty

                ' Uses the same locking pattern as UseMessageQueue; if the lock is not taken, the
                ' getter returns String.Empty instead of the stored name.
                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    returnString = m_Username
                    m_ThreadLocker.ExitReadLock()
                End If

                Return returnString
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    m_Username = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Property Password As String Implements ISapClient.Password
            Get
                Dim returnString As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    returnString = m_Password
                    m_ThreadLocker.ExitReadLock()
                End If

                Return returnString
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    m_Password = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property


        <SapSubObjectAttribute>
        Public ReadOnly Property Settings As SapProtocolSettings Implements ISapClient.Settings
            Get
                Return m_Settings
            End Get
        End Property

#Region "Read/Write Properties - Current State"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL, False, False, "", False, "", "")>
        Public Overridable ReadOnly Property Connected As Boolean Implements ISapClient.Connected
            Get
                ' Reflects InternalConnection.Connected, which a new connection sets to True;
                ' ConnectBlocking and DisconnectBlocking on this class raise events but leave that
                ' flag unchanged.
                Return m_Connection.Connected
            End Get
        End Property

#End Region 'Read/Write Properties - Current State

#Region "Read Only Properties - Current State"

        <SapObjectIdAttribute>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public ReadOnly Property Id As String
            Get
                Return Me.GetRemoteEndpointUri.ToString
            End Get
        End Property

        ''' <summary>
        ''' Fixed answers: the client always reports itself authenticated and never requires or
        ''' submits a login, and LoginState below ignores writes and always reads None.
        ''' </summary>
        Public ReadOnly Property Authenticated As Boolean Implements ISapClient.Authenticated
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Connection As IConnection Implements ISapClient.Connection
            Get
                Return m_Connection
            End Get
        End Property

        ''' <summary>
        ''' Outbound for the connection the constructor creates, because that connection comes from
        ''' InternalConnection's parameterless constructor.
        ''' </summary>
        Public Overridable ReadOnly Property Direction As ConnectionDirection Implements ISapClient.Direction
            Get
                Return m_Connection.Direction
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

        Public Property LoginState As LoginStates Implements ISapClient.LoginState
            Get
                Return LoginStates.None
            End Get
            Set(value As LoginStates)

            End Set
        End Property

        ''' <summary>
        ''' Every instance reports ASCII; no setting changes it.
        ''' </summary>
        Public ReadOnly Property Encoding As System.Text.Encoding Implements ISapClient.Encoding
            Get
                Return System.Text.Encoding.ASCII
            End Get
        End Property

        ''' <summary>
        ''' Ties the SapObject identity to Id, and therefore to the remote endpoint URI.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return Me.Id
            End Get
        End Property

#End Region 'Read Only Properties - Current State 

#End Region 'Properties


        Public MustOverride Sub Submit_Message(ByVal message As SapMessage) Implements ISapClient.Submit_Message


#Region "Events"

        ''' <summary>
        ''' Occurs when [string rx].
        ''' </summary>
        Public Event StringRx As EventHandler(Of ReceivedStringEventArgs) Implements ISapClient.StringRx

        ''' <summary>
        ''' Occurs when [message rx].
        ''' </summary>
        Public Event MessageRx As MessageReceivedEventHandler Implements ISapClient.MessageRx

        ''' <summary>
        ''' Occurs when [connection disconnected].
        ''' </summary>
        Public Event Connection_Disconnected As EventHandler Implements ISapClient.Connection_Disconnected

        ''' <summary>
        ''' Occurs when [connection established].
        ''' </summary>
        Public Event Connection_Established As EventHandler Implements ISapClient.Connection_Established

        ''' <summary>
        ''' Occurs when [connection lost].
        ''' </summary>
        Public Event Connection_Lost As EventHandler Implements ISapClient.Connection_Lost

        ''' <summary>
        ''' Occurs when [connection refused].
        ''' </summary>
        Public Event Connection_Refused As EventHandler Implements ISapClient.Connection_Refused

        ''' <summary>
        ''' Occurs when [connection timed out].
        ''' </summary>
        Public Event Connection_TimedOut As EventHandler Implements ISapClient.Connection_TimedOut

        ''' <summary>
        ''' Occurs when [connected changed].
        ''' </summary>
        Public Event ConnectedChanged As EventHandler(Of ConnectedChangedEventArgs) Implements ISapClient.ConnectedChanged

        ''' <summary>
        ''' Occurs when [login state changed].
        ''' </summary>
        Public Event LoginStateChanged As EventHandler(Of LoginStateChangedEventArgs) Implements ISapClient.LoginStateChanged

#End Region 'Events

#Region "Event Handlers"

        ''' <summary>
        ''' Treats this client as the originator of the message.
        ''' </summary>
        Public Sub OnMessageRx(ByVal e As IMessageReceivedEventArgs)
            Me.OnMessageRx(Me, e)
        End Sub

        Public Sub OnMessageRx(ByVal originatingClient As ISapClient, ByVal e As IMessageReceivedEventArgs)
            ' Logs only when the SapV2Internal option is Incoming or Both; a failure while logging
            ' is caught and written to NLog, so the event below is still raised.
            If MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = MessageLogging.LogOptionTypes.Both OrElse MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = MessageLogging.LogOptionTypes.Incoming Then
                Try
                    MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, MessageLogging.MessageLogType.SapV2Internal, MessageLogging.LogOptionTypes.Incoming, e.Message.ToMessageString, Me.GetRemoteEndpointUri.ToString)
                Catch ex As Exception
                    ' Guards against e or its Message being Nothing, either of which would also
                    ' have made the logging call above throw.
                    If e IsNot Nothing AndAlso e.Message IsNot Nothing Then
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & e.Message.ToMessageString())
                    Else
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:NoMessage")
                    End If
                End Try
            End If


            ' Passing the originator through lets a message forwarded from another client keep
            ' that client as sender; Nothing falls back to this instance.
            If originatingClient Is Nothing Then
                RaiseEvent MessageRx(Me, e)
            Else
                RaiseEvent MessageRx(originatingClient, e)
            End If

        End Sub

        Protected Sub OnConnectedChanged(ByVal e As ConnectedChangedEventArgs)
            RaiseEvent ConnectedChanged(Me, e)
        End Sub


        Protected Sub OnConnection_Disconnected()
            RaiseEvent Connection_Disconnected(Me, New EventArgs)
        End Sub
        Protected Sub OnConnection_Established()
            RaiseEvent Connection_Established(Me, New EventArgs)
        End Sub

#End Region 'Event Handlers


#Region "Sub New(s), etc"


        ''' <summary>
        ''' Runs once, before any instance is created, so every subclass shares this single logger.
        ''' </summary>
        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(InternalClientBase).FullName)
        End Sub

        Public Sub New()

            ' Sets every default under the same write lock that the property accessors use.
            If m_ThreadLocker.TryEnterWriteLock(-1) = True Then

                m_Username = String.Empty
                m_Password = String.Empty

                m_UseMessageQueue = False

                ' Assigning the WithEvents fields attaches the Handles methods of this class; the
                ' queue starts unused because m_UseMessageQueue was just set to False.
                m_OrderedMessageQueue = New SapOrderedMessageQueue

                m_Connection = New InternalConnection

                m_Settings = New SapProtocolSettings
                ' A new client's settings carry full-access security until SetAuthentication
                ' replaces it.
                m_Settings.UserSecurity = SapUsers.Security.UserSecurity.GetFullAccessSecurity("FullAccess_InternalClientBase")

                m_LockedSystemItems = New SapMessage(SapMessage.Operations.Get, SapMessage.GetObjectSeparator, Nothing, Nothing)

                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#End Region 'Sub New(s), etc

#Region "Methods"

#Region "Event Handlers - Settings"

        ''' <summary>
        ''' Forwards sub-object additions and removals raised by the settings to the inherited
        ''' _SubObjectAdded and _SubObjectRemoved, keeping the original sender and arguments.
        ''' </summary>
        Private Sub m_Settings_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectAdded
            Me._SubObjectAdded(sender, e)
        End Sub

        Private Sub m_Settings_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectRemoved
            Me._SubObjectRemoved(sender, e)
        End Sub


#End Region 'Event Handlers - Settings

#Region "Event Handlers"


        ''' <summary>
        ''' Handles the ProcessMessage event of the m_OrderedMessageQueue control.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">The <see cref="OrderedMessageQueueProcessMessageEventArgs{SapOrderedMessageQueueMessage}"/> instance containing the event data.</param>
        Private Sub m_OrderedMessageQueue_ProcessMessage(sender As Object, e As OrderedMessageQueueProcessMessageEventArgs(Of SapOrderedMessageQueueMessage)) Handles m_OrderedMessageQueue.ProcessMessage

            ' A queued message that names its originating client keeps that client as sender;
            ' otherwise the message is reported as coming from this client.
            If e.MessageToProcess.OptionalClient IsNot Nothing Then
                Me.OnMessageRx(e.MessageToProcess.OptionalClient, e.MessageToProcess.MessageEventArgs)
            Else
                Me.OnMessageRx(e.MessageToProcess.MessageEventArgs)
            End If

        End Sub

#End Region 'Event Handlers

#Region "Interface Methods"

        Public Sub Submit_Bytes(dataToSend() As Byte) Implements ISapClient.Submit_Bytes

        End Sub

        ''' <summary>
        ''' Connecting has no asynchronous step, so starting a connect runs the blocking path, and
        ''' an override of ConnectBlocking applies here as well.
        ''' </summary>
        Public Sub StartConnect() Implements ISapClient.StartConnect
            Me.ConnectBlocking()
        End Sub

        Public Sub StartReceiving() Implements ISapClient.StartReceiving

        End Sub

        ''' <summary>
        ''' Connecting is synchronous here, so there is nothing to finish.
        ''' </summary>
        Public Sub EndConnect(asyncResult As IAsyncResult) Implements ISapClient.EndConnect
        End Sub

#End Region 'Interface Methods

        ''' <summary>
        ''' Raises ConnectedChanged with True before Connection_Established; handlers receive both
        ''' events even though m_Connection.Connected is not touched.
        ''' </summary>
        Public Overridable Sub ConnectBlocking() Implements ISapClient.ConnectBlocking
            OnConnectedChanged(New ConnectedChangedEventArgs(Me, True))
            Me.OnConnection_Established()
        End Sub

        ''' <summary>
        ''' Mirrors ConnectBlocking, raising ConnectedChanged with False and then
        ''' Connection_Disconnected; unlike ConnectBlocking, it is not Overridable.
        ''' </summary>
        Public Sub DisconnectBlocking() Implements ISapClient.DisconnectBlocking
            OnConnectedChanged(New ConnectedChangedEventArgs(Me, False))
            Me.OnConnection_Disconnected()
        End Sub

        Public Overridable Function GetLocalEndpointUri() As Uri Implements ISapClient.GetLocalEndpointUri
            Return Me.Connection.GetLocalEndpointUri()
        End Function
        ''' <summary>
        ''' Both endpoint methods read from the InternalConnection, whose URIs are fixed at
        ''' construction; Id depends on the remote one.
        ''' </summary>
        Public Overridable Function GetRemoteEndpointUri() As Uri Implements ISapClient.GetRemoteEndpointUri
            Return Me.Connection.GetRemoteEndpointUri()
        End Function

        Public Sub Submit_Login() Implements ISapClient.Submit_Login
        End Sub

        Public Sub Submit_String(ByVal stringToSend As String) Implements ISapClient.Submit_String

        End Sub
        ''' <summary>
        ''' The send buffer is never checked here, which matches InternalConnection.SendBufferEmpty
        ''' always being True, so every call goes on to Submit_String.
        ''' </summary>
        Public Sub Submit_String_If_Send_Buffer_Empty(ByVal stringToSend As String) Implements ISapClient.Submit_String_If_Send_Buffer_Empty
            Me.Submit_String(stringToSend)
        End Sub

        ''' <summary>
        ''' Settings is listed first, ahead of everything the base class reports;
        ''' includeSubObjectLists and includeMounts are only passed on to the base call.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As System.Collections.Generic.List(Of ISapObject)
            Dim returnedObjects As New List(Of ISapObject)

            returnedObjects.Add(Me.Settings)

            returnedObjects.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))

            Return returnedObjects
        End Function

        ''' <summary>
        ''' authenticationValue is not stored; only the settings' Username and UserSecurity change,
        ''' and the UserName property keeps its own separate field.
        ''' </summary>
        Public Sub SetAuthentication(ByVal authenticationValue As Boolean, ByVal username As String, ByVal security As SapUsers.Security.IUserSecurity) Implements ISapClient.SetAuthentication
            m_Settings.Username = username
            m_Settings.UserSecurity = security
        End Sub

        ''' <summary>
        ''' The value is cleaned with LwcpMessageProperty.CleanString before any name is matched,
        ''' and names are compared ignoring case.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)

            Dim newProperty As Boolean = False

            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "ReceiveBuffer", StringComparison.OrdinalIgnoreCase) = True Then

            End If


            Dim returnedStrings As New List(Of String)

            ' The returned list contains PropertyName only when a branch above has set newProperty
            ' to True.
            If newProperty = True Then
                returnedStrings.Add(PropertyName)
            End If

            Return returnedStrings
        End Function

        ''' <summary>
        ''' Names are matched ignoring case against the properties exposed here; FriendlyName is
        ''' matched through the shared SapObject name constant rather than a literal.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnObject As Object = Nothing

            If String.Equals(propertyName, "Settings", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Settings
            ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Connected
            ElseIf String.Equals(propertyName, "Id", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Id
            ElseIf String.Equals(propertyName, "Connection", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Connection
            ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Direction
            ElseIf String.Equals(propertyName, "Login_Required", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Login_Required
            ElseIf String.Equals(propertyName, "Login_Submitted", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Login_Submitted
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.FriendlyName
            ElseIf String.Equals(propertyName, "Encoding", StringComparison.OrdinalIgnoreCase) = True Then
                returnObject = Me.Encoding
            End If

            ' Unmatched names fall through to the base lookup; matched Boolean properties box to a
            ' value that is never Nothing, so they never reach it.
            If returnObject Is Nothing Then
                returnObject = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return returnObject
        End Function

#End Region

    End Class

End Namespace 'SeltaVo.Pathfinder.Internal
