Namespace Sap2

    Public Interface ISapInterpreter
        Inherits ISapObject
        Inherits IInterpreter
        Inherits IDisposable

        ReadOnly Property SapDataRoot As ISapRoot
        ''' <summary>
        ''' Has the same event name and arguments as on ISapRoot.
        ''' </summary>
        Event NeedMountedSapObject As EventHandler(Of NeedSapObjectForMountingEventArgs)

        ''' <summary>
        ''' Passes the SapMessage directly, unlike the EventArgs form on ISapRoot.
        ''' </summary>
        Event NeedSendSapMessageHome(sender As Object, e As SapMessage)

        ''' <summary>
        ''' This will remove all references to the client instance passed to it as
        ''' argument. This is called by the Pathfinder invidual client class for api connected
        ''' clients.
        ''' </summary>
        ''' <param name="client">The client (ILwcpClient) to be removed from
        '''   the caches.</param>
        Sub RemoveClient(ByVal client As ISapClient)

        ''' <summary>
        ''' Adds a client (Pathfinder specific instances)
        ''' </summary>
        ''' <param name="client"></param>
        Sub AddClient(ByVal client As ISapClient)
        ''' <summary>
        ''' The overload is picked from the static type of the argument at the call site.
        ''' </summary>
        Sub AddClient(ByVal protocolClient As IStringProtocolClient)
        Sub AddClient(ByVal protocolClient As IProtocolClient)


        ''' <summary>
        ''' Intercepts are keyed by a message string, and the function returns an InterceptResult.
        ''' </summary>
        Sub AddIntercept(message As String, [function] As Func(Of SapMessage, InterceptResult))
        Sub ProcessMessage(client As ISapClient, message As SapMessage)

    End Interface


End Namespace
