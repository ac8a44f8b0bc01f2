Namespace Scenes
''' <summary>
''' Event data naming the scene and the item that was added to it.
''' </summary>
Public Class SceneItemAddedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both backing fields are written only through the property setters, including from the
    ''' constructor.
    ''' </summary>
    Private _AddedSceneItem As ISceneItem
    Private _SceneAddedTo As Scene

    Public Property AddedSceneItem As ISceneItem
        Get
            Return _AddedSceneItem
        End Get
        Set(value As ISceneItem)
            _AddedSceneItem = value
        End Set
    End Property

    Public Property SceneAddedTo As Scene
        Get
            Return _SceneAddedTo
        End Get
        Set(value As Scene)
            _SceneAddedTo = value
        End Set
    End Property

    ''' <summary>
    ''' The scene comes first and the item second. Both setters are public, so any handler that
    ''' receives these args can replace either value after construction.
    ''' </summary>
    Public Sub New(sceneAddedToValue As Scene, addedSceneItemValue As ISceneItem)
        SceneAddedTo = sceneAddedToValue
        AddedSceneItem = addedSceneItemValue
    End Sub
End Class
End Namespace
