' Stages of synchronization progress, numbered 0 to 5 in declaration order.
Namespace Clustering
    Public Enum SyncProgress

        AwaitingServicesStartup
        ConnectingToLocal
        GatheringLocalData
        LocalCacheDataComplete
        AllOk
        Synchronized
    End Enum

End Namespace
