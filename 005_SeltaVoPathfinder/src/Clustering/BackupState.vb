' Names the stages of a backup's outcome; Unknown is the default, 0.
Namespace Clustering
    Public Enum BackupState
        Unknown
        InProgress
        Succeeded
        Failed
    End Enum
End Namespace
