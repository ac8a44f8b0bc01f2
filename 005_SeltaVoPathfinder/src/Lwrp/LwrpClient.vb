' A client for a line-based text protocol that queues outgoing commands and sends them one at a
' time, and splits incoming text into lines that are logged and raised as events. Commands enter
' through Submit_Command, either directly or through the Request_ helpers, or they collect in a
' batch buffer that Auto_Batch or Submit_BeginBatch starts and Submit_FinishBatch sends as one
' entry. _TransmitNow drains the normal queue before the low one; when MaxConsecutive is above
' zero it counts sends made close together and turns on a delay timer that pauses sending once the
' count reaches the maximum. ParseString joins received text to a held partial line and keeps any
' unterminated tail for the next call. Shared fields are read and written under the inherited
' m_ThreadLocker read/write lock.
Imports System.Threading
Imports System.Timers
Imports SeltaVo.Core
Imports SeltaVo.Core.SapStringBuilder
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.MessageLogging

Namespace Lwrp
<SapObject()>
Public Class LwrpClient
    Inherits StringProtocolClient

    ''' <summary>
    ''' True from the start of a batch until Submit_FinishBatch sends it; Auto_Batch checks it to
    ''' decide whether a new Begin header is needed.
    ''' </summary>
    Private m_BatchPending As Boolean
    ''' <summary>
    ''' Accumulated batch text: the Begin element, then each batched command, each followed by CRLF.
    ''' </summary>
    Private m_BatchHolder As String

    'SET, SRC and DST find themselves in the same response.
    'This allows the system to track where the message came from
    'so we can send responses to the proper client.
    Private m_ExtraCommandData As String

#Region "UserCommand Actions"
    ''' <summary>
    ''' The password is appended after a space only when it is non-empty, so an empty password sends
    ''' the login element alone. The login is then marked as submitted and the 2000 ms login timer
    ''' is started; if nothing stops the timer first, its Elapsed handler sets LoginState to
    ''' LoginAccepted.
    ''' </summary>
    Public Overrides Sub Submit_Login()
        Dim login As String = LwrpRoot.ElementNames.Login & If(Password.Length > 0, " " & Password, "")
        Submit_Command(login)

        ' With Timeout.Infinite, TryEnterWriteLock waits until it gets the lock, so the block is
        ' skipped only if the call returns False.
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_Login_Submitted = True
            m_LoginSuccessTimer.Enabled = True
            'Start the timer
            m_ThreadLocker.ExitWriteLock()
        End If

        ' The state is set after the command is queued and the timer started; the timer handler
        ' later moves it on to LoginAccepted.
        LoginState = LoginStates.LoginSent
    End Sub

#End Region

#Region "Public Submit Commands"
    ' For lwrp the normal priority is high and low priority is pushed behind the normal priority.
    Public Sub Submit_ChangePassword(ByVal newPassword As String, Optional oldPassword As String = "", Optional autoBatch As Boolean = False)
        ' Old and new passwords follow the element, separated by spaces; with the default empty
        ' old password there are two spaces between the element and the new password.
        Dim pwString As String = SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Password & " " & oldPassword & " " & newPassword
        Submit_Command(pwString, autoBatch)
    End Sub

    ''' <summary>
    ''' Each Request_ helper sends one element name; with autoBatch True it is appended to the
    ''' pending batch instead of being queued for sending.
    ''' </summary>
    Public Sub Request_Ver(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Ver, autoBatch)
    End Sub
    Public Sub Request_Set(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Set, autoBatch)
    End Sub
    Public Sub Request_Ip(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Ip, autoBatch)
    End Sub
    Public Sub Request_Src(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Src, autoBatch)
    End Sub
    Public Sub Request_Dst(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Dst, autoBatch)
    End Sub
    Public Sub Request_Mix(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Mix, autoBatch)
    End Sub
    Public Sub Request_Inp(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Inp, autoBatch)
    End Sub
    Public Sub Request_Icom(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Icom, autoBatch)
    End Sub
    Public Sub Request_Save(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Save, autoBatch)
    End Sub
    Public Sub Request_CfgGpo(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Cfg & " " & SeltaVo.Pathfinder.Lwrp.Elements.Cfg.ElementNames.Gpo, autoBatch)
    End Sub
    Public Sub Request_Gpo(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Gpo, autoBatch)
    End Sub
    Public Sub Request_Gpi(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Gpi, autoBatch)
    End Sub
    Public Sub Request_AddGpi(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.AddGpi, autoBatch)
    End Sub
    Public Sub Request_AddGpo(Optional autoBatch As Boolean = False)
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.AddGpo, autoBatch)
    End Sub

    'BEGIN
    'END
    'EXE

    Public Sub Submit_BeginBatch()
        'Pending indicator
        m_BatchPending = True

        'Base String to build the batch command
        m_BatchHolder = SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Begin
        ' The CRLF after Begin puts the first batched command on its own line.
        m_BatchHolder &= vbCrLf
    End Sub

    ''' <summary>
    ''' Does nothing when no batch is pending. The batch is closed with Exe when executeImmidately
    ''' is True, otherwise with End. The buffer and flag are cleared before submitting, so a later
    ''' Auto_Batch starts a fresh batch. The whole batch goes out as one normal-priority queue
    ''' entry, so it is sent in a single transmission.
    ''' </summary>
    Public Sub Submit_FinishBatch(Optional ByVal executeImmidately As Boolean = True)
        If m_BatchPending Then
            m_BatchHolder &= If(executeImmidately, SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Exe, SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.End)
            m_BatchHolder &= vbCrLf

            Dim bString As String = m_BatchHolder
            m_BatchHolder = ""
            m_BatchPending = False
            Submit_Command(bString)
        End If
    End Sub

    ''' <summary>
    ''' Sends Exe on its own and leaves the batch buffer untouched.
    ''' </summary>
    Public Sub Submit_ExecuteBatch()
        Submit_Command(SeltaVo.Pathfinder.Lwrp.LwrpRoot.ElementNames.Exe)
    End Sub
