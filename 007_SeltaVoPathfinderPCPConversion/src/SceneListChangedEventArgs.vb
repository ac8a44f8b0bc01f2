' Event data giving the scene that was added or removed and the kind of list change.
Imports System.ComponentModel
Imports SeltaVo.Pathfinder.PCPConversion.Scenes


Public Class SceneListChangedEventArgs
    Inherits EventArgs

    Public Sub New(addedOrRemoved As Scene,
                   changeType As ListChangedType)
        Me.AddedOrRemoved = addedOrRemoved
        Me.ChangeType = changeType
    End Sub

    Public Property AddedOrRemoved As Scene

    Public Property ChangeType As ListChangedType

End Class
