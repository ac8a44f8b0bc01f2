' Common contract for routable inputs and outputs, adding router type and level, a last-contact
' time, an initialized flag and a way to get the local routing address.
Namespace Internal.Routing
    Public Interface IRoutableIO
        Inherits I_IO

        ReadOnly Property RouterIOType As RouterTypes
        ReadOnly Property RouterLevel As String

        Property LastContact As DateTimeOffset
        Property Initialized As Boolean

        Function GetLocalRoutingAddress() As String


    End Interface
End Namespace