#End Region

#Region "Properties"
    Private WithEvents m_LoginSuccessTimer As System.Timers.Timer

    ''' <summary>
    ''' While this timer is enabled, _TransmitNow dequeues nothing; its Elapsed handler disables it
    ''' and resumes draining the queues.
    ''' </summary>
    Private WithEvents m_EngineDelayTimer As System.Timers.Timer
    Public Const ENGINE_MAX_CONSECUTIVE = 10
    ''' <summary>
    ''' Milliseconds. Used both as the delay timer interval and as the gap after which the
    ''' consecutive-send count resets.
    ''' </summary>
    Public Const ENGINE_MAX_CONSECUTIVE_DELAY = 250
    Public Const MAX_UNRESPONSIVE_TIME = 250000

    ''' <summary>
    ''' Zero turns throttling off. A positive value is the weighted number of closely spaced sends
    ''' allowed before the delay timer pauses sending.
    ''' </summary>
    Private m_MaxConsecutive As Int32

    Public Overloads Property MaxConsecutive As Integer
        Get
            Dim rval As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                rval = m_MaxConsecutive
                m_ThreadLocker.ExitReadLock()
            End If
            Return rval
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_MaxConsecutive = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

#Region "Event Stuff"
    ''' <summary>
    ''' Read only when the normal-priority queue is empty, so low-priority commands wait behind
    ''' every queued normal one.
    ''' </summary>
    Protected m_LowPriorityTransmissionQueue As ConcurrentBoxedQueue(Of ReceivedStringEventArgs)
    Protected m_NormalPriorityTransmissionQueue As ConcurrentBoxedQueue(Of ReceivedStringEventArgs)

    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwrpClient).FullName)

    Private m_LastLwrpReceived As DateTimeOffset

    ''' <summary>
    ''' Weighted count of sends since the last gap longer than ENGINE_MAX_CONSECUTIVE_DELAY: light
    ''' commands add 1 and heavy ones add m_MaxConsecutive.
    ''' </summary>
    Private m_ConsecCount As Int32

    Public Event LwrpCommandRx As EventHandler(Of ReceivedStringEventArgs)

    Private Sub OnLwrpCommandRx(e As ReceivedStringEventArgs)
        RaiseEvent LwrpCommandRx(Me, e)
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match against a fixed set of command words; the length check narrows
    ''' the comparisons. "SRC" is heavy, while "SRC 1", "src" or "SRC" followed by CRLF are light.
    ''' Batch strings end with CRLF, so they always count as light.
    ''' </summary>
    Private Shared Function IsHeavyWeight(command As String) As Boolean
        Dim rval As Boolean = False
        If command.Length = 3 Then
            If String.Equals(command, "SRC") Then
                rval = True
            ElseIf String.Equals(command, "DST") Then
                rval = True
            ElseIf String.Equals(command, "MTR") Then
                rval = True
            ElseIf String.Equals(command, "GPI") Then
                rval = True
            ElseIf String.Equals(command, "GPO") Then
                rval = True
            End If

        ElseIf command.Length = 7 Then
            If String.Equals(command, "CFG GPO") Then
                rval = True
            ElseIf String.Equals(command, "ADD GPI") Then
                rval = True
            ElseIf String.Equals(command, "ADD GPO") Then
                rval = True
            End If
        End If

        Return rval
    End Function

    ''' <summary>
    ''' Looks only at the length and the leading bytes: any 5-byte command starting with S, D, M or
    ''' G is heavy, as is any 9-byte command starting with "CFG " or "ADD ".
    ''' </summary>
    Private Shared Function IsHeavyWeight(command As Byte()) As Boolean
        Dim rval As Boolean = False
        If command.Length = 5 Then
            If command(0) = CByte(AscW("S"c)) Then
                rval = True
            ElseIf command(0) = CByte(AscW("D"c)) Then
                rval = True
            ElseIf command(0) = CByte(AscW("M"c)) Then
                rval = True
            ElseIf command(0) = CByte(AscW("G"c)) Then
                rval = True
            End If
        ElseIf command.Length = 9 Then
            If command(0) = CByte(AscW("C"c)) AndAlso command(1) = CByte(AscW("F"c)) AndAlso command(2) = CByte(AscW("G"c)) AndAlso command(3) = CByte(AscW(" "c)) Then
                rval = True
            ElseIf command(0) = CByte(AscW("A"c)) AndAlso command(1) = CByte(AscW("D"c)) AndAlso command(2) = CByte(AscW("D"c)) AndAlso command(3) = CByte(AscW(" "c)) Then
                rval = True
            End If
        End If

        Return rval
    End Function

    ''' <summary>
    ''' The timer must be disabled before calling _TransmitNow, because _TransmitNow will not
    ''' dequeue while the timer is enabled.
    ''' </summary>
    Private Sub m_EngineDelayTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_EngineDelayTimer.Elapsed
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_EngineDelayTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
        _TransmitNow()
    End Sub
    ''' <summary>
    ''' Dequeues at most one command under the lock and sends it outside the lock. It then calls
    ''' itself for the next command and stops once nothing is dequeued, either because both queues
    ''' are empty or because the delay timer is running.
    ''' </summary>
    Private Sub _TransmitNow()
        ' Static local, kept per instance across calls. It starts at MinValue so the first send
        ' always looks like a long gap. It is read and written under the lock.
        Static m_LastTransmitAt As DateTimeOffset = DateTimeOffset.MinValue
        Dim stringToSend As ReceivedStringEventArgs = Nothing
        Dim dequeued As Boolean = False
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            Try
                ' While the delay timer runs nothing is dequeued; queued commands stay queued
                ' until its Elapsed handler calls back in.
                If m_EngineDelayTimer.Enabled = False Then
                    If Not m_NormalPriorityTransmissionQueue.TryDequeue(stringToSend) Then
                        If m_LowPriorityTransmissionQueue.TryDequeue(stringToSend) Then
                            dequeued = True
                        End If
                    Else
                        dequeued = True
                    End If
                    ' Example with MaxConsecutive 10: light commands sent less than 250 ms apart
                    ' raise the count 1, 2, ... 10, and the tenth reaches the limit and arms the
                    ' timer. A heavy command adds 10 at once. The command that reaches the limit
                    ' is still sent; the pause applies to the next one.
                    If dequeued AndAlso m_MaxConsecutive > 0 Then
                        ' On the first send m_LastTransmitAt is MinValue, so the gap is huge and
                        ' the count resets to zero.
                        If (DateTimeOffset.Now - m_LastTransmitAt).TotalMilliseconds > ENGINE_MAX_CONSECUTIVE_DELAY Then
                            m_ConsecCount = 0
                        End If
                        If IsHeavyWeight(stringToSend.String) Then
                            m_ConsecCount += m_MaxConsecutive
                        Else
                            m_ConsecCount += 1
                        End If
                        If m_ConsecCount >= m_MaxConsecutive Then
                            m_EngineDelayTimer.Enabled = True
                        End If
                    End If
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "LwrpClient__TransmitNow Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If
        ' Encoding and sending happen outside the lock, so other threads can enqueue or parse
        ' while bytes go out.
        If dequeued Then
            Dim sendToTransmit As Byte()
            ' Ensures each queued entry goes out as a CRLF-terminated line; batches already end in
            ' CRLF and are sent unchanged.
            If Not stringToSend.String.EndsWith(vbCrLf, StringComparison.OrdinalIgnoreCase) Then
                sendToTransmit = m_Encoding.GetBytes(stringToSend.String & vbCrLf)
            Else
                sendToTransmit = m_Encoding.GetBytes(stringToSend.String)
            End If
            'Message Logging
            If Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Both OrElse Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Outgoing Then
                Try
                    Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, Pathfinder.MessageLogging.MessageLogType.LWRP, LogOptionTypes.Outgoing, stringToSend.String, Me.GetRemoteEndpointUri.ToString)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & stringToSend.String)
                End Try
            End If
            TransmitNow(New ReceivedBytesEventArgs(sendToTransmit))
            ' The timestamp is taken after the send, so the gap for throttling is measured from
            ' the end of the previous transmit.
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_LastTransmitAt = DateTimeOffset.Now
                m_ThreadLocker.ExitWriteLock()
            End If
            _TransmitNow()
        End If
    End Sub

    ''' <summary>
    ''' Reaching the end of the login timeout without the timer being stopped is taken as a
    ''' successful login.
    ''' </summary>
    Private Sub m_LoginSuccessTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_LoginSuccessTimer.Elapsed
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_LoginSuccessTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
        LoginState = LoginStates.LoginAccepted
    End Sub
    ''' <summary>
    ''' Stopping the timer before it elapses keeps its handler from setting LoginState to
    ''' LoginAccepted.
    ''' </summary>
    Public Sub KillLoginSuccessTimer()
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_LoginSuccessTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Protected Overridable Property LeftOverInput As String
        Get
            Dim rval As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                rval = m_LeftOverInput_String
                m_ThreadLocker.ExitReadLock()
            End If
            Return rval
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_LeftOverInput_String = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Private m_LeftOverInput_String As String
    ''' <summary>
    ''' Example: with an empty leftover, "VER\r\nSRC 1" splits into "VER" and "SRC 1". Because the
    ''' text has no line terminator at the end, "SRC 1" is held back and only "VER" is raised. If
    ''' the next chunk is " NAME\r\n", "SRC 1 NAME" is raised whole. Text with no CR or LF at all is
    ''' held entirely as leftover.
    ''' </summary>
    Protected Overrides Sub ParseString(e As ReceivedStringEventArgs)
        'String Building Stuff
        Dim linesOfMessagesReceived As List(Of String) = New List(Of String)
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            Try
                '   Add these both together
                Dim LwrpToParse As String = m_LeftOverInput_String & e.String
                If LwrpToParse.Length > 0 Then
                    If (LwrpToParse.Contains(vbCr)) OrElse (LwrpToParse.Contains(vbLf)) Then
                        ' Splitting on either character and dropping empty entries treats CRLF, a
                        ' lone CR, a lone LF and blank lines the same way.
                        linesOfMessagesReceived = LwrpToParse.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList
                        'Deal with the last one
                        If (Not LwrpToParse.EndsWith(vbCrLf)) AndAlso (Not LwrpToParse.EndsWith(vbCr)) AndAlso (Not LwrpToParse.EndsWith(vbLf)) Then
                            m_LeftOverInput_String = linesOfMessagesReceived.Last
                            linesOfMessagesReceived.RemoveAt(linesOfMessagesReceived.Count - 1)
                        Else
                            m_LeftOverInput_String = String.Empty
                        End If
                    Else
                        m_LeftOverInput_String = LwrpToParse
                    End If
                Else
                    m_LeftOverInput_String = String.Empty
                End If

            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "LwrpClient_ParseString Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        'Parse

        For Each l In linesOfMessagesReceived
            ' Each line is trimmed, and lines that are empty after trimming are neither logged nor
            ' raised.
            l = l.Trim
            If Not String.IsNullOrEmpty(l) Then
                'Message Logging 
                If Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Both OrElse Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Incoming Then
                    Try
                        Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, Pathfinder.MessageLogging.MessageLogType.LWRP, LogOptionTypes.Incoming, l, Me.GetRemoteEndpointUri.ToString)
                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & l)
                    End Try
                End If
                'raise the event
                OnLwrpCommandRx(New ReceivedStringEventArgs(l))
            End If
        Next
        ' Updated on every call, even when no complete line arrived, so it records any received
        ' data.
        LastLwrpReceived = DateTimeOffset.Now
    End Sub

    Public Overrides ReadOnly Property Login_Required As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The client is identified by the text of its remote endpoint URI.
    ''' </summary>
    Public Overrides ReadOnly Property SapId As String
        Get
            Return Me.RemoteEndpointUri.ToString
        End Get
    End Property

    Property LastLwrpReceived As DateTimeOffset
        Get
            Dim rval As DateTimeOffset = DateTimeOffset.MinValue
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                rval = m_LastLwrpReceived
                m_ThreadLocker.ExitReadLock()
            End If
            Return rval
        End Get
        Set(value As DateTimeOffset)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_LastLwrpReceived = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

#End Region


#End Region

#Region "Constructors"
    ''' <summary>
    ''' Chains to the connection constructor with Nothing for the connection, then clears the
    ''' leftover input again.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
        m_LeftOverInput_String = String.Empty
    End Sub
    Public Sub New(ByVal connection As IConnection)
        MyBase.New(connection)
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_LeftOverInput_String = String.Empty

            ' Outgoing commands are turned into bytes with ASCII encoding in _TransmitNow.
            m_Encoding = Text.Encoding.ASCII
            ' 2000 ms login timeout; it is started only by Submit_Login.
            m_LoginSuccessTimer = New System.Timers.Timer(2000) 'login timeout
            m_LoginSuccessTimer.Enabled = False

            m_LowPriorityTransmissionQueue = New ConcurrentBoxedQueue(Of ReceivedStringEventArgs)
            m_NormalPriorityTransmissionQueue = New ConcurrentBoxedQueue(Of ReceivedStringEventArgs)
            m_MaxConsecutive = 0 '(ED-19306) default the consecutive command maximum to zero so optional parameters can be requested at any rate.
            m_LastLwrpReceived = DateTimeOffset.Now
            m_BatchPending = False
            m_ExtraCommandData = String.Empty

            ' Created disabled, with an interval of ENGINE_MAX_CONSECUTIVE_DELAY; _TransmitNow
            ' enables it once the consecutive limit is reached.
            m_EngineDelayTimer = New System.Timers.Timer(ENGINE_MAX_CONSECUTIVE_DELAY)
            m_ConsecCount = 0

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' On connect, the last-received time restarts from now. On disconnect, any partial line is
    ''' dropped so it is not joined to text from the next connection.
    ''' </summary>
    Private Sub LwrpClient_ConnectedChanged(sender As Object, e As ConnectedChangedEventArgs) Handles MyBase.ConnectedChanged
        If Connected Then
            LastLwrpReceived = DateTimeOffset.Now
        Else
            LeftOverInput = String.Empty
        End If

    End Sub

