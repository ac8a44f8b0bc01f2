' A SAP object that describes a device by its type, its SAP type name, a display name, a path id
' and a short id.
Imports SeltaVo.Pathfinder.Sap2

Namespace SapDevices

    Public Interface IPcpSapDevice : Inherits ISapObject

        Property DeviceType() As String
        Property DeviceTypeSapName() As String
        Property Name() As String
        Property PathId() As String
        Property ShortId() As String

    End Interface

End Namespace
