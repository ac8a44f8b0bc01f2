' Declares a store of cluster item removals keyed by object path: items are added and removed per
' path, and GetRemovals returns them as one dictionary.
Namespace Clustering
    Public Interface IStoreClusterRemovals
        Sub CheckForRemovalTable()
        Sub AddRemovalItem(objectPath As String, item As ClusterItemRemoval)
        Sub RemoveRemovalItem(objectPath As String, item As ClusterItemRemoval)
        Function GetRemovals() As Dictionary(Of String, ClusterItemRemoval)
    End Interface
End Namespace
