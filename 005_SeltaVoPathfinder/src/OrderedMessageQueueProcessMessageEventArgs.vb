' Generic event data wrapping one message of type T to be processed.
Imports SeltaVo.Pathfinder.Sap2

Public Class OrderedMessageQueueProcessMessageEventArgs(Of T)
    Inherits EventArgs
    Public Property MessageToProcess() As T
    Public Sub New(messageToProcess As T)
        Me.MessageToProcess = messageToProcess
    End Sub
End Class
