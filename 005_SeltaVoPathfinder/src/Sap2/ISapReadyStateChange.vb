Namespace Sap2
    Public Interface ISapReadyStateChange
        ''' <summary>
        ''' Raised when the object's readiness changes; IManager exposes that readiness as Ready.
        ''' </summary>
        Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs)
    End Interface
End Namespace
