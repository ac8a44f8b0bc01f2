''' <summary>
''' A client that speaks a protocol over an IConnection and may have to log in.
''' </summary>
Public Interface IProtocolClient
    ''' <summary>
    ''' StartConnect and EndConnect are the begin and end halves of an asynchronous connect, with
    ''' the IAsyncResult passed from one to the other; ConnectBlocking is the synchronous form.
    ''' </summary>
    Sub StartConnect()
    Sub EndConnect(ByVal asyncResult As IAsyncResult)
    Sub ConnectBlocking()
    Sub DisconnectBlocking()
    Sub StartReceiving()
    Sub Submit_Bytes(ByVal dataToSend() As Byte)
    Sub Submit_Login()
    Function GetLocalEndpointUri() As Uri
    Function GetRemoteEndpointUri() As Uri

    ''' <summary>
    ''' Connected and Direction have the same names and types as the members of the IConnection that
    ''' Connection returns.
    ''' </summary>
    ReadOnly Property Connected As Boolean
    ReadOnly Property Connection As IConnection
    ReadOnly Property Direction As ConnectionDirection
    ReadOnly Property Login_Required As Boolean
    ReadOnly Property Login_Submitted As Boolean
    Property UserName As String
    Property Password As String
    ''' <summary>
    ''' LoginState takes one of the LoginStates values, and a change comes with
    ''' LoginStateChangedEventArgs.
    ''' </summary>
    Property LoginState As LoginStates

    Event Connection_Disconnected As EventHandler
    Event Connection_Established As EventHandler
    Event Connection_Lost As EventHandler
    Event Connection_Refused As EventHandler
    Event Connection_TimedOut As EventHandler
    Event ConnectedChanged As EventHandler(Of ConnectedChangedEventArgs)
    Event LoginStateChanged As EventHandler(Of LoginStateChangedEventArgs)
End Interface
