Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Net
Imports System.Net
Imports SeltaVo.Pathfinder.Sap2.Operations
Imports SeltaVo.Pathfinder.Sap2.Exceptions
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security

Namespace Sap2
''' <summary>
''' Turns text from a connection (TCP when built from an address) into SapMessage objects and sends
''' SapMessage objects back out as strings. Incoming messages are not raised straight away:
''' OnMessageRx puts them into m_OrderedMessageQueue, and its ProcessMessage handler raises them to
''' listeners in queue order. Login state is kept in m_Authenticated. It is read and written under
''' the inherited m_ThreadLocker read/write lock, and if the flag is not set, a connection from a
''' local or configured address counts as authenticated. Which directions are logged comes from the
''' master SapV2External logging option.
''' </summary>
<SapObjectAttribute()> _
Public Class SapClient
    Inherits LwcpClient
    Implements ISapClient

#Region "Member Variables"

#Region "Object Variables"
    ''' <summary>
    ''' Declared WithEvents so the SubObjectAdded and SubObjectRemoved handlers below receive its
    ''' events. It also holds parse leftovers, the username and the user security.
    ''' </summary>
    Protected WithEvents m_Settings As SapProtocolSettings
    ' This logger is a static object.
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapClient).FullName)
#End Region

#Region "Nullable Values"
    ''' <summary>
    ''' Read only under the read lock and written only under the write lock, in Authenticated and
    ''' SetAuthentication.
    ''' </summary>
    Private m_Authenticated As Boolean
#End Region

    ''' <summary>
    ''' Every accepted incoming message passes through this queue before listeners see it. This
    ''' keeps the order in which they are raised.
    ''' </summary>
    Private WithEvents m_OrderedMessageQueue As SapOrderedMessageQueue
    ''' <summary>
    ''' Built once in the constructor as a Get message whose path is the object separator alone.
    ''' </summary>
    Private m_LockedSystemItems As SapMessage
#End Region

#Region "Object Properties"
    Public ReadOnly Property LockedSystemItems As SapMessage Implements ISapClient.LockedSystemItems
        Get
            Return m_LockedSystemItems
        End Get
    End Property

    <SapSubObjectAttribute()> _
    Public ReadOnly Property Settings As SapProtocolSettings Implements ISapClient.Settings
        Get
            Return m_Settings
        End Get
    End Property

    ''' <summary>
    ''' Partial input left over from one parse is stored on the settings object, so the next parse
    ''' can pick it up.
    ''' </summary>
    Protected Overrides ReadOnly Property LeftOver As ParsingLeftover
        Get
            Return m_Settings.LeftOverInput
        End Get
    End Property

    Public ReadOnly Property Authenticated As Boolean Implements ISapClient.Authenticated
        Get
            Dim booReturn As Boolean
            ' A timeout of -1 waits as long as needed for the lock. The flag is copied out so the
            ' lock can be released at once.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                booReturn = m_Authenticated
                m_ThreadLocker.ExitReadLock()
            End If
            ' If the flag is not set, the local-address check is used instead. When it passes, the
            ' flag is set under the write lock so later reads skip the check. The read lock is
            ' released before the write lock is taken.
            If Not booReturn Then
                booReturn = CheckLocalHost()
                If booReturn AndAlso m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Authenticated = True
                    m_ThreadLocker.ExitWriteLock()
                End If
            End If
            Return booReturn
        End Get
    End Property

    ''' <summary>
    ''' This client does not use the response timer.
    ''' </summary>
    Public Overrides ReadOnly Property UseResponseTimer As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Object Functions"

    ''' <summary>
    ''' Only MessageReceivedEventArgs(Of SapMessage) is queued; any other argument type is dropped
    ''' without notice. Nothing is raised here, because raising happens when the queue fires
    ''' ProcessMessage.
    ''' </summary>
    Protected Overrides Sub OnMessageRx(ByVal e As IMessageReceivedEventArgs)
        Dim messageArgs = TryCast(e, MessageReceivedEventArgs(Of SapMessage))
        If messageArgs IsNot Nothing Then
            m_OrderedMessageQueue.Add(New SapOrderedMessageQueueMessage(messageArgs))
        End If
    End Sub

