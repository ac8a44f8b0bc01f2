' Numbers the steps of joining a node to a cluster, from Idle (0) through connecting, login, node
' list, node init, backup download and restore (1 to 18).
Namespace Clustering
    Public Enum JoinState
        Idle
        Starting = 1
        ParsingIp = 2
        Connecting = 3
        Connected = 4
        SendingLogin = 5
        LoginSucceeded = 6
        RequestingClusterNodeList = 7
        IsInACluster = 8
        SendingNodeInitCommand = 9
        NodeInitSuccessful = 10
        Pausing5seconds = 11
        RequestingBackup = 12
        BackupCreated = 13
        DownloadingBackupFile = 14
        DownloadedBackupFile = 15
        SendingDeleteBackup = 16
        RestoreAndReboot = 17
        RestoreStarted = 18

        ''' <summary>
        ''' Values 90 to 93 sit apart from the 1 to 18 sequence, so a numeric range check can tell
        ''' these steps from ordinary progress.
        ''' </summary>
        RemovingNodeDueToJoinFailure = 90
        DeletingLocalBackup = 91
        LocalBackupFileDoesNotExist = 92
        CouldNotStartProcess = 93

        ''' <summary>
        ''' The two final results take 98 and 99, above every other member.
        ''' </summary>
        Succeeded = 98
        Failed = 99
    End Enum

End Namespace
