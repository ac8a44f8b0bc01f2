' Builds a route entry for a scene from a SapMessage describing a routing destination. The
' constructor works out the router id from the first two path segments and the destination path
' from the object id. It takes the current source either from a CurrentSourcePath property or from
' a CurrentSource number on stream destinations. The paths are fixed once constructed: they have
' no setters and the by-name setter ignores every update. The by-name getter exposes the route
' fields and defers other names to SceneItem.
Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Internal.Routing

Namespace Scenes
Public Class RouteSceneItem
    Inherits SceneItem
    Implements IRouteSceneItem

    ''' <summary>
    ''' The name strings that GetPropertyValueByName matches case-insensitively.
    ''' </summary>
    Public Shared sm_RouteSourcePath_PropertyName As String = "RouteSourcePath"
    Public Shared sm_RouteDestinationPath_PropertyName As String = "RouteDestinationPath"
    Public Shared sm_RouteSourceClassicId_PropertyName As String = "RouteSourceClassicId"
    Public Shared sm_RouteDestinationClassicId_PropertyName As String = "RouteDestinationClassicId"
    Public Shared sm_RouterId_PropertyName As String = "RouterId"
    Public Shared sm_LockState_PropertyName As String = "LockState"

    Private m_RouteSourcePath As PathIO
    Private m_RouteDestinationPath As PathIO
    Private m_RouteSourceClassicId As Integer
    Private m_RouteDestinationClassicId As Integer
    Private m_RouterId As Integer

    ''' <summary>
    ''' Falls back to a new empty PathIO only if the read lock could not be taken.
    ''' </summary>
    Public ReadOnly Property RouteSourcePath As PathIO Implements IRouteSceneItem.RouteSourcePath
        Get
            Dim returnValue As New PathIO()
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_RouteSourcePath
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
    End Property

    Public ReadOnly Property RouteDestinationPath As PathIO Implements IRouteSceneItem.RouteDestinationPath
        Get
            Dim returnValue As New PathIO()
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_RouteDestinationPath
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
    End Property

    Public Property RouteSourceClassicId As Integer Implements IRouteSceneItem.RouteSourceClassicId
        Get
            Dim returnValue As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_RouteSourceClassicId
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_RouteSourceClassicId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property RouteDestinationClassicId As Integer Implements IRouteSceneItem.RouteDestinationClassicId
        Get
            Dim returnValue As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_RouteDestinationClassicId
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_RouteDestinationClassicId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property RouterId As Integer Implements IRouteSceneItem.RouterId
        Get
            Dim returnValue As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_RouterId
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_RouterId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always reports unlocked.
    ''' </summary>
    Public ReadOnly Property LockState As Boolean Implements IRouteSceneItem.LockState
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Every exit path leaves both paths set: an empty PathIO is used when none is found, classic
    ''' ids become -99, and a router id that is still zero becomes -99.
    ''' </summary>
    Public Sub New(ByVal orderIndex As Integer, ByVal changeMessage As SapMessage)
        MyBase.New(orderIndex, changeMessage)
        Dim updatedDestinationPath As New PathIO
        Dim foundValidDestinationPath As Boolean = False
        Dim intDestinationPath As Integer
        Dim sapObjectId As String = changeMessage.GetMessageObjectId()
        Dim enumeratedPath As IList(Of String) = changeMessage.GetEnumeratedObjectPath(False)
        ' A message with the path's first two segments is built only to read the object id they
        ' name. For example, if that id is "2", RouterId becomes 2.
        If enumeratedPath.Count > 1 Then
            Dim routerIdMessage As New SapMessage(SapMessage.Operations.Indi, enumeratedPath(0) + SapMessage.GetObjectSeparator + enumeratedPath(1), Nothing, Nothing)
            Dim tempRouterPath As String = routerIdMessage.GetMessageObjectId
            Dim intRouterId As Integer
            If Integer.TryParse(tempRouterPath, intRouterId) Then
                m_RouterId = intRouterId
            End If
        End If

        ' A numeric object id, for example "14" under router "2", becomes a virtual destination
        ' through CreateVirtualDestinationPath("2", "14"), but only when the path has more than
        ' two segments. A non-numeric id must itself parse as a PathIO.
        If Integer.TryParse(sapObjectId, intDestinationPath) Then
            If enumeratedPath.Count > 2 Then
                Dim routerIdMessage As New SapMessage(SapMessage.Operations.Indi, enumeratedPath(0) + SapMessage.GetObjectSeparator + enumeratedPath(1), Nothing, Nothing)
                Dim tempRouterPath As String = routerIdMessage.GetMessageObjectId
                Dim intRouterId As Integer
                If Integer.TryParse(tempRouterPath, intRouterId) Then
                    updatedDestinationPath = RoutingDestination.CreateVirtualDestinationPath(intRouterId.ToString, intDestinationPath.ToString)
                    foundValidDestinationPath = True
                End If
            End If
        Else
            If PathIO.TryParse(sapObjectId, updatedDestinationPath) Then
                foundValidDestinationPath = True
            End If
        End If

        Dim source As New PathIO
        ' No source is looked up without a valid destination, so the source stays an empty PathIO.
        If foundValidDestinationPath Then
            Dim propertyDictionary As Dictionary(Of String, SapMessageProperty) = changeMessage.GetPropertyList()
            If propertyDictionary.ContainsKey("CurrentSourcePath") Then
                ' An unparsable CurrentSourcePath gives an empty source rather than a partly
                ' filled one.
                If Not PathIO.TryParse(propertyDictionary("CurrentSourcePath").Value, source) Then
                    source = New PathIO()
                End If
            ElseIf propertyDictionary.ContainsKey("CurrentSource") AndAlso updatedDestinationPath.IoType = PathIO.PathIOType.STREAM_PATH Then
                source = RoutingSource.CreateVirtualSourcePath(updatedDestinationPath.Level, propertyDictionary("CurrentSource").Value)
            End If
        End If

        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_RouteDestinationPath = updatedDestinationPath
            m_RouteSourcePath = source
            m_RouteDestinationClassicId = -99
            m_RouteSourceClassicId = -99
            ' A router id of zero is treated as unknown and stored as -99, the same marker the
            ' classic ids use.
            If m_RouterId = 0 Then
                m_RouterId = -99
            End If
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Route fields cannot be changed by name, so no property is ever reported as changed.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim returnValues As New List(Of String)
        Return returnValues
    End Function

    ''' <summary>
    ''' Integer and Boolean values never come back as Nothing, so only unmatched names, or a path
    ''' field that is Nothing, reach the SceneItem lookup.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
        Dim returnValue As Object = Nothing
        If String.Equals(PropertyName, sm_RouteSourcePath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = RouteSourcePath
        ElseIf String.Equals(PropertyName, sm_RouteDestinationPath_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = RouteDestinationPath
        ElseIf String.Equals(PropertyName, sm_RouteSourceClassicId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = RouteSourceClassicId
        ElseIf String.Equals(PropertyName, sm_RouteDestinationClassicId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = RouteDestinationClassicId
        ElseIf String.Equals(PropertyName, sm_RouterId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = RouterId
        ElseIf String.Equals(PropertyName, sm_LockState_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = LockState
        End If

        If returnValue Is Nothing Then returnValue = MyBase.GetPropertyValueByName(PropertyName)
        Return returnValue
    End Function


End Class
End Namespace
