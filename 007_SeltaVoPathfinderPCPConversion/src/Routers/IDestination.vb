' Extends IIO with what is routed to a destination: the current source as a name, SAP path, PathIO
' and id. It also has a lock state and a read-only Locked flag, and builds a status string for a
' given source.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers
    Public Interface IDestination
        Inherits IIO
        Property CurrentSource() As String
        Property CurrentSourceSapPath() As SapMessageAsSapObject
        Property CurrentSourcePath() As PathIO
        Property CurrentSourceId() As Integer
        Property LockState() As RoutableLockStates
        ReadOnly Property Locked() As Boolean

        Function GetStatString(source As ISource) As String
    End Interface
End Namespace
