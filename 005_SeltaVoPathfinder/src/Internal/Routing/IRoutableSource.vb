Namespace Internal.Routing
    ''' <summary>
    ''' The source end of a route; it adds nothing to IRoutableIO.
    ''' </summary>
    Public Interface IRoutableSource
        Inherits IRoutableIO
    End Interface
End Namespace
