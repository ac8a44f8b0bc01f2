' Defines a router as a SAP object that also tracks sync state. It owns lists of sources and
' destinations that can be found by id or PathIO, and it raises events when I/O or the router
' definition changes or new I/O appears. Route status is synced either for one destination or for
' all of them, and SAP router messages come in through ProcessSapRouterMessage. Each Get_hdrSToC_
' function builds the PcpCommand reply for the PcpServerToClientCommands member of the same name.
' Get_hdrCToS_getLocationDetails turns the client command passed to it into a reply command.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.PCPConversion.Command
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.Events

Namespace Routers

    Public Interface IRouter
        Inherits ISapObject, ISyncState

        Property RouterId() As Integer
        Property RouterName() As String
        Property RouterDescription() As String
        ReadOnly Property IsVirtual() As Boolean
        ReadOnly Property HasMeters() As Boolean
        ReadOnly Property HasGpio() As Boolean
        ReadOnly Property IsGpioByPin() As Boolean
        ReadOnly Property CanLock As Boolean
        ReadOnly Property SystemIoType() As SystemIoTypes

        ReadOnly Property Sources() As SapObjectList(Of ISource)
        ReadOnly Property Destinations() As SapObjectList(Of IDestination)

        Event RouterIoChanged As EventHandler(Of RouterIoChangedEventArgs)
        Event RouterDefinitionChanged As EventHandler(Of RouterDefinitionChangedEventArgs)
        Event IoAdded As EventHandler(Of IoAddedEventArgs)
        Event NewIoNeedsDevice As EventHandler(Of IoAddedEventArgs)

        Sub AddSource(ByVal source As ISource)
        Sub AddDestination(ByVal destination As IDestination)

        Sub RemoveSource(ByVal source As ISource)
        ''' <summary>
        ''' Each removal has two overloads, one taking the object and one taking its integer id.
        ''' GetSourceRoutedToDestination follows the same pattern below.
        ''' </summary>
        Sub RemoveSource(ByVal sourceId As Integer)
        Sub RemoveDestination(ByVal destination As IDestination)
        Sub RemoveDestination(ByVal destinationId As Integer)

        Sub RemoveIo(ByVal message As SapMessage)

        Sub SyncAllRouteStats()
        Sub SyncRouteStat(ByVal destination As IDestination)

        Function GetAllSources() As IList(Of ISource)
        Function GetAllDestinations() As IList(Of IDestination)

        Function GetSourceRoutedToDestination(ByVal destinationId As Integer) As ISource
        Function GetSourceRoutedToDestination(ByVal destination As IDestination) As ISource

        Function GetSource(ByVal sourceId As Integer) As ISource
        Function GetSource(ByVal sourcePath As PathIO) As ISource

        Function GetDestination(ByVal destinationId As Integer) As IDestination

        Function GetDestination(ByVal destinationPath As PathIO) As IDestination
        ''' <summary>
        ''' Unlike the PathIO lookups above, this one takes a plain string path. It returns a list
        ''' typed as IIO, so the list can hold sources and destinations together.
        ''' </summary>
        Function GetDeviceIos(ByVal path As String) As IList(Of IIO)


        Function ConvertSource(ByVal source As ISource) As ISource
        Function ConvertDestination(ByVal destination As IDestination) As IDestination

        Function Get_hdrSToC_PatchColNames() As PcpCommand
        Function Get_hdrSToC_PatchNames() As PcpCommand
        Function Get_hdrSToC_PatchStats() As PcpCommand
        Function Get_hdrCToS_getLocationDetails(ByVal command As PcpCommand) As PcpCommand

        Sub BackgroundSyncRouter()
        Sub ProcessSapRouterMessage(ByVal sapMessage As SapMessage)
    End Interface


End Namespace
