''' <summary>
''' Holds per-connection state for one client: its socket ID and whether that client has logged in,
''' both readable and settable within the assembly.
''' </summary>
Class clsClientState

    Private boolHasLoggedIn As Boolean
    Private lngSocketID As Long

    Friend Property SocketID() As Long
        Get
            Return lngSocketID
        End Get
        Set(ByVal value As Long)
            lngSocketID = value
        End Set
    End Property

    Friend Property HasLoggedIn() As Boolean
        Get
            Return boolHasLoggedIn
        End Get
        Set(ByVal value As Boolean)
            boolHasLoggedIn = value
        End Set
    End Property

End Class
