' Routing device type that GetNewDevice builds when a message reports HasAudio=True.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace SapDevices
<SapObject()> _
Public Class AxiaRoutingAudioDevice
    Inherits BaseRoutingDevice

End Class
End Namespace
