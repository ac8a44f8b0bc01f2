' Event data wrapping one SocketException so it can be passed through an EventHandler.
Imports System.Net.Sockets

Public Class SocketExceptionEventArgs
    Inherits EventArgs
    Public Property SocketException As SocketException

    Public Sub New(socketException As SocketException)
        Me.SocketException = socketException
    End Sub
End Class
