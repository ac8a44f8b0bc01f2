' Tracks a synced flag, raises an event when it changes, and asks listeners through
' NeedSendSapMessage to send SAP messages for it.
Imports SeltaVo.Pathfinder.Sap2

Public Interface ISyncState
    Event NeedSendSapMessage(ByVal sender As Object, ByVal e As SapMessage)
    Event IsSyncedChanged(ByVal sender As Object, ByVal e As IsSyncedChangedEventArgs)

    Property IsSynced() As Boolean
    Property SyncItemSapPathMessage() As SapMessageAsSapObject

    Sub SendSyncMessages()
End Interface
