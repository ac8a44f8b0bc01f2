Namespace Clustering
    ''' <summary>
    ''' Keeps the removal records (tombstones) of a cluster.
    ''' </summary>
    Public Interface IClusterHide
        Sub AddRemoval(item As ClusterItemRemoval, force As Boolean)
        Sub ProcessAdditionOfRemoval(objectPath As String)
        Sub ProcessRemovalOfRemoval(objectPath As String)
    End Interface
End Namespace