#End Region

#Region "Lwrp Commands"

    ''' <summary>
    ''' Logs the text and passes it straight to the base class, bypassing the priority queues, the
    ''' CRLF handling and the throttling in _TransmitNow.
    ''' </summary>
    Public Overrides Sub Submit_String(stringToSend As String)
        If Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Both OrElse Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.Settings.Lwrp = LogOptionTypes.Outgoing Then
            Try
                Pathfinder.MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, Pathfinder.MessageLogging.MessageLogType.LWRP, LogOptionTypes.Outgoing, stringToSend, Me.GetRemoteEndpointUri.ToString)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & stringToSend)
            End Try
        End If
        MyBase.Submit_String(stringToSend)
    End Sub
    Public Sub Submit_Command(ByVal command As String)
        Submit_Command(command, False)
    End Sub
    Public Sub Submit_Command(ByVal command As String, autoBatch As Boolean)
        Submit_Command(command, autoBatch, False)
    End Sub
    ''' <summary>
    ''' autoBatch takes precedence over LowPriority: a batched command goes into the buffer and is
    ''' not sent until Submit_FinishBatch. Each enqueue triggers _TransmitNow at once, which sends
    ''' unless the delay timer is running.
    ''' </summary>
    Public Sub Submit_Command(ByVal command As String, autoBatch As Boolean, LowPriority As Boolean)
        If autoBatch Then
            Auto_Batch(command)
        Else
            If Not LowPriority Then
                m_NormalPriorityTransmissionQueue.Enqueue(New ReceivedStringEventArgs(command))
                _TransmitNow()
            Else
                m_LowPriorityTransmissionQueue.Enqueue(New ReceivedStringEventArgs(command))
                _TransmitNow()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empty commands are ignored. The first command starts a batch. Example: Request_Ver(True),
    ''' then Request_Src(True), then Submit_FinishBatch() produces the Begin, Ver, Src and Exe
    ''' elements, each on its own line.
    ''' </summary>
    Public Sub Auto_Batch(ByVal commandToBatch As String)
        If commandToBatch <> String.Empty Then
            If Not m_BatchPending Then
                Submit_BeginBatch()
            End If
            m_BatchHolder &= commandToBatch
            m_BatchHolder &= vbCrLf
        End If
    End Sub
