' Implemented by objects that can produce a list of Lwcp reset-state messages on request.
Namespace Lwcp.DataRoot.Generic.ButtonPanel
    Public Interface IGenerateResetStateMessages
        Function GetResetStateMessages() As List(Of ILwcpMessage)
    End Interface
End Namespace