#Region "Constructors / Destructors"
    ''' <summary>
    ''' Has no connection and uses fresh default settings.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, New SapProtocolSettings())
    End Sub

    ''' <summary>
    ''' m_ThreadLocker is used right after MyBase.New, so the base constructor must have created it.
    ''' The fields are set inside the write lock so no reader sees a half-built client.
    ''' </summary>
    Public Sub New(ByVal connection As IConnection, Optional ByVal settings As SapProtocolSettings = Nothing)
        MyBase.New(connection)

        'Setup with a write Lock . Check for null before setting back
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_OrderedMessageQueue = New SapOrderedMessageQueue()

            If settings Is Nothing Then
                m_Settings = New SapProtocolSettings()
            Else
                m_Settings = settings
            End If

            ' The message has the Get operation, the object separator as its path, and Nothing for
            ' the other two arguments.
            m_LockedSystemItems = New SapMessage(SapMessage.Operations.Get, CStr(SapMessage.GetObjectSeparator()), Nothing, Nothing)

            m_ThreadLocker.ExitWriteLock()
        End If


    End Sub

    ''' <summary>
    ''' Wraps the remote address and port in a TcpClient, passing Nothing and 0 for the first two
    ''' arguments. If no port is given, it uses DEFAULT_SAP_PORT.
    ''' </summary>
    Public Sub New(ByVal remoteIpAddress As IPAddress, Optional ByVal remotePort As Int32 = File.MasterSettings.DEFAULT_SAP_PORT, Optional ByVal settings As SapProtocolSettings = Nothing)
        Me.New(New Net.Tcp.TcpClient(Nothing, 0, remoteIpAddress, remotePort), settings)
    End Sub
