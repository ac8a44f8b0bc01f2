''' <summary>
''' Event data pairing a protocol client with a LoginStates value, both set at construction.
''' </summary>
Public Class LoginStateChangedEventArgs
    Inherits EventArgs
    Public Property Client As IProtocolClient
    Public Property LoginState As LoginStates

    Public Sub New(client As IProtocolClient, loginState As LoginStates)
        Me.Client = client
        Me.LoginState = loginState
    End Sub
End Class
