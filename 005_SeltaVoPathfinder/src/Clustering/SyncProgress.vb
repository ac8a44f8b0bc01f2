Namespace Clustering
    ''' <summary>
    ''' Members are numbered from zero, so AwaitingServicesStartup is the default value.
    ''' </summary>
    Public Enum SyncProgress

        AwaitingServicesStartup
        ConnectingToLocal
        GatheringLocalData
        LocalCacheDataComplete
    End Enum

End Namespace
