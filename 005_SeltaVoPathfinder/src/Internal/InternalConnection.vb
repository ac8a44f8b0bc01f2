' Implements IConnection entirely in memory: it holds fixed fake endpoint URIs and a connected
' flag, and its send and receive members perform no I/O. Each instance draws a number from a
' process-wide counter guarded by a shared lock, and that number becomes the port of both its
' local and remote URI, so endpoints differ between connections. A new connection starts connected
' and Outbound unless the direction constructor replaces the direction.
Imports System.Threading

Namespace Internal

    Public Class InternalConnection
        Implements IConnection

#Region "Member Variables"

        ''' <summary>
        ''' True from construction; the connect and disconnect methods below set it without taking
        ''' m_ThreadLocker.
        ''' </summary>
        Private m_Connected As Boolean

        Private m_LocalUri As Uri
        Private m_RemoteUri As Uri

        Private m_ThreadLocker As ReaderWriterLockSlim
#End Region

#Region "Properties"

        Public ReadOnly Property Connected As Boolean Implements IConnection.Connected
            Get
                Return m_Connected
            End Get
        End Property

        Private m_Direction As ConnectionDirection
        Public ReadOnly Property Direction As ConnectionDirection Implements IConnection.Direction
            Get
                Return m_Direction
            End Get
        End Property

        ''' <summary>
        ''' Always reports Established and ignores assignments, just as SendOnly always reports
        ''' False.
        ''' </summary>
        Property LastConnectionState As ConnectionStates Implements IConnection.LastConnectionState
            Get
                Return ConnectionStates.Established
            End Get
            Set(value As ConnectionStates)

            End Set
        End Property

        Property SendOnly As Boolean Implements IConnection.SendOnly
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public ReadOnly Property SendBufferEmpty As Boolean Implements IConnection.SendBufferEmpty
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Sub New(s)"

        Private Shared sm_ThreadLocker As New ReaderWriterLockSlim
        Private Shared sm_SharedIterator As Integer

        Shared Sub New()

            If sm_ThreadLocker.TryEnterWriteLock(-1) = True Then
                ' Because the counter starts at 0, the first value handed out is 1.
                sm_SharedIterator = 0
                sm_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Public Sub New()
            ' Drawn before this instance's own lock exists; the shared lock alone serialises
            ' access to the counter.
            Dim newConnectionIterator As Integer = GetNewSharedIteratorValue()

            m_ThreadLocker = New ReaderWriterLockSlim
            If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                m_Connected = True

                m_LocalUri = New Uri("lfake://127.0.0.1:" & newConnectionIterator.ToString)
                m_RemoteUri = New Uri("rfake://127.0.0.1:" & newConnectionIterator.ToString)

                m_Direction = ConnectionDirection.Outbound

                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Runs the parameterless constructor first, so the counter value and URIs are already set,
        ''' then replaces the Outbound default.
        ''' </summary>
        Public Sub New(direction As ConnectionDirection)
            Me.New()

            If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                m_Direction = direction
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#End Region 'Sub New(s)

#Region "Events"


        Public Event BytesRx As EventHandler(Of ReceivedBytesEventArgs) Implements IConnection.BytesRx

        Public Event LastConnectionStateChanged As EventHandler(Of LastConnectionStateChangedEventArgs) Implements IConnection.LastConnectionStateChanged


        Private Sub OnLastConnectionStateChanged(ByVal e As LastConnectionStateChangedEventArgs)
            RaiseEvent LastConnectionStateChanged(Me, e)
        End Sub

#End Region

#Region "Methods"

#Region "ConnectState"

        Public Sub ConnectBlocking() Implements IConnection.ConnectBlocking
            m_Connected = True
        End Sub

        Public Sub StartConnect() Implements IConnection.StartConnect
            m_Connected = True
        End Sub

        Public Sub DisconnectBlocking() Implements IConnection.DisconnectBlocking
            m_Connected = False
        End Sub

#End Region 'ConnectState

#Region "Get Endpoints"

        Public Overridable Function GetLocalEndpointUri() As Uri Implements IConnection.GetLocalEndpointUri
            Return m_LocalUri
        End Function

        Public Overridable Function GetRemoteEndpointUri() As Uri Implements IConnection.GetRemoteEndpointUri
            Return m_RemoteUri
        End Function

#End Region 'Get Endpoints

        Public Sub Transmit(buffer() As Byte) Implements IConnection.Transmit

        End Sub

        Public Sub StartReceiving() Implements IConnection.StartReceiving

        End Sub

        Public Sub StopReceiving() Implements IConnection.StopReceiving

        End Sub

#End Region 'Methods

#Region "Shared Iterator Functions"

        ''' <summary>
        ''' Increments and reads under one write lock, so two concurrent constructors never receive
        ''' the same value; if the lock were not taken, the result would be 0.
        ''' </summary>
        Public Shared Function GetNewSharedIteratorValue() As Integer
            Dim returnedIterator As Integer = 0

            If sm_ThreadLocker.TryEnterWriteLock(-1) = True Then
                sm_SharedIterator += 1
                returnedIterator = sm_SharedIterator
                sm_ThreadLocker.ExitWriteLock()
            End If

            Return returnedIterator
        End Function

#End Region 'Shared Iterator Functions

    End Class

End Namespace 'SeltaVo.Pathfinder.Internal
