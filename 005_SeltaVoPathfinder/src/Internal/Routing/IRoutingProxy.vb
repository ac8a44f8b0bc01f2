' Forwards a route request for a source and destination pair, and reports its own path and host
' name.
Namespace Internal.Routing
    Public Interface IRoutingProxy
        Sub RequestRoute(Source As IRoutableSource, Destination As IRoutableDestination)
        Function GetPath() As PathIO
        Function GetHostName() As String
    End Interface
End Namespace
