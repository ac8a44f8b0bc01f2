''' <summary>
''' A protocol client whose messages are lines of text.
''' </summary>
Public Interface IStringProtocolClient
    Inherits IProtocolClient
    Event StringRx As EventHandler(Of ReceivedStringEventArgs)
    Sub Submit_String(ByVal stringToSend As String)
    Sub Submit_String_If_Send_Buffer_Empty(ByVal stringToSend As String)
    ReadOnly Property Encoding As System.Text.Encoding
End Interface
