' Wraps a SapMessage that has to be sent home, with an optional flag for the local interpreter and
' the client that sent it.
Namespace Sap2
Public Class NeedSendSapMessageHomeEventArgs
	Inherits EventArgs
    Public Property MessageToSend As SapMessage
    Public Property UseLocalInterpreter As Boolean
    Public Property Sender As ISapClient

    ''' <summary>
    ''' This one-argument form leaves UseLocalInterpreter False and Sender Nothing.
    ''' </summary>
    Public Sub New(messageToSend As SapMessage)
        Me.New(messageToSend, False, Nothing)
    End Sub

    Public Sub New(messageToSend As SapMessage, useLocalInterpreter As Boolean, sender As ISapClient)
        Me.MessageToSend = messageToSend
        Me.UseLocalInterpreter = useLocalInterpreter
        Me.Sender = sender
    End Sub
End Class
End Namespace
