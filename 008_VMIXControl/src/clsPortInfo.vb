''' <summary>
''' Serializable record of one port's ID, transport kind, name, description and setting strings,
''' which clsGenericPort exposes through PortInfo.
''' </summary>
<Serializable()>
Public Class clsPortInfo
    Enum enumPortType
        enmSerial
        enmTCPServer
        enmUDPServer
        enmTCPClient
        enmUDPClient
        enmAxiaDriverGPO
    End Enum
    Public PortID As Long
    Public PortType As enumPortType
    Public PortName As String
    Public PortDescription As String
    Public PortSettings As String
    Public PortEOM As String
    Public PortInitData As String
End Class
