Namespace Clustering
    ''' <summary>
    ''' A SAP object that is kept in step across the cluster; ClusterData holds its sync record.
    ''' </summary>
    Public Interface IClusterItem
        Inherits Sap2.ISapObject
        Inherits Sap2.IGenerateSap2InitMessages
        ReadOnly Property ClusterData As ClusterItemData
    End Interface
End Namespace
