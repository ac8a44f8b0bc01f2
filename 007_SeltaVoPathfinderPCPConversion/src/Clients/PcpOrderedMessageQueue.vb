' Ordered message queue for received-byte events, overriding the base queue's error-log hook.
Namespace Clients

    Public Class PcpOrderedMessageQueue

        Inherits OrderedMessageQueue(Of ReceivedBytesEventArgs)

        Protected Overrides Sub GenerateErrorLog(toProcess As ReceivedBytesEventArgs, ex As Exception)

        End Sub

    End Class

End Namespace
