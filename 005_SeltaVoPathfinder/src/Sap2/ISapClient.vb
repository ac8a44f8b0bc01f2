Namespace Sap2

    Public Interface ISapClient
        Inherits Pathfinder.Lwcp.ILwcpClient
        Inherits IStringProtocolClient

        ReadOnly Property Settings As SapProtocolSettings
        Sub Submit_Message(message As SapMessage)

        ''' <summary>
        ''' Authenticated is read-only. Change it only through SetAuthentication.
        ''' </summary>
        ReadOnly Property Authenticated As Boolean
        ReadOnly Property LockedSystemItems As SapMessage
        ''' <summary>
        ''' Takes the flag, username and user security in one call, so all three are supplied
        ''' together.
        ''' </summary>
        Sub SetAuthentication(authenticationValue As Boolean, username As String, security As Pathfinder.Sap2.SapUsers.Security.IUserSecurity)

    End Interface
End Namespace
