' A scene item for one route. It gives the source and destination both as PathIO and as classic
' integer ids, along with the router id and a Boolean lock flag.
Namespace Scenes
    Public Interface IRouteSceneItem
        Inherits ISceneItem

        ReadOnly Property RouteSourcePath() As PathIO
        ReadOnly Property RouteDestinationPath() As PathIO
        Property RouteSourceClassicId() As Integer
        Property RouteDestinationClassicId() As Integer
        Property RouterId() As Integer
        ReadOnly Property LockState() As Boolean

    End Interface
End Namespace
