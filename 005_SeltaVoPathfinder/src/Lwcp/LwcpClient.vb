' Turns raw received text into LWCP messages and sends LWCP text out, on top of a string-based
' protocol client. Incoming chunks go through ParseString, which splits them into messages through
' a leftover object kept across calls. It logs each message when incoming logging is on and raises
' MessageRx for each one. Every send path ends in Submit_String, which logs and then hands the
' text to the base class. An inherited reader-writer lock guards the last-received timestamp and
' the login flag, and the timestamp is refreshed on connect and after each parse while
' UseResponseTimer is True.
Namespace Lwcp

    <Sap2.SapObject()>
    Public Class LwcpClient
        Inherits StringProtocolClient
        Implements ILwcpClient

        ''' <summary>
        ''' Shadows the inherited logger so entries from this class appear under its own full type
        ''' name.
        ''' </summary>
        Protected Shared Shadows sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpClient).FullName)


        ''' <summary>
        ''' Password starts empty, so Submit_Login sends an empty pwd value until Password is set.
        ''' </summary>
        Public Sub New(Optional connection As IConnection = Nothing)
            MyBase.New(connection)
            ' A timeout of -1 waits without limit, so the block normally runs and the leftover
            ' object exists before any parsing can start.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_LastLwcpReceived = DateTimeOffset.Now
                m_ParsingLeftover = New ParsingLeftover
                m_ThreadLocker.ExitWriteLock()
            End If
            Password = String.Empty
            ' The timestamp is only reset here when the supplied connection is already connected
            ' and the response timer applies.
            If connection IsNot Nothing AndAlso connection.Connected AndAlso UseResponseTimer Then
                LastLwcpReceived = DateTimeOffset.Now
            End If

        End Sub

        ''' <summary>
        ''' On connect the unresponsive timer starts fresh. On disconnect, buffered partial text is
        ''' dropped so it cannot be joined to data from a later session.
        ''' </summary>
        Private Sub LwcpClient_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles Me.ConnectedChanged
            If UseResponseTimer AndAlso Connected Then
                LastLwcpReceived = DateTimeOffset.Now
            End If

            If Not Connected Then
                LeftOver.Clear()
            End If
        End Sub

        Public Const MAX_UNRESPONSIVE_TIME As Integer = 250000

        Protected m_ParsingLeftover As ParsingLeftover
        ''' <summary>
        ''' ParseString reads the buffer only through this overridable property, so a subclass can
        ''' supply its own.
        ''' </summary>
        Protected Overridable ReadOnly Property LeftOver As ParsingLeftover
            Get
                Return m_ParsingLeftover
            End Get
        End Property

        ''' <summary>
        ''' Runs raw text through the normal parse path, including logging and MessageRx events,
        ''' without a live connection.
        ''' </summary>
        Public Sub ParseString_Test(data As String)
            ParseString(New ReceivedStringEventArgs(data))
        End Sub


        ''' <summary>
        ''' The default parse uses LwcpMessage as the concrete type. Subclasses can call the generic
        ''' overload with another message type.
        ''' </summary>
        Protected Overrides Sub ParseString(e As ReceivedStringEventArgs)
            ParseString(Of LwcpMessage)(e)
        End Sub
        Protected Overloads Sub ParseString(Of T As {ILwcpMessage, New})(e As ReceivedStringEventArgs)
            Dim loc_string As String = e.String
            ' The same LeftOver object is passed on every call, which ties this chunk to text kept
            ' from earlier chunks.
            Dim messages = LwcpMessageBase.ParseMultiple(Of T)(loc_string, LeftOver)
            If messages.Count > 0 Then
                For Each itm In messages
                    If IsIncomingMessageLoggingEnabled() Then
                        ' A logging failure is caught here, so the message is still raised through
                        ' OnMessageRx below.
                        Try
                            MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, GetMessageLoggingType(), MessageLogging.LogOptionTypes.Incoming, itm.ToMessageString(), GetRemoteEndpointUri().ToString)
                        Catch ex As Exception
                            If itm IsNot Nothing Then
                                sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" + itm.ToMessageString)
                            Else
                                sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:NoMessage")
                            End If
                        End Try
                    End If
                    OnMessageRx(New MessageReceivedEventArgs(Of T)(itm))
                Next
            End If
            ' The timestamp advances after every received chunk, even one that yields no complete
            ' message.
            If UseResponseTimer Then
                LastLwcpReceived = DateTimeOffset.Now
            End If
        End Sub
        Protected Sub _Submit_Login(Optional password As String = "")
            ' The password is placed verbatim between the quotes, and the line ends with CR LF.
            Dim loc_string As String = "LOGIN unit user=""user"",pwd=""" & password & """"
            loc_string += ControlChars.CrLf
            Submit_String(loc_string)
        End Sub
        Protected Overridable Function IsOutgoingMessageLoggingEnabled() As Boolean
            Dim val As Boolean = False
            ' Outgoing logging is on when the LWCP setting is Both or Outgoing. Incoming below
            ' follows the same pattern with Incoming.
            If MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwcp = MessageLogging.LogOptionTypes.Both OrElse MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwcp = MessageLogging.LogOptionTypes.Outgoing Then
                val = True
            End If
            Return val
        End Function
        Protected Overridable Function IsIncomingMessageLoggingEnabled() As Boolean
            Dim val As Boolean = False
            If MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwcp = MessageLogging.LogOptionTypes.Both OrElse MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwcp = MessageLogging.LogOptionTypes.Incoming Then
                val = True
            End If
            Return val
        End Function
        Protected Overridable Function GetMessageLoggingType() As MessageLogging.MessageLogType
            Return MessageLogging.MessageLogType.Lwcp
        End Function
        ''' <summary>
        ''' ToMessageString output is sent as is, with no CR LF appended, unlike the ILwcpMessage
        ''' overload.
        ''' </summary>
        Public Sub Submit_Message(message As LwcpMessage)
            Dim loc_string As String = message.ToMessageString()
            Submit_String(loc_string)
            ' Only the first 5 characters are traced when the text has 25 or more. For example, a
            ' 30-character command shows 5 characters, while a 20-character one appears whole.
            sm_Logger.Trace($"Enqueued command for transmission. {If(loc_string.Length >= 25, loc_string.Substring(0, 5), loc_string)}")
        End Sub
        ''' <summary>
        ''' Uses ToString and appends CR LF only when it is missing, so the line ends exactly once.
        ''' </summary>
        Public Sub Submit_Message(message As ILwcpMessage)
            Dim loc_string As String = message.ToString()
            If Not loc_string.EndsWith(ControlChars.CrLf) Then
                loc_string += ControlChars.CrLf
            End If
            Submit_String(loc_string)
            sm_Logger.Trace($"Enqueued command for transmission. {If(loc_string.Length >= 25, loc_string.Substring(0, 5), loc_string)}")

        End Sub
        ''' <summary>
        ''' Logging errors are swallowed so that sending still reaches the base class.
        ''' </summary>
        Public Overrides Sub Submit_String(stringToSend As String)
            If IsOutgoingMessageLoggingEnabled() Then
                Try
                    MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, GetMessageLoggingType(), MessageLogging.LogOptionTypes.Outgoing, stringToSend, GetRemoteEndpointUri().ToString)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" + stringToSend)
                End Try
            End If
            MyBase.Submit_String(stringToSend)
        End Sub
        ''' <summary>
        ''' The login text is queued first, then the flag is set under the write lock, and finally
        ''' LoginState becomes LoginSent.
        ''' </summary>
        Public Overrides Sub Submit_Login()
            _Submit_Login(Password)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Login_Submitted = True
                m_ThreadLocker.ExitWriteLock()
            End If
            LoginState = LoginStates.LoginSent
        End Sub
        ''' <summary>
        ''' Overriding this to False stops the timestamp updates in the constructor, on connect, and
        ''' after parsing.
        ''' </summary>
        Public Overridable ReadOnly Property UseResponseTimer As Boolean
            Get
                Return True
            End Get
        End Property
        Private m_LastLwcpReceived As DateTimeOffset
        Public Property LastLwcpReceived As DateTimeOffset
            Get
                ' If the read lock were not acquired, the getter would return
                ' DateTimeOffset.MinValue.
                Dim loc_val As DateTimeOffset = DateTimeOffset.MinValue
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    loc_val = m_LastLwcpReceived
                    m_ThreadLocker.ExitReadLock()
                End If
                Return loc_val
            End Get
            Set(value As DateTimeOffset)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_LastLwcpReceived = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Public Event MessageRx As MessageReceivedEventHandler Implements ILwcpClient.MessageRx
        ''' <summary>
        ''' Subclasses can override this to filter or change messages. RaiseMessageRx below raises
        ''' the event directly and bypasses any override.
        ''' </summary>
        Protected Overridable Overloads Sub OnMessageRx(e As IMessageReceivedEventArgs)
            RaiseEvent MessageRx(Me, e)
        End Sub
        Protected Overloads Sub RaiseMessageRx(e As IMessageReceivedEventArgs)
            RaiseEvent MessageRx(Me, e)
        End Sub

        Public Overrides Function GetSapObjectName() As String
            ' Uses the runtime type, so each subclass reports its own name.
            Return Me.[GetType]().Name
        End Function

        ''' <summary>
        ''' Adds nothing of its own. It copies the base sub-objects into a new list.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As System.Collections.Generic.List(Of Sap2.ISapObject)
            Dim loc_retval_sap As New List(Of Sap2.ISapObject)
            loc_retval_sap.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return loc_retval_sap
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim loc_retval_bool As Boolean = False
            Dim loc_FormmatedValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ReceiveBuffer", StringComparison.OrdinalIgnoreCase) Then

            End If
            Dim loc_retval_forNonSetProperties As New List(Of String)
            If loc_retval_bool = True Then
                loc_retval_forNonSetProperties.Add(PropertyName)
            End If
            Return loc_retval_forNonSetProperties
        End Function

        ''' <summary>
        ''' Known names are checked first. The base lookup runs whenever the result is Nothing, so a
        ''' matched Connection that is Nothing also falls through to the base.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim loc_retval As Object = Nothing
            If String.Equals(propertyName, "RemoteEndpointUri", StringComparison.OrdinalIgnoreCase) Then
                loc_retval = RemoteEndpointUri
            ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) Then
                loc_retval = Connected
            ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) Then
                loc_retval = Direction
            ElseIf String.Equals(propertyName, "Connection", StringComparison.OrdinalIgnoreCase) Then
                loc_retval = Connection
            ElseIf String.Equals(propertyName, "Login_Submitted", StringComparison.OrdinalIgnoreCase) Then
                loc_retval = Login_Submitted
            ElseIf String.Equals(propertyName, ByteProtocolClient.sm_LoginState, StringComparison.OrdinalIgnoreCase) Then
                loc_retval = LoginState
            End If
            If loc_retval Is Nothing Then
                loc_retval = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return loc_retval
        End Function

        Public Overrides ReadOnly Property Login_Required As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The identifier follows the remote endpoint, so it changes when the endpoint changes.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return Me.RemoteEndpointUri.ToString
            End Get
        End Property

    End Class

End Namespace
