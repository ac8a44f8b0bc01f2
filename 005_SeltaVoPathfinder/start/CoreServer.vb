Imports System.Net
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.DeviceManagement.Devices.TORVAVO
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' The start of the core server: a PathfinderCore with the Devices and Users managers, listening
''' for SAP clients on TCP until it is stopped (Ctrl-C).
''' Usage: PathfinderCoreServer.exe [ip[:port]] [data directory] [routing data file]; 127.0.0.1:9600
''' and a "data" folder beside the program when not given. With a routing data file, the routing
''' server's stand-in (stubs/RoutingCore) adds its managers (Routers, Scenes, ...) from that file.
''' </summary>
Public Module CoreServer

    Public Const DEFAULT_ENDPOINT As String = "127.0.0.1:9600"

    ''' <summary>
    ''' Creates the core with its managers and a started TCP listener on endpoint ("ip[:port]").
    ''' </summary>
    Public Function Start(Optional endpoint As String = DEFAULT_ENDPOINT, Optional dataDirectory As String = Nothing, Optional routingData As String = Nothing) As PathfinderCore
        If Not String.IsNullOrEmpty(dataDirectory) Then File.MasterSettings.sm_DefaultDatabaseDirectory = dataDirectory
        System.IO.Directory.CreateDirectory(File.MasterSettings.sm_DefaultDatabaseDirectory)
        Dim listenOn As IPEndPoint = File.MasterSettings.GetEndpoint(endpoint)
        If listenOn Is Nothing Then Throw New ArgumentException("Not an endpoint (ip[:port]): " & endpoint)

        Dim core As New PathfinderCore()
        Dim devices As New DeviceManager()
        core.AddManagers(devices, New SapUsers.SapUserList())
        If Not String.IsNullOrEmpty(routingData) Then
            For Each manager As RoutingCore.StandInManager In RoutingCore.StandInManager.Load(routingData)
                ' The routing server's devices go into the core's own Devices manager.
                If manager.GetSapObjectName = devices.GetSapObjectName Then
                    For Each device As RoutingCore.StandInObject In manager.GetSapSubObjects(False, False)
                        devices.TryAdd(device, Nothing)
                    Next
                Else
                    core.AddManagers(manager)
                    core.Interpreter.AddIntercept("^(init|create|del|nuke) " & manager.GetSapObjectName & "#0\.", AddressOf manager.InitOrDelete)
                End If
            Next
        End If
        core.AddListener(listenOn, Nothing, autostart:=True)
        Return core
    End Function

    Sub Main(args() As String)
        Dim endpoint As String = If(args.Length > 0, args(0), DEFAULT_ENDPOINT)
        Dim core As PathfinderCore = Start(endpoint, If(args.Length > 1, args(1), Nothing), If(args.Length > 2, args(2), Nothing))
        Console.WriteLine("SAP server on {0}, data in {1}; Ctrl-C stops it.", endpoint, File.MasterSettings.sm_DefaultDatabaseDirectory)

        Dim stopped As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub
        stopped.WaitOne()
        core.StopListeners()
        Environment.Exit(0)
    End Sub

End Module
