' A manager that is also a Sap2 object: it redirects messages between a client and a service for a
' set of root object names, raises RedirectorFailed when a sub service fails, and keeps
' synchronous internal clients.
Imports NLog

Namespace Sap2
    Public Interface ISapRedirector
        Inherits IManager
        Inherits ISapObject


        ReadOnly Property ClientToRoot As ISapClient
        ReadOnly Property RootObjectNames As List(Of String)

        Property Version As DateTimeOffset


        Property ClientToService As ISapClient

        ''' <summary>
        ''' RedirectMessage takes the originating client alongside the message and returns a
        ''' Boolean.
        ''' </summary>
        Function RedirectMessage(ByVal message As SapMessage, originatingClient As ISapClient) As Boolean

        Sub ClearClientSubscriptions(ByVal client As SapProtocolSettings)

        '''<summary>Issue when communication with a sub service fails</summary>'''
        Event RedirectorFailed As EventHandler(Of RedirectorFailedEventArgs)

        ''' <summary>
        ''' Synchronous redirect clients are registered and dropped through this pair of calls, both
        ''' taking an internal client.
        ''' </summary>
        Sub AddSyncronousRedirectClient(client As InternalSap.SapInternalClient)
        Sub RemoveSyncronousRedirectClient(client As InternalSap.SapInternalClient)


    End Interface
End Namespace
