' Holds one shared SharedCluster instance, reachable everywhere as MasterCluster.
Imports SeltaVo.Pathfinder.Clustering


Namespace Clustering
Public Module Cluster
    Public MasterCluster As New SharedCluster()
End Module
End Namespace
