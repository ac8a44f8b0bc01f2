' Receives UDP datagrams as an inbound-only endpoint on one port across all local IPv4 addresses.
' ConnectBlocking binds the socket and then starts receiving, while DisconnectBlocking closes it
' and stops receiving. Since UDP has no connection, a flag guarded by the inherited reader-writer
' lock records whether Bind succeeded.
Imports SeltaVo.Pathfinder.Sap2
Namespace Net.Udp
	'not very SAP2 right now
	<SapObjectAttribute>
	Public Class UdpListener
		Inherits UdpClient
		Public Overrides ReadOnly Property Connected As Boolean
			Get
				Dim result As Boolean = False
				' A timeout of -1 waits without limit; if the lock is not entered, False is
				' reported.
				If m_ThreadLocker.TryEnterReadLock(-1) Then
					result = m_Connected 'cuz udp is connectionless
					m_ThreadLocker.ExitReadLock()
				End If
				Return result
			End Get
		End Property
		Private m_Connected As Boolean

		Public Sub New(port As Int32)
			MyBase.New(System.Net.IPAddress.Any, port) 'this class is strictly an inbound listener
			Me.m_DoesNotRequireConnectionToReceieve = True
		End Sub

		Public Overrides Sub ConnectBlocking()
			'the UPD client is "connected" when there is data to receive
			'override to prevent disconnect
			Try
				Dim l_Port As Int32 = Me.LocalPort
				' Bind and the flag change share the write lock, so Connected never reads True
				' before binding.
				If m_ThreadLocker.TryEnterWriteLock(-1) Then
					Try
						Me.m_Client.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, l_Port))
						Me.m_Connected = True
					Catch ex As System.Exception
						sm_Logger.Log(NLog.LogLevel.Error, "Error Binding UdpListener to: " & CStr(l_Port) & ":" & ex.Message)
					End Try
					m_ThreadLocker.ExitWriteLock()
				End If
				' A Bind failure is only logged, so receiving still starts here, outside the lock.
				Me.StartReceiving()
			Catch ex As System.Exception
				sm_Logger.Log(NLog.LogLevel.Error, "Error Connecting UdpListener to: " & CStr(Me.LocalPort) & ":" & ex.Message)
			End Try
		End Sub

		Public Overrides Sub DisconnectBlocking()
			If m_ThreadLocker.TryEnterWriteLock(-1) Then
				Try
					Me.m_Client.Close()
				Catch ex As System.Exception
					sm_Logger.Log(NLog.LogLevel.Error, "Error Closing UdpListener:" & ex.Message)
				End Try
				' Cleared even when Close throws.
				Me.m_Connected = False
				m_ThreadLocker.ExitWriteLock()
			End If
			Try
				Me.StopReceiving()
			Catch ex As System.Exception
				sm_Logger.Log(NLog.LogLevel.Error, "Error Stopping Receive on UdpListener:" & ex.Message)
			End Try
		End Sub

		Public Overrides Function CreateSocket() As System.Net.Sockets.Socket
			' IPv4 datagram socket, matching the IPAddress.Any bind endpoint.
			Dim l_Client As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
			Return l_Client
		End Function

		Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(UdpListener).FullName)
	End Class
End Namespace
