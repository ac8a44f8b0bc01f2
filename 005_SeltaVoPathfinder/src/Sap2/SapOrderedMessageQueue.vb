' Adapts the generic ordered message queue to SAP messages by supplying its error-log hook. It
' also defines the item type the queue carries: a received SAP message's event args plus an
' optional client.
Imports System.Collections.Concurrent
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2
    Public Class SapOrderedMessageQueue : Inherits OrderedMessageQueue(Of SapOrderedMessageQueueMessage)

        ''' <summary>
        ''' Receives the message whose processing failed and the exception. It writes one
        ''' error-level entry with the message text, the exception message and the stack trace.
        ''' </summary>
        Protected Overrides Sub GenerateErrorLog(toProcess As SapOrderedMessageQueueMessage, ex As Exception)
            Try
                sm_Logger.Log(NLog.LogLevel.Error, "Ordered message queue  processmessage failed:" & toProcess.MessageEventArgs.Message.ToMessageString & ": " & ex.Message & ":" & ex.StackTrace)
            Catch e As Exception
                ' Fallback if building or writing the first entry throws: it logs the same entry
                ' without the stack trace. If this also throws, the exception leaves the method.
                sm_Logger.Log(NLog.LogLevel.Error, "Ordered message queue  processmessage failed:" & toProcess.MessageEventArgs.Message.ToMessageString & ": " & ex.Message)
            End Try
        End Sub

    End Class

    Public Class SapOrderedMessageQueueMessage
        Public Property OptionalClient As ISapClient
        Public Property MessageEventArgs As MessageReceivedEventArgs(Of SapMessage)

        Public Sub New(optionalClient As ISapClient, messageEventArgs As MessageReceivedEventArgs(Of SapMessage))
            Me.OptionalClient = optionalClient
            Me.MessageEventArgs = messageEventArgs
        End Sub

        ''' <summary>
        ''' For messages with no associated client, OptionalClient is left as Nothing.
        ''' </summary>
        Public Sub New(messageEventArgs As MessageReceivedEventArgs(Of SapMessage))
            Me.OptionalClient = Nothing
            Me.MessageEventArgs = messageEventArgs
        End Sub

    End Class
End Namespace
