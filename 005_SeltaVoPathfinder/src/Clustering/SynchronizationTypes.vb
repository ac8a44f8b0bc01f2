' Chooses how an item is synchronized: not at all (the default 0), fully, or existence only.
Namespace Clustering
    Public Enum SynchronizationTypes
        NoSynchronize
        Synchronize
        ExistenceOnly
    End Enum

End Namespace
