''' <summary>
''' PCP command type whose constructors all pass their arguments straight to the core class: empty,
''' command only, command with data, or command with router, source, destination and data.
''' </summary>
Public Class PcpCommand : Inherits PcpCommandCore

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal command As Integer)
        MyBase.New(command)
    End Sub
    Public Sub New(ByVal command As Integer, ByVal data As String)
        MyBase.New(command, data)
    End Sub
    Public Sub New(ByVal command As Integer, ByVal routerId As Integer, ByVal sourceId As Integer, ByVal destinationId As Integer, ByVal data As String)
        MyBase.New(command, routerId, sourceId, destinationId, data)
    End Sub

End Class
