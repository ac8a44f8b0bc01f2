Namespace Clustering
    ''' <summary>
    ''' A root member whose items are synchronised across the cluster.
    ''' </summary>
    Public Interface IClusterServiceManager
        Inherits Sap2.IManager
        Property LoadComplete As Boolean
        ReadOnly Property Ping As String
        ReadOnly Property LastStarted As DateTimeOffset
        ReadOnly Property RemovedItems As RemovedClusterItems
    End Interface
End Namespace
