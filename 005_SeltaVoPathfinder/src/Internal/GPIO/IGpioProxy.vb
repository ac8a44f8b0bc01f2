' Contract for requesting GPI or GPO circuit changes on a local port, and for reporting the
' proxy's path and host name.
Namespace Internal.GPIO


    Public Interface IGpioProxy

        Sub RequestGpiChange(ByVal localSource As IGPIOPort, ByVal circuit As Int32, ByVal value As String)
        Sub RequestGpoChange(ByVal localDestination As IGPIOPort, ByVal circuit As Int32, ByVal value As String)

        Function GetPath() As PathIO

        Function GetHostName() As String

    End Interface
End Namespace
