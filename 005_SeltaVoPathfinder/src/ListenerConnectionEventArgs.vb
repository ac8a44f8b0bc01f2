''' <summary>
''' Event data holding one protocol client connection, set by the constructor.
''' </summary>
Public Class ListenerConnectionEventArgs
    Inherits EventArgs
    Public Property Connection As IProtocolClient

    Public Sub New(connection As IProtocolClient)
        Me.Connection = connection
    End Sub
End Class
