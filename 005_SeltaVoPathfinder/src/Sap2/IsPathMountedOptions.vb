' Three answers to a mount check: not mounted, mounted, or path missing from the cache.
Namespace Sap2
    Public Enum IsPathMountedOptions
        NotMounted
        IsMounted
        PathNotInCache
    End Enum
End Namespace
