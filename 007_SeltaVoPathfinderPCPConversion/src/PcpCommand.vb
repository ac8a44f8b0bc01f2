''' <summary>
''' Adds nothing to PcpCommandCore. It is the type that events and parsers pass around.
''' </summary>
Public Class PcpCommand : Inherits PcpCommandCore

End Class
