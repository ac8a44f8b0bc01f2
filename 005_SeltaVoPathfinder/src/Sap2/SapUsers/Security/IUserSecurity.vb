Namespace Sap2.SapUsers.Security
    ''' <summary>
    ''' The access rights of one user, by object path.
    ''' </summary>
    Public Interface IUserSecurity
        Inherits Clustering.IClusterItem
        ReadOnly Property Name As String
        Property IsAdmin As Boolean
        Property SecurityPaths As String
        Sub AddChangePath(ByVal path As String, ByVal access As AccessOptions)
        Sub RemovePath(ByVal path As String)
        Sub ClearPaths()
        Sub RemoveUserSecurity()
        ''' <summary>
        ''' Returns the access at path. Undefined and NoAccess allow nothing, and from ReadOnly
        ''' upward the values equal SapUserSecurityLevels, so a result can be compared directly with
        ''' the level an operation needs.
        ''' </summary>
        Function GetSecurity(ByVal path As String) As AccessOptions
        Event SecurityChanged As EventHandler(Of EventArgs)
    End Interface
End Namespace
