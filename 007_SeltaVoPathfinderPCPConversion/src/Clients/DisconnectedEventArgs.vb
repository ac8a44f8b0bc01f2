' Event data type in the Clients namespace that carries no fields.
Namespace Clients

    Public Class DisconnectedEventArgs
        Inherits EventArgs

    End Class

End Namespace
