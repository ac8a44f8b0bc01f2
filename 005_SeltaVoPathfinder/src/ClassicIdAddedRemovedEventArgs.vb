''' <summary>
''' Event data in public fields: the router, classic I/O name, direction flag and object path of an
''' entry that ClassicIoDictionary added or removed.
''' </summary>
Public Class ClassicIdAddedRemovedEventArgs
    Inherits EventArgs
    Public RouterId As String
    Public ClassicIo As String
    Public IsDest As Boolean
    Public ObjectPath As String
    Public Sub New(routerId As String, classicIo As String, isDest As Boolean, objectPath As String)
        Me.RouterId = routerId
        Me.ClassicIo = classicIo
        Me.IsDest = isDest
        Me.ObjectPath = objectPath
    End Sub
End Class
