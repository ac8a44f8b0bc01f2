''' <summary>
''' Serializable settings for one port: its ID, transport kind from enumPortType, name, description,
''' option-page settings text, and EOM and init strings.
''' </summary>
<Serializable()> _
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
    Public PortSettings As String 'value is the options data from option page
    Public PortEOM As String
    Public PortInitData As String
End Class