#End Region

    ''' <summary>
    ''' Passes settings sub-object events on to the shared handler, with False as the flag.
    ''' </summary>
    Private Sub m_Settings_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectAdded
        _SubObjectAdded(sender, e, False)
    End Sub

    Private Sub m_Settings_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles m_Settings.SubObjectRemoved
        _SubObjectRemoved(sender, e, False)
    End Sub

    ''' <summary>
    ''' Called by the queue in order. It hands the original event arguments to the base raise path.
    ''' </summary>
    Private Sub m_OrderedMessageQueue_ProcessMessage(ByVal sender As Object, ByVal e As OrderedMessageQueueProcessMessageEventArgs(Of SapOrderedMessageQueueMessage)) Handles m_OrderedMessageQueue.ProcessMessage
        'Get the message Args from the SapSequencedQueueMessage and raise it so that everyone can enjoy receiving messages in the correct order
        RaiseMessageRx(e.MessageToProcess.MessageEventArgs)
    End Sub

    Private Function CheckLocalHost() As Boolean
        Dim returnValue As Boolean = False
        Dim tcpPartner = TryCast(Connection, Net.Tcp.TcpClient)
        Dim strIp As String
        Dim objAddress As IPAddress
        Dim arrayiPaddresses() As IPAddress

        If Not tcpPartner Is Nothing Then
            strIp = tcpPartner.GetRemoteEndpointUri.Host
            ' The test is negated: the localhost match is handled by the Else branch further down.
            If Not String.Equals(strIp, "localhost", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(strIp, "0.0.0.0", StringComparison.OrdinalIgnoreCase) Then
                    returnValue = True
                ElseIf String.Equals(strIp, "127.0.0.1", StringComparison.OrdinalIgnoreCase) Then
                    returnValue = True
                ElseIf String.Equals(strIp, File.MasterSettings.OfficeIp, StringComparison.OrdinalIgnoreCase) Then
                    returnValue = True
                ElseIf String.Equals(strIp, File.MasterSettings.AxiaIP, StringComparison.OrdinalIgnoreCase) Then
                    returnValue = True
                Else
                    ' On Linux only the fixed list above is checked. The address comparison uses
                    ' ordinal, case-sensitive matching of the text form of each address.
                    If Not File.MasterSettings.sm_EnvironmentIsLinux Then
                        arrayiPaddresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
                        For Each objAddress In arrayiPaddresses
                            If String.Equals(objAddress.ToString, strIp) Then
                                returnValue = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                returnValue = True
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Parses received text as SapMessage through the generic parser.
    ''' </summary>
    Protected Overrides Sub ParseString(ByVal e As ReceivedStringEventArgs)
        ParseString(Of SapMessage)(e)
    End Sub

    ''' <summary>
    ''' Outgoing messages are logged when the option is Both or Outgoing. For example, Incoming
    ''' gives False here.
    ''' </summary>
    Protected Overrides Function IsOutgoingMessageLoggingEnabled() As Boolean
        Dim booReturn = False
        If (MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2External = MessageLogging.LogOptionTypes.Both OrElse _
            MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2External = MessageLogging.LogOptionTypes.Outgoing) Then
            booReturn = True
        End If
        Return booReturn
    End Function


    ''' <summary>
    ''' Incoming messages are logged when the option is Both or Incoming. For example, Outgoing
    ''' gives False here.
    ''' </summary>
    Protected Overrides Function IsIncomingMessageLoggingEnabled() As Boolean
        Dim booReturn = False
        If (MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2External = MessageLogging.LogOptionTypes.Both OrElse MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2External = MessageLogging.LogOptionTypes.Incoming) Then
            booReturn = True
        End If
        Return booReturn
    End Function

    'Depending on the protocol this should get the message logging type

    Protected Overrides Function GetMessageLoggingType() As MessageLogging.MessageLogType
        Return MessageLogging.MessageLogType.SapV2External
    End Function

    ''' <summary>
    ''' A Nothing message is logged at Debug level and dropped, not thrown. This differs from
    ''' FakeMessageRx.
    ''' </summary>
    Public Sub Submit_Message(ByVal message As SapMessage) Implements ISapClient.Submit_Message
        Dim str As String
        If message Is Nothing Then
            sm_Logger.Log(NLog.LogLevel.Debug, "SapCLient tried to send blank message")
        Else
            str = message.ToMessageString()
            Submit_String(str)
        End If
    End Sub

    'Fakes an incoming message
    Public Sub FakeMessageRx(ByVal message As SapMessage)
        ' The injected message goes through OnMessageRx, so it is queued and ordered just like a
        ' real message.
        If message Is Nothing Then
            Throw New ArgumentNullException("message cannot be Nothing")
        End If
        OnMessageRx(New MessageReceivedEventArgs(Of SapMessage)(message))
    End Sub

    Public Sub FakeStringRx(ByVal rxString As String)
        ' The text goes through the same parser as real input, so leftovers and parsing behave as
        ' if it had arrived on the connection.
        If StringExtensions.IsNullOrEmpty(rxString) Then
            Throw New ArgumentNullException("rxString cannot be Null or Empty")
        End If

        ParseString(Of SapMessage)(New ReceivedStringEventArgs(rxString))
    End Sub

    ''' <summary>
    ''' The flag, username and security are changed together under one write lock, so Authenticated
    ''' never sees them half updated. Setting False does not stop Authenticated from returning True
    ''' for a local connection, because the getter falls back to CheckLocalHost.
    ''' </summary>
    Public Sub SetAuthentication(ByVal authenticationValue As Boolean, ByVal username As String, ByVal security As IUserSecurity) Implements ISapClient.SetAuthentication
        'Use the write lock because not only to we need to change the value . But we cannot also be using it in the other function
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Authenticated = authenticationValue
            m_Settings.Username = username
            m_Settings.UserSecurity = security
            m_ThreadLocker.ExitWriteLock()
        End If

    End Sub

    ''' <summary>
    ''' ReceiveBuffer is treated as read-only and ignored. The returned list is meant to carry the
    ''' names that were handled. No branch here sets booHandled, so it comes back empty.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal [PropertyName] As String, ByVal value As String) As List(Of String)
        Dim booHandled As Boolean = False
        Dim strValue As String
        Dim objReturn As List(Of String)

        strValue = LwcpMessageProperty.CleanString(value)
        If String.Equals([PropertyName], "ReceiveBuffer", StringComparison.OrdinalIgnoreCase) Then
            ' Do nothing as read only value
        End If

        objReturn = New List(Of String)
        If booHandled Then
            objReturn.Add([PropertyName])
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' Names are matched ignoring case; for example, "connected" returns Me.Connected. An unknown
    ''' name goes to the base class. So does a known name whose value is Nothing, such as Connection
    ''' when no connection exists.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
        Dim objReturn As Object = Nothing
        If String.Equals(propertyName, "Settings", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Settings
        ElseIf String.Equals(propertyName, "Login_Required", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Login_Required
        ElseIf String.Equals(propertyName, "Encoding", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Me.Encoding
        ElseIf String.Equals(propertyName, "RemoteEndpointUri", StringComparison.OrdinalIgnoreCase) Then
            objReturn = RemoteEndpointUri
        ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Me.Connected
        ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Direction
        ElseIf String.Equals(propertyName, "Connection", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Connection
        ElseIf String.Equals(propertyName, "Login_Submitted", StringComparison.OrdinalIgnoreCase) Then
            objReturn = Login_Submitted
        ElseIf String.Equals(propertyName, ByteProtocolClient.sm_LoginState, StringComparison.OrdinalIgnoreCase) Then
            objReturn = LoginState
        End If
        If objReturn Is Nothing Then
            objReturn = MyBase.GetPropertyValueByName(propertyName)
        End If
        Return objReturn
    End Function

#End Region

End Class
End Namespace
