' Extends IPcpSapDevice with settable counts of the device's sources and destinations.
Imports SeltaVo.Pathfinder.PCPConversion.SapDevices

Namespace SapDevices

    Public Interface IRoutingDevice : Inherits IPcpSapDevice

        Property DestinationCount() As Integer
        Property SourceCount() As Integer

    End Interface

End Namespace
