Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace Internal

    ''' <summary>
    ''' A fake SAP client used to connect two SAP interpreters locally.
    ''' </summary>
    <SapObjectAttribute>
    Public Class LocalLoopClient
        Inherits InternalClientBase


#Region "Sub New(s)"

        Public Sub New()
            ' Without the queue, incoming messages are raised on the caller's thread before
            ' Submit_Message_ToSapInterpreter returns.
            Me.UseMessageQueue = False
        End Sub

#End Region 'Sub New(s)

#Region "Events"


        ''' <summary>
        ''' Occurs when [message rx from SAP interpreter].
        ''' </summary>
        Public Event MessageRxFromSapInterpreter(ByVal sender As Object, ByVal e As IMessageReceivedEventArgs)

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Called when [message rx from SAP interpreter].
        ''' </summary>
        ''' <param name="e">The <see cref="IMessageReceivedEventArgs"/> instance containing the event data.</param>
        Public Sub OnMessageRxFromSapInterpreter(ByVal e As IMessageReceivedEventArgs)
            RaiseEvent MessageRxFromSapInterpreter(Me, e)
        End Sub

#End Region 'Event Handlers

#Region "Methods"

        ''' <summary>
        ''' Sends the message to the SAP interpreter.
        ''' </summary>
        ''' <param name="message">The message.</param>
        Public Overrides Sub Submit_Message(message As SapMessage)

            If MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = MessageLogging.LogOptionTypes.Both OrElse MessageLogging.MessageLogging.MasterMessageLogging.Settings.SapV2Internal = MessageLogging.LogOptionTypes.Outgoing Then
                Try
                    ' Outgoing messages are logged only for Both or Outgoing. A logging failure
                    ' goes to NLog and does not stop the message from being delivered below.
                    MessageLogging.MessageLogging.MasterMessageLogging.LogMessage(DateTimeOffset.Now, MessageLogging.MessageLogType.SapV2Internal, MessageLogging.LogOptionTypes.Outgoing, message.ToMessageString(False), Me.GetRemoteEndpointUri.ToString)
                Catch ex As Exception
                    If message IsNot Nothing Then
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:" & message.ToMessageString())
                    Else
                        sm_Logger.Log(NLog.LogLevel.Error, "Error Logging Message:NoMessage")
                    End If
                End Try
            End If

            ' Nothing is sent over a connection. The message is handed to whoever handles
            ' MessageRxFromSapInterpreter.
            Me.OnMessageRxFromSapInterpreter(New MessageReceivedEventArgs(Of SapMessage)(message))

        End Sub

        Public Sub Submit_Message_ToSapInterpreter(message As SapMessage)

            'Create the event args from the message...
            Dim newEventArgs As New MessageReceivedEventArgs(Of SapMessage)(message)

            ' With the queue on, OnMessageRx runs later, when the queue raises ProcessMessage in
            ' the base class.
            If m_UseMessageQueue = True Then
                'Add the event args to the queue...
                m_OrderedMessageQueue.Add(New SapOrderedMessageQueueMessage(newEventArgs))
            Else
                'Process the message...
                Me.OnMessageRx(newEventArgs)
            End If

        End Sub

        ''' <summary>
        ''' Submits the message to the SAP interpreter.
        ''' </summary>
        ''' <param name="message">The message.</param>
        ''' <param name="leftover">The optional leftover from the last parsing.</param>
        Public Sub Submit_Message_ToSapInterpreter(message As String, Optional ByRef leftover As ParsingLeftover = Nothing)

            ' When no leftover is passed, a new one is created and returned through ByRef, so the
            ' caller can pass it into the next call.
            If leftover Is Nothing Then leftover = New ParsingLeftover
            Dim parsedMessages As List(Of SapMessage) = SapMessage.ParseMultiple(message, leftover)

            ' Messages are submitted in parse order. An empty list submits nothing.
            For Each tmpMessage As SapMessage In parsedMessages
                Me.Submit_Message_ToSapInterpreter(tmpMessage)
            Next

        End Sub

#End Region 'Methods

#Region "Property Get/Set Methods"

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)

            Return MyBase.SetPropertyValueByName(PropertyName, value)

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Return MyBase.GetPropertyValueByName(propertyName)

        End Function

#End Region 'Property Get/Set Methods 

    End Class

End Namespace 'SeltaVo.Pathfinder.Internal
