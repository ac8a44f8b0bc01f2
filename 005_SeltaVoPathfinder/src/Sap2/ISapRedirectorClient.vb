' A Sap client that also raises RedirectMessageRx for redirected messages.
Namespace Sap2
    Public Interface ISapRedirectorClient
        Inherits ISapClient


        Event RedirectMessageRx(sender As Object, e As SapRedirectMessageRxEventArgs)
    End Interface
End Namespace
