' Sends CMessage2 messages over a multicast UDP connection, wrapped in RUDP packets; the client
' never logs in and ignores incoming bytes. SubmitCMessage builds each packet and hands it to
' Submit_Bytes. TransmitBytesLoop drains the transmission queue one packet at a time, sending only
' while the connection is up and discarding the queue when it is not. Queue and connection state
' are read and changed under the inherited ReaderWriterLockSlim, which ThreadLocker exposes.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Net.Rudp.CMessage2
Imports SeltaVo.Pathfinder.Net.Rudp
Imports System.Net
Imports SeltaVo.Pathfinder.Net.Udp
Imports SeltaVo.Pathfinder.Ssam
Imports SeltaVo.Pathfinder.MulticastGpio
Imports SeltaVo.Pathfinder.Lwrp.Elements

<SapObject("mgclient")>
Public Class MulticastGpioProtocolClient
    Inherits ByteProtocolClient
    Implements IThreadsafeBubblingNotifier

#Region "Logger"
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(MulticastGpioProtocolClient).FullName)
#End Region
#Region "abstract members from ByteProtocolClient"
    Public Overrides ReadOnly Property Login_Required As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

    Public ReadOnly Property ThreadLocker As System.Threading.ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
        Get
            Return m_ThreadLocker
        End Get
    End Property

    Public Event BubblePropertyChanging As ComponentModel.BubblePropertyChangingEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanging.BubblePropertyChanging
    Public Event BubblePropertyChanged As ComponentModel.BubblePropertyChangedEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanged.BubblePropertyChanged
    Public Event PropertyChanging As ComponentModel.PropertyChangingEventHandler Implements ComponentModel.INotifyPropertyChanging.PropertyChanging
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(Optional connection As IConnection = Nothing)
        MyBase.New(connection)
    End Sub

    Public Sub New(multicastIp As String, port As Integer, connect As Boolean)
        ' Binds to any local address on port 0 and targets the given multicast group and port.
        ' IPAddress.Parse throws FormatException for a malformed address. Connect runs only when
        ' the connect argument is True.
        Me.New(New MulticastUdpClient(TimeSpan.FromSeconds(0), IPAddress.Any, 0, IPAddress.Parse(multicastIp), port))
        If connect Then
            MyBase.Connect()
        End If
    End Sub

    Protected Overrides Sub ParseBytes(e As TimestampedBytesEventArgs)
        'Do nothing.
    End Sub
    Public Overrides Sub Submit_Login()
        'Do nothing.
    End Sub
    ''' <summary>
    ''' One generator for all messages: generators made within the same clock tick give the same
    ''' numbers.
    ''' </summary>
    Private Shared ReadOnly sm_Random As New Random

    ''' <summary>
    ''' Each packet gets a random transaction id and is handed to Submit_Bytes twice, so the same
    ''' bytes, id included, go in two times.
    ''' </summary>
    Public Sub SubmitCMessage(message As ICMessage2)
        Dim rudp As New RudpPacket
        With rudp
            .MessageType = RudpMessageType.MESSGE
            ' Random is not thread-safe, so concurrent callers take turns on the shared instance.
            SyncLock sm_Random
                .MessageTransactionId = sm_Random.Next()
            End SyncLock
            .Payload = message.ToBytes()
        End With

        Dim data As Byte() = rudp.ToBytes()
        Me.Submit_Bytes(data)
        Me.Submit_Bytes(data)
    End Sub

    ''' <summary>
    ''' Sends at most one queued packet per pass. It blocks on the reset event only after a pass
    ''' finds the queue empty, so a backlog is sent without waiting. The loop ends after the pass in
    ''' which the spin-down flag is seen.
    ''' </summary>
    Protected Overrides Sub TransmitBytesLoop()
        Dim noMoreData As Boolean = False
        Dim transmitBytesAllowed As Boolean = False
        Dim conn As IConnection = Nothing
        Dim noPollCommands As New List(Of PollCommandItem)()

        Dim data As Byte()
        Dim txDa As TimestampedBytesEventArgs

        'Main Loop Start
        Do
            data = New Byte() {}
            txDa = Nothing

            If Not transmitBytesAllowed Then
                m_TransmissionResetEvent.WaitOne()
            End If

            ' The dequeue and the connection check happen together under the write lock. The send
            ' itself runs after the lock is released, so a slow transmit does not hold up writers.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                If m_Connection IsNot Nothing AndAlso m_Connection.Connected Then
                    If m_TransmissionQueue.Count > 0 Then
                        txDa = m_TransmissionQueue.Dequeue()
                        conn = m_Connection 'Move this outside so don't have to pass Nothing if connection is Nothing.
                    End If
                Else
                    conn = Nothing 'I moved this outside so I don't have to pass Nothing if connection is Nothing.

                    If m_Connection Is Nothing Then
                        sm_Logger.Trace("m_ControlPort is Nothing")
                    ElseIf Not m_Connection.Connected Then
                        sm_Logger.Log(NLog.LogLevel.Debug, String.Format("m_ControlPort.State is not Connected."))
                    End If

                    ' With no usable connection, every pending packet is dropped rather than kept
                    ' for later.
                    m_TransmissionQueue.Clear()
                End If
                m_ThreadLocker.ExitWriteLock()
            End If

            ' Empty payloads are skipped. The connection is checked again because it may have
            ' dropped after the lock was released.
            If txDa IsNot Nothing AndAlso txDa.Bytes.Count > 0 Then
                data = txDa.Bytes
                If conn IsNot Nothing AndAlso conn.Connected Then
                    Dim sentTime As DateTimeOffset = DateTimeOffset.Now
                    conn.Transmit(data)
                    For Each item In noPollCommands
                        item.Polled(sentTime)
                    Next
                End If
            End If

            ' Decides the next pass: skip the wait if anything is still queued, and stop once
            ' spin-down has been requested.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                transmitBytesAllowed = m_TransmissionQueue.Count > 0
                noMoreData = m_SpindownThreads
                m_ThreadLocker.ExitReadLock()
            End If
        Loop Until noMoreData 'Main Loop End
        ' Logs the remote endpoint and this method's name, taken from the current stack frame.
        sm_Logger.Trace(".{1} is terminating. {0}", GetRemoteEndpointUri(), New StackTrace(0, False).GetFrame(0).GetMethod().Name)
    End Sub
End Class
