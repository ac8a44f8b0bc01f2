Imports System.Net

Namespace File
    ''' <summary>
    ''' Process-wide settings of the core: the data directory (which holds .htpasswd,
    ''' clusterpw.txt, usersecurity.db3, the user menus and the backups), the node's addresses and
    ''' the master listening port. The start of a server points sm_DefaultDatabaseDirectory at a
    ''' writable folder before it creates its managers.
    ''' </summary>
    Public NotInheritable Class MasterSettings

        Public Const DEFAULT_SAP_PORT As Integer = 9600

        Public Shared sm_EnvironmentIsLinux As Boolean = (Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX)

        Public Shared sm_DefaultDatabaseDirectory As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

        Public Shared ReadOnly Property sm_BackupsFolder As String
            Get
                Return System.IO.Path.Combine(sm_DefaultDatabaseDirectory, "backups")
            End Get
        End Property

        Public Shared ReadOnly Property sm_Default_NavBar_Path As String
            Get
                Return System.IO.Path.Combine(sm_DefaultDatabaseDirectory, "navbar.txt")
            End Get
        End Property

        Public Shared ReadOnly Property sm_Default_User_NavBar_Folder As String
            Get
                Return System.IO.Path.Combine(sm_DefaultDatabaseDirectory, "usermenus")
            End Get
        End Property

        Public Shared sm_MasterListenPort As Integer = DEFAULT_SAP_PORT
        Public Shared sm_MasterListenPortSet As Boolean = False

        ''' <summary>
        ''' This node's address on the audio network and on the office network; empty when unknown.
        ''' </summary>
        Public Shared AxiaIP As String = String.Empty
        Public Shared OfficeIp As String = String.Empty
        Public Shared LocalHostName As String = Dns.GetHostName()

        ''' <summary>
        ''' Reads "ip" or "ip:port" (port 9600 when none is given); Nothing when the text is neither.
        ''' </summary>
        Public Shared Function GetEndpoint(text As String) As IPEndPoint
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim parts() As String = text.Trim().Split(":"c)
            Dim address As IPAddress = Nothing
            Dim port As Integer = DEFAULT_SAP_PORT
            If parts.Length > 2 OrElse Not IPAddress.TryParse(Net.IpExtensions.CleanIpString(parts(0)), address) Then Return Nothing
            If parts.Length = 2 AndAlso Not (Integer.TryParse(parts(1), port) AndAlso port > 0 AndAlso port <= 65535) Then Return Nothing
            Return New IPEndPoint(address, port)
        End Function

    End Class
End Namespace
