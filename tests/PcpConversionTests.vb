Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SeltaVo.Pathfinder.PCPConversion

Public Class PcpConversionTests

    Private Shared ReadOnly sm_Tailer As String = Chr(3) & Chr(3)

    Private Shared Function Frame(command As Integer, routerId As String, sourceId As String, destinationId As String, data As String) As String
        Return Chr(2) & Chr(2) & Chr(command) & routerId & sourceId & destinationId & data & sm_Tailer
    End Function

    ''' <summary>
    ''' Reads from the stream until a whole frame has arrived.
    ''' </summary>
    Private Shared Function ReadFrame(stream As NetworkStream) As String
        Dim received As New StringBuilder
        Dim buffer(255) As Byte
        stream.ReadTimeout = 5000
        Do Until received.ToString.EndsWith(sm_Tailer)
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            If count = 0 Then Exit Do
            received.Append(Encoding.ASCII.GetString(buffer, 0, count))
        Loop
        Return received.ToString
    End Function

    Private Shared Function ClientCount(emulator As PathfinderClassicEmulator) As Integer
        Dim field = GetType(PathfinderClassicEmulator).GetField("cm_PcpClients", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(field.GetValue(emulator), IEnumerable).Cast(Of Object).Count
    End Function

    Private Shared Function StartEmulator(port As Integer) As PathfinderClassicEmulatorWithListener
        Dim emulator As New PathfinderClassicEmulatorWithListener(Nothing, IPAddress.Loopback, port)
        ' As a SAP "set PFCEmulator Ready=true" does: the listener starts on Ready.
        emulator.SetPropertyValueByName("Ready", "true")
        Return emulator
    End Function

    <Fact>
    Public Sub PcpCommand_FramesAndParses_KeepingAPartialFrame()
        Dim data As String = "Mic 1" & PcpCommand.sm_End255 & "Studio"
        Dim wire As String = New PcpCommand(PcpClientToServerCommands.hdrCToS_ChangeRoute, 3, 10, 300, data).ToString
        Assert.Equal(Frame(8, "0003", "000A", "012C", data), wire)

        Dim leftOver As String = Nothing
        Dim commands = PcpCommand.ParseMessage(wire & wire.Substring(0, 9), leftOver)
        Dim parsed As PcpCommand = Assert.Single(commands)
        Assert.Equal({8, 3, 10, 300}, {parsed.Command, parsed.RouterId, parsed.SourceId, parsed.DestinationId})
        Assert.Equal(data, parsed.Data)
        Assert.Equal(wire.Substring(0, 9), leftOver)

        commands = PcpCommand.ParseMessage(leftOver & wire.Substring(9), leftOver)
        Assert.Equal(300, Assert.Single(commands).DestinationId)
        Assert.Equal(String.Empty, leftOver)
    End Sub

    <Fact>
    Public Sub Listener_CarriesFramesBetweenClientAndEmulator()
        Using emulator = StartEmulator(30711), client As New TcpClient
            client.Connect(IPAddress.Loopback, 30711)
            Dim stream = client.GetStream
            ' A ping in two pieces: the client keeps the first piece until the rest arrives.
            Dim ping As Byte() = Encoding.ASCII.GetBytes(Frame(PcpClientToServerCommands.hdrCToS_UserPanelPing, "0005", "0000", "0000", String.Empty))
            stream.Write(ping, 0, 6)
            stream.Flush()
            Threading.Thread.Sleep(100)
            stream.Write(ping, 6, ping.Length - 6)

            Assert.Equal(Frame(PcpServerToClientCommands.hdrSToC_IsAliveResponse, "0005", "0000", "0000", String.Empty), ReadFrame(stream))
        End Using
    End Sub

    <Fact>
    Public Sub Emulator_DropsAClientThatDisconnects()
        Using emulator = StartEmulator(30712)
            Using client As New TcpClient
                client.Connect(IPAddress.Loopback, 30712)
                Dim ping As Byte() = Encoding.ASCII.GetBytes(Frame(PcpClientToServerCommands.hdrCToS_UserPanelPing, "0001", "0000", "0000", String.Empty))
                client.GetStream.Write(ping, 0, ping.Length)
                ReadFrame(client.GetStream)
                Assert.Equal(1, ClientCount(emulator))
            End Using
            Dim waited As Integer = 0
            Do While ClientCount(emulator) > 0 AndAlso waited < 5000
                Threading.Thread.Sleep(20)
                waited += 20
            Loop
            Assert.Equal(0, ClientCount(emulator))
        End Using
    End Sub

End Class