#End Region

#Region "SAP2"
    ''' <summary>
    ''' GetType is not overridable, so this returns the runtime type's name and a derived class
    ''' reports its own name.
    ''' </summary>
    Public Overrides Function GetSapObjectName() As String
        Return MyClass.GetType.Name
    End Function

    ''' <summary>
    ''' Adds no sub-objects of its own; only those from the base class are returned.
    ''' </summary>
    Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
        Dim rval As New List(Of ISapObject)
        rval.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
        'Me section now
        Return rval
    End Function

    ''' <summary>
    ''' changeOccured is never set to True, so the returned list is always empty and no property is
    ''' reported as changed.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim changeOccured As Boolean = False
        'Code Cleaning
        Dim valueCleaned As String = Pathfinder.Lwcp.LwcpMessageProperty.CleanString(value)
        'ReceiveBuffer
        If String.Equals(PropertyName, "ReceiveBuffer", StringComparison.OrdinalIgnoreCase) Then
            'the linesOfMessagesReceived have already been parsed so we don't want to add any messages
        End If
        'Return results
        Dim rval As New List(Of String)
        If changeOccured Then
            rval.Add(PropertyName)
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Names are matched case-insensitively. When the name is not matched, or the matched value is
    ''' Nothing, the lookup falls back to the base class. The login state is matched against the
    ''' name held in sm_LoginState.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim rval As Object = Nothing
        If String.Equals(propertyName, "RemoteEndpointUri", StringComparison.OrdinalIgnoreCase) Then
            rval = RemoteEndpointUri
        ElseIf String.Equals(propertyName, "Connected", StringComparison.OrdinalIgnoreCase) Then
            rval = Connected
        ElseIf String.Equals(propertyName, "Direction", StringComparison.OrdinalIgnoreCase) Then
            rval = Direction
        ElseIf String.Equals(propertyName, "Connection", StringComparison.OrdinalIgnoreCase) Then
            rval = Connection
        ElseIf String.Equals(propertyName, "Login_Submitted", StringComparison.OrdinalIgnoreCase) Then
            rval = Login_Submitted
        ElseIf String.Equals(propertyName, sm_LoginState, StringComparison.OrdinalIgnoreCase) Then
            rval = LoginState
        End If

        If rval Is Nothing Then
            rval = MyBase.GetPropertyValueByName(propertyName)
        End If

        Return rval
    End Function

    ''' <summary>
    ''' Exposed as read-only through the attribute; the setter forwards the value to the base class.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False)>
    Public Overrides Property LoginState As LoginStates
        Get
            Return MyBase.LoginState
        End Get
        Set(value As LoginStates)
            MyBase.LoginState = value
            If value = LoginStates.LoginFailed Then
                'Shutdown
            End If
        End Set
    End Property

#End Region

End Class

End Namespace
