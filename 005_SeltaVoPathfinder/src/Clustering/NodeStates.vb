' Lists a node's synchronization stages in declaration order, numbered implicitly from 0, so
' reordering members changes any stored numbers.
Namespace Clustering
    Public Enum NodeStates

        Idle
        Connecting
        Connected
        LoggingIn

        CheckingAllServiceLoadState
        AllServicesLoaded

        RequestingNewerChanges
        ProcessingNewerChanges

        SubscribingToClusterChanges
        RequestingNewerChangesPost
        ProcessingNewerChangesPost

        CrossCheckInternalObjects
        SyncNewerChangesComplete
    End Enum

End Namespace
