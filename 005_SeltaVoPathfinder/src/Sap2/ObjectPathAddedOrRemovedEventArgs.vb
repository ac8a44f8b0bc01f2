' Describes one object path that was added or removed. It carries the item at that path, the data
' that caused the change, and whether the path is cluster-hidden or mounted. The constructor sets
' all five values together.
Imports SeltaVo.Pathfinder.Clustering

Namespace Sap2
Public Class ObjectPathAddedOrRemovedEventArgs
	Inherits EventArgs
    Public Property ObjectPath As String
    Public Property IsClusterHide As Boolean
    Public Property Item As ISapObject
    Public Property OriginatingData As Object
    Public Property IsMountedObject As Boolean

    Public Sub New(objectPath As String, isClusterHide As Boolean, item As ISapObject, originatingData As Object, isMountedObject As Boolean)
        Me.ObjectPath = objectPath
        Me.IsClusterHide = isClusterHide
        Me.Item = item
        Me.OriginatingData = originatingData
        Me.IsMountedObject = isMountedObject
    End Sub
End Class
End Namespace
