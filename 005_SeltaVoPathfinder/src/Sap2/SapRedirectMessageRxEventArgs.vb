Imports SeltaVo.Pathfinder.Clustering

Namespace Sap2
''' <summary>
''' Describes a received message and the clients it should reach.
''' </summary>
Public Class SapRedirectMessageRxEventArgs
	Inherits EventArgs
    Public Property Message As SapMessage
    Public Property ClientId As SapProtocolSettings
    ''' <summary>
    ''' Determines whether the value that is contained in this object needs to be copied to every client
    ''' </summary>
    ''' <remarks>We use such a solution instead of Directly implementing this into the property since we do not want to let sub-objects know of this core paramater.</remarks>
    Public Property DirectTo As RedirectTo

    ''' <summary>
    ''' Contains a reference to the base item that raised the sub-event.
    ''' </summary>
    ''' <remarks>For example that could be 127.0.0.1/0/406 for property (406)this. The invoked will have to figure out and change messageLength on his own.</remarks>
    Public Property ClusterItem As IClusterItem

    ''' <summary>
    ''' Contains the info whether this property is mounted.
    ''' </summary>
    Public Property IsPathMounted As Boolean

    ''' <summary>
    ''' Defaults send to all subscribed clients, with no client, no cluster item and no mount.
    ''' </summary>
    Sub New()
        Message = New SapMessage
        ClientId = Nothing
        DirectTo = RedirectTo.AllSubscribed
        ClusterItem = Nothing
        IsPathMounted = False
    End Sub

    ''' <summary>
    ''' Chains to the default constructor so DirectTo keeps AllSubscribed.
    ''' </summary>
    Sub New(message As SapMessage)
        Me.New()
        Me.Message = message
        ClusterItem = Nothing
        IsPathMounted = False
    End Sub

    ''' <summary>
    ''' ClientId is set only by this overload and the one below. Otherwise it stays Nothing.
    ''' </summary>
    Sub New(message As SapMessage, clientId As SapProtocolSettings, directTo As RedirectTo)
        Me.New(message)
        Me.ClientId = clientId
        Me.DirectTo = directTo
        ClusterItem = Nothing
        IsPathMounted = False
    End Sub

    Sub New(message As SapMessage, clientId As SapProtocolSettings, directTo As RedirectTo, clusterItem As IClusterItem, isPathMounted As Boolean)
        Me.New(message, clientId, directTo)
        Me.ClusterItem = clusterItem
        Me.IsPathMounted = isPathMounted
    End Sub

    ''' <summary>
    ''' Explicit values keep the numbers fixed if members are reordered.
    ''' </summary>
    Public Enum RedirectTo
        AllSubscribed = 0
        Specific = 1
        AllExcept = 2
    End Enum

End Class
End Namespace
