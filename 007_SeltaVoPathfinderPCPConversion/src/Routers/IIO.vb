' Gives router sources and destinations a common shape as SAP objects: id, name, description and
' several paths, plus the SAP device that routes them. It raises RouterIoChanged when the item
' changes, and incoming SAP messages for it go through ProcessSapIoMessage.
Imports SeltaVo.Pathfinder.PCPConversion.SapDevices
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers
    Public Interface IIO
        Inherits ISapObject
        Event RouterIoChanged As EventHandler(Of RouterIoChangedEventArgs)

        Property Id() As Integer
        Property Name() As String
        Property Description() As String
        Property SapPath() As SapMessageAsSapObject
        ReadOnly Property SapPathObjectPath As String
        Property Path() As PathIO
        Property SapDeviceIoPath() As SapMessageAsSapObject
        Property RoutingDevice() As IPcpSapDevice
        Sub ProcessSapIoMessage(ByVal message As SapMessage)

    End Interface
End Namespace
