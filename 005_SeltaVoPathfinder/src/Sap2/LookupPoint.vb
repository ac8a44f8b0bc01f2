' Bundles an ISapObject with three path strings: a diversion object path, the object path text and
' a mount point path. The one constructor sets all four together and does no checking.
Namespace Sap2
    Public Class LookupPoint
        Public Property LookupObject As ISapObject
        Public Property DiversionObjectPath As String
        Public Property ObjectPathText As String
        Public Property MountPointPath As String

        Public Sub New(lookupObject As ISapObject, diversionObject As String, objectPathText As String, mountPointPath As String)
            Me.LookupObject = lookupObject
            ' The parameter named diversionObject is stored as DiversionObjectPath.
            Me.DiversionObjectPath = diversionObject
            Me.ObjectPathText = objectPathText
            Me.MountPointPath = mountPointPath
        End Sub

    End Class
End Namespace
