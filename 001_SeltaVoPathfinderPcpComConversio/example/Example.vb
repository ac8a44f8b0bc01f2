Imports SeltaVo.Pathfinder.PcpComConversion

''' <summary>
''' Does the COM host's part: creates the connector by its ProgId, adds the servers, starts hunting,
''' prints the events, and sends a PCP login once connected. Further lines typed are commands:
''' a PCP frame written with ^B for 02 and ^C for 03, or "add|remove|connect ip", "clear",
''' "stop", "next", "disconnect", "shutdown".
''' Usage: PcpConnectorExample.exe user password server [server ...]
''' </summary>
Module Example

    Private WithEvents Connector As PcpConnector
    Private User As String
    Private Password As String

    Sub Main(args() As String)
        User = args(0)
        Password = args(1)
        ' No COM here: CreateObject makes the class of the program whose ProgId fits.
        Connector = CreateObject("SeltaVo.PcpConnector")
        For Each server In args.Skip(2)
            Connector.AddServerToHunt(server)
        Next
        Connector.StartHunting(User, Password)

        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Dim words = line.Split(" "c)
            Select Case words(0)
                Case "add" : Connector.AddServerToHunt(words(1))
                Case "remove" : Connector.RemoveServerFromHunt(words(1))
                Case "clear" : Connector.ClearServerHuntList()
                Case "connect" : Connector.StartConnect(words(1), User, Password)
                Case "disconnect" : Connector.Disconnect()
                Case "stop" : Connector.StopHunting()
                Case "next" : Connector.ForceNextHunt()
                Case "shutdown" : Connector.ShutDown()
                Case Else : Connector.SendPcpMessageToCore(line.Replace("^B", Chr(2)).Replace("^C", Chr(3)))
            End Select
            line = Console.ReadLine()
        Loop
        Connector.ShutDown()
        Environment.Exit(0)
    End Sub

    Private Function Shown(text As String) As String
        Return text.Replace(Chr(2), "^B").Replace(Chr(3), "^C")
    End Function

    ''' <summary>
    ''' A PCP login: RequestLogin (40) with the user and password.
    ''' </summary>
    Private Sub Connector_ConnectedChanged(connected As Boolean) Handles Connector.ConnectedChanged
        Console.WriteLine("ConnectedChanged {0}", connected)
        If connected Then Connector.SendPcpMessageToCore(Chr(2) & Chr(2) & Chr(40) & "000000000000" & User & Chr(30) & Chr(30) & Password & Chr(3) & Chr(3))
    End Sub

    Private Sub Connector_HuntSwitched(ip As String, name As String) Handles Connector.HuntSwitched
        Console.WriteLine("HuntSwitched {0} {1}", ip, name)
    End Sub

    Private Sub Connector_MessageToClient(message As String) Handles Connector.MessageToClient
        Console.WriteLine("MessageToClient {0}", Shown(message))
    End Sub

    Private Sub Connector_DebugMessage(message As String) Handles Connector.DebugMessage
        Console.WriteLine("DebugMessage {0}", message)
    End Sub

End Module
