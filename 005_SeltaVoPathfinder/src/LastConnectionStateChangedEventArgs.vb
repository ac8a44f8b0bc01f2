''' <summary>
''' Event data naming the IConnection whose state changed and its ConnectionStates value, both set
''' at construction.
''' </summary>
Public Class LastConnectionStateChangedEventArgs
    Inherits EventArgs
    Public Property ConnectionChanged As IConnection
    Public Property ConnectionState As ConnectionStates

    Public Sub New(connectionChanged As IConnection, connectionState As ConnectionStates)
        Me.ConnectionChanged = connectionChanged
        Me.ConnectionState = connectionState
    End Sub
End Class
