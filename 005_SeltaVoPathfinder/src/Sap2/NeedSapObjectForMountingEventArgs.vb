' Bundles the path of an object to be mounted, the object that asks for the mount, and a flag
' marking whether the request only goes to a pending list.
Namespace Sap2
Public Class NeedSapObjectForMountingEventArgs
	Inherits EventArgs
    Public Property ObjectPath As String
    Public Property MountRequestingObject As ISapObject
    Public Property OnlyAddToPending As Boolean

    Public Sub New(objectPath As String, mountRequestingObject As ISapObject, onlyAddToPending As Boolean)
        Me.ObjectPath = objectPath
        Me.MountRequestingObject = mountRequestingObject
        Me.OnlyAddToPending = onlyAddToPending
    End Sub
End Class
End Namespace
