''' <summary>
''' Event data reporting a new synced state together with the object whose state changed.
''' </summary>
Public Class IsSyncedChangedEventArgs
    Inherits EventArgs

    Public Sub New(isSynced As Boolean, syncObject As ISyncState)
        Me.IsSynced = isSynced
        Me.SyncObject = syncObject
    End Sub

    Public Property SyncObject As ISyncState

    Public Property IsSynced As Boolean

End Class
