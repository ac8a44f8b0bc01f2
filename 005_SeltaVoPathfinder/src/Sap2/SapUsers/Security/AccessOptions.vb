Namespace Sap2.SapUsers.Security
    ''' <summary>
    ''' Access to a path. Below ReadOnly nothing is allowed; the values from ReadOnly up match
    ''' SapUserSecurityLevels.
    ''' </summary>
    Public Enum AccessOptions
        Undefined = 0
        NoAccess = 1
        [ReadOnly] = 2
        EditProperty = 3
        Create = 4
        FullAccess = 5
    End Enum

End Namespace
