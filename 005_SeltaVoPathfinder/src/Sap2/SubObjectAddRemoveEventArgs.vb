' Describes a sub-object that was added or removed, together with the list of objects on its path.
' CopyAndAppendObjectPath returns a copy with the given object put at the front of ObjectPath, so
' each caller gets its own list and the source args stay unchanged. Mount-point data travels with
' every copy.
Namespace Sap2
Public Class SubObjectAddRemoveEventArgs
	Inherits EventArgs
    Public Property ObjectPath As List(Of ISapObject)
    Public Property AddedOrRemoved As ISapObject
    Public Property DiversionObject As IDivertsToDeviceBranch
    Public Property OriginatingData As Object

    Public Property MountPointPath As String
    Public Property MountPointLevel As Integer

    Public Sub New(addedOrRemoved As ISapObject, objectPath As List(Of ISapObject), diversionObject As IDivertsToDeviceBranch, originatingData As Object)
        Me.ObjectPath = objectPath
        Me.AddedOrRemoved = addedOrRemoved
        Me.DiversionObject = diversionObject
        Me.OriginatingData = originatingData
        ' A level of -1 and an empty path mean no mount point is recorded yet; Copy carries both
        ' values over unchanged.
        MountPointLevel = -1
        MountPointPath = String.Empty
    End Sub

    Public Function CopyAndAppendObjectPath(currentObject As ISapObject) As SubObjectAddRemoveEventArgs
        Return CopyAndAppendObjectPath(Me, currentObject)
    End Function

    Public Function Copy() As SubObjectAddRemoveEventArgs
        Return Copy(Me)
    End Function

    Public Shared Function Copy(eventArgs As SubObjectAddRemoveEventArgs) As SubObjectAddRemoveEventArgs
        ' ToList builds a new list, so inserting into the copy cannot alter the source's path,
        ' though the listed objects themselves are shared.
        Dim pathCopy = eventArgs.ObjectPath.ToList()
        Dim newEventArgs As New SubObjectAddRemoveEventArgs(eventArgs.AddedOrRemoved, pathCopy, eventArgs.DiversionObject, eventArgs.OriginatingData)
        newEventArgs.MountPointPath = eventArgs.MountPointPath
        newEventArgs.MountPointLevel = eventArgs.MountPointLevel
        Return newEventArgs
    End Function

    Public Shared Function CopyAndAppendObjectPath(eventArgs As SubObjectAddRemoveEventArgs, currentObject As ISapObject) As SubObjectAddRemoveEventArgs
        Dim newEventArgs = eventArgs.Copy()
        ' The current object goes to index 0, so the path reads from the outermost object inward.
        newEventArgs.ObjectPath.Insert(0, currentObject)

        ' Once MountPointPath is set, each append adds one to the level, e.g. 0 becomes 1 and then
        ' 2; with an empty path the level stays at -1.
        If newEventArgs.MountPointPath <> String.Empty Then : newEventArgs.MountPointLevel += 1
        End If
        Return newEventArgs
    End Function
End Class
End Namespace
