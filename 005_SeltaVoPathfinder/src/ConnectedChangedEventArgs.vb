''' <summary>
''' Event data pairing a protocol client with whether it is connected, both set by the constructor.
''' </summary>
Public Class ConnectedChangedEventArgs
    Inherits EventArgs
    Public Property Client As IProtocolClient
    Public Property Connected As Boolean

    Public Sub New(client As IProtocolClient, connected As Boolean)
        Me.Client = client
        Me.Connected = connected
    End Sub
End Class
