Imports System.Net
Imports SeltaVo.Pathfinder.PCPConversion
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' The host's part for the PCP emulator: a SAP client to the core server, the emulator with its
''' listener on it, and the login; once the login is accepted, the user's security, the sync and
''' the ready state are asked for, and the emulator listens for PCP clients when Ready.
''' Usage: PcpEmulator.exe [core ip[:port]] [user] [password] [listen port] [listen address];
''' 127.0.0.1:9600, Admin, Admin, 5200 and all interfaces when not given. A refused login ends it (exit code 1).
''' </summary>
Public Module EmulatorStart

    Public Function Start(coreEndpoint As String, user As String, password As String, listenPort As Integer, Optional listenAddress As IPAddress = Nothing) As PathfinderClassicEmulatorWithListener
        Dim home As IPEndPoint = SeltaVo.Pathfinder.File.MasterSettings.GetEndpoint(coreEndpoint)
        If home Is Nothing Then Throw New ArgumentException("Not an endpoint (ip[:port]): " & coreEndpoint)
        Dim client As New SapClient(home.Address, home.Port, New SapProtocolSettings())
        Dim emulator As New PathfinderClassicEmulatorWithListener(client, If(listenAddress, IPAddress.Any), listenPort)
        AddHandler emulator.LoginAcceptedChanged, Sub(sender, e)
                                                      If e.Accepted Then
                                                          emulator.RequestUserSecurity(user)
                                                          emulator.StartSync()
                                                          emulator.SyncReadyForClientsState()
                                                      Else
                                                          Console.WriteLine("Login refused.")
                                                          Environment.Exit(1)
                                                      End If
                                                  End Sub
        client.ConnectBlocking()
        emulator.SubmitLogin(user, password)
        Return emulator
    End Function

    Sub Main(args() As String)
        Dim endpoint As String = If(args.Length > 0, args(0), "127.0.0.1:9600")
        Dim port As Integer = If(args.Length > 3, CInt(args(3)), 5200)
        Dim emulator As PathfinderClassicEmulatorWithListener = Start(endpoint, If(args.Length > 1, args(1), "Admin"), If(args.Length > 2, args(2), "Admin"), port, If(args.Length > 4, IPAddress.Parse(args(4)), Nothing))
        AddHandler emulator.ReadyStateChanged, Sub(sender, e) If e.ReadyState Then Console.WriteLine("Ready; PCP clients on port {0}. Ctrl-C stops it.", port)
        Dim stopped As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub
        stopped.WaitOne()
        emulator.Dispose()
        Environment.Exit(0)
    End Sub

End Module
