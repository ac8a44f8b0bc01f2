Imports System.Net
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder.Sap2

Namespace Net.Sap2
    ''' <summary>
    ''' Listens for SAP clients on a TCP address and port. Each accepted socket becomes a
    ''' server-side SapClient with a copy of Default_ClientSettings, announced through
    ''' ConnectionEstablished.
    ''' </summary>
    <SapObject("tcp_listener", False, False, False)>
    Public Class SapTcpListener
        Inherits SapAsyncListener

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapTcpListener).FullName)

        Private ReadOnly m_Address As IPAddress
        Private ReadOnly m_Port As Integer
        Private m_Listener As TcpListener
        ''' <summary>
        ''' Declared WithEvents so that the handlers below can pass the settings' sub-object add and
        ''' remove events on through this listener.
        ''' </summary>
        Private WithEvents m_Default_ClientSettings As SapProtocolSettings

        Public Sub New(address As IPAddress, port As Integer, Optional clientSettings As SapProtocolSettings = Nothing)
            MyBase.New()
            m_Address = address
            m_Port = port
            ' With no settings given, a new default SapProtocolSettings is used. Accepted clients
            ' receive Clone() of it rather than this object.
            m_Default_ClientSettings = If(clientSettings, New SapProtocolSettings())
        End Sub

        ''' <summary>
        ''' Marked as a sub-object so it appears under the listener. GetSapSubObjects also puts it
        ''' ahead of the base sub-objects.
        ''' </summary>
        <SapSubObject()>
        Public ReadOnly Property Default_ClientSettings As SapProtocolSettings
            Get
                Return m_Default_ClientSettings
            End Get
        End Property

        ''' <summary>
        ''' "ip:port"
        ''' </summary>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SapObjectId()>
        Public ReadOnly Property EndpointId As String
            Get
                Return m_Address.ToString() & ":" & m_Port.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                Return EndpointId
            End Get
        End Property

        Protected Overrides Sub StartListener(Optional backlog As Integer = -1)
            ' Each start makes a fresh TcpListener on the stored address and port instead of
            ' restarting an earlier one.
            m_Listener = New TcpListener(m_Address, m_Port)
            ' A backlog of zero or less, including the default -1, leaves the queue length to
            ' TcpListener.Start's own default.
            If backlog > 0 Then
                m_Listener.Start(backlog)
            Else
                m_Listener.Start()
            End If
        End Sub

        Protected Overrides Sub BeginActiveListening()
            Try
                ' Accepts one socket per call. The listener is passed as the state, so
                ' CompleteConnection ends the accept on the same instance even if m_Listener is
                ' replaced in the meantime.
                m_Listener.BeginAcceptSocket(AddressOf CompleteConnection, m_Listener)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                sm_Logger.Log(NLog.LogLevel.Debug, "Listener no longer accepts: " & ex.Message)
            End Try
        End Sub

        Protected Overrides Sub CompleteConnection(asyncResult As IAsyncResult)
            Dim socket As Socket
            Try
                ' If the listener was stopped while waiting, EndAcceptSocket throws and the
                ' callback returns without adding a client or setting m_ListenNext.
                socket = DirectCast(asyncResult.AsyncState, TcpListener).EndAcceptSocket(asyncResult)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            ' The accepted socket becomes an inbound TcpClient, which counts as established from
            ' the start.
            Dim client As New SapClient(New Net.Tcp.TcpClient(socket), Default_ClientSettings.Clone())
            AddClient(client)
            ' Set only after the client has been added, as the signal that the next accept may
            ' begin.
            m_ListenNext.Set()
        End Sub

        Public Overrides Sub [Stop]()
            ' The base stop runs first, then the socket listener is closed. A pending accept then
            ' fails in CompleteConnection and returns.
            MyBase.Stop()
            If m_Listener IsNot Nothing Then m_Listener.Stop()
        End Sub

        Private Sub m_Default_ClientSettings_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Default_ClientSettings.SubObjectAdded
            ' The settings' sub-object events are re-raised through the listener's own handlers,
            ' keeping the original sender.
            Me._SubObjectAdded(sender, e)
        End Sub

        Private Sub m_Default_ClientSettings_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Default_ClientSettings.SubObjectRemoved
            Me._SubObjectRemoved(sender, e)
        End Sub

        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            ' Default_ClientSettings is always listed first, ahead of whatever the base returns,
            ' whatever includeSubObjectLists and includeMounts are.
            Dim result As New List(Of ISapObject) From {Me.Default_ClientSettings}
            result.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return result
        End Function

        Public Overrides Function GetSapObjectName() As String
            Return "tcp_listener"
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing
            ' Names match regardless of case. Any other name falls through to the base lookup.
            If String.Equals(propertyName, "Default_ClientSettings", StringComparison.OrdinalIgnoreCase) Then
                result = Me.Default_ClientSettings
            ElseIf String.Equals(propertyName, "EndpointId", StringComparison.OrdinalIgnoreCase) Then
                result = Me.EndpointId
            End If
            If result Is Nothing Then result = MyBase.GetPropertyValueByName(propertyName)
            Return result
        End Function
    End Class
End Namespace
