' Names the failed redirector; the constructor argument fills OriginatingRedirector.
Namespace Sap2
Public Class RedirectorFailedEventArgs
	Inherits EventArgs
    Public Property OriginatingRedirector As ISapRedirector
    Public Sub New(originatingRequestor As ISapRedirector)
        Me.OriginatingRedirector = originatingRequestor
    End Sub
End Class
End Namespace
