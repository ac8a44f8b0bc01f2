Namespace Sap2
    ''' <summary>
    ''' What an operation needs: reading, setting a property, or creating and removing objects.
    ''' </summary>
    Public Enum SapUserSecurityLevels
        [ReadOnly] = SapUsers.Security.AccessOptions.ReadOnly
        EditProperty = SapUsers.Security.AccessOptions.EditProperty
        Create = SapUsers.Security.AccessOptions.Create
    End Enum

End Namespace
