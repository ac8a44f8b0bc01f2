' Routing device type that GetNewDevice builds when a message reports HasGpios=True but not
' HasAudio=True.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp

Namespace SapDevices
<SapObject()> _
Public Class AxiaRoutingDevice
    Inherits BaseRoutingDevice

End Class
End Namespace
