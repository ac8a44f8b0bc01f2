''' <summary>
''' An interpreter holds the protocol clients of one data root and syncs the root through them.
''' </summary>
Public Interface IInterpreter
    Property ShortId As String
    Property AuthoritativeSource As AuthoritativeSource
    Property UserName As String
    Property Password As String
    ReadOnly Property Clients As Sap2.SapObjectList(Of IProtocolClient)

    Sub BackgroundConnectAndSync()
    Sub Sync()
    Sub Sync(client As IProtocolClient)
    Function GetSerializedDataRoot() As String

    Event LevelOne_SyncStarted As EventHandler
    Event LevelOne_SyncComplete As EventHandler
    Event LevelTwo_SyncStarted As EventHandler
    Event LevelTwo_SyncComplete As EventHandler
End Interface
