Imports System.Net
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.InternalSap
Imports SeltaVo.Pathfinder.Sap2.SapUsers

''' <summary>
''' A SapInterpreter with the Devices and Users managers at its root, fed through the
''' in-process SAP link (SapInternalListener / SapInternalClient).
''' </summary>
<Collection("PathfinderCore data directory")>
Partial Public Class PathfinderSapTests

    ''' <summary>
    ''' The data directory (.htpasswd, usersecurity.db3) is process-wide, so these tests share one.
    ''' </summary>
    Private Shared ReadOnly sm_DataDir As String = CreateDataDir()

    ''' <summary>
    ''' Runs once, from the shared field initializer: it makes a fresh temp folder named with a
    ''' 32-hex-digit Guid, so parallel runs never share files, and points MasterSettings at it
    ''' before any Server or core is built.
    ''' </summary>
    Private Shared Function CreateDataDir() As String
        Dim dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "pf005-" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(dir)
        SeltaVo.Pathfinder.File.MasterSettings.sm_DefaultDatabaseDirectory = dir
        Return dir
    End Function

    ''' <summary>
    ''' An interpreter with Devices and Users at its root, and an in-process listener under a
    ''' unique id that hands each connection to the interpreter.
    ''' </summary>
    Private Class Server
        Public ReadOnly Interpreter As New SapInterpreter(AuthoritativeSource.Any)
        Public ReadOnly Users As SapUserList
        ''' <summary>
        ''' Each Server gets its own link id, so two servers in one test process never pick up each
        ''' other's clients.
        ''' </summary>
        Private ReadOnly m_Id As String = Guid.NewGuid().ToString("N")

        Public Sub New()
            ' Set again before the SapUserList is constructed, so the setting names the shared
            ' folder at that moment.
            SeltaVo.Pathfinder.File.MasterSettings.sm_DefaultDatabaseDirectory = sm_DataDir
            Users = New SapUserList()
            ' The order of these two Adds is the order of the root's children, which is why "get
            ' ." in GetAnswersIndi… expects its first line to start with Devices#0.
            Interpreter.SapDataRoot.Add(New DeviceManager())
            Interpreter.SapDataRoot.Add(Users)
            ' The listener is reachable only through m_Id, and every connection it reports is
            ' passed to the interpreter, which then answers that connection's messages.
            Dim listener As New SapInternalListener(m_Id, True)
            AddHandler listener.ConnectionEstablished, Sub(s, e) Interpreter.AddClient(e.Connection)
        End Sub

        Public Function Connect() As Peer
            ' The client finds this server's listener by the same m_Id.
            Dim peer As New Peer(New SapInternalClient(m_Id, "test"))
            ' The connection is made before the peer is returned, so a test can call Ask at once.
            peer.Client.ConnectBlocking()
            Return peer
        End Function
    End Class

    ''' <summary>
    ''' A connected client that keeps every line it receives.
    ''' </summary>
    Private Class Peer
        Public ReadOnly Client As SapInternalClient
        ''' <summary>
        ''' Filled from the MessageRx handler under a lock on the list itself.
        ''' </summary>
        Public ReadOnly Received As New List(Of String)

        Public Sub New(client As SapInternalClient)
            Me.Client = client
            AddHandler client.MessageRx, Sub(s, e)
                                             SyncLock Received
                                                 ' TrimEnd drops the trailing CRLF, so tests compare
                                                 ' bare lines.
                                                 Received.Add(e.Message.ToString().TrimEnd())
                                             End SyncLock
                                         End Sub
        End Sub

        ''' <summary>
        ''' Sends one line; the link is synchronous, so the replies are in when it returns.
        ''' </summary>
        Public Function Ask(line As String) As List(Of String)
            ' The count is taken before sending, so everything added after it is this message's
            ' reply: with 3 lines held and one reply, Skip(3) returns just that reply.
            Dim before As Integer = Received.Count
            Client.Submit_Message(SapMessage.Parse(line & vbCrLf))
            Return Received.Skip(before).ToList()
        End Function
    End Class

    <Fact>
    Public Sub MessageParsesAndPrintsBack()
        ' One line covers a quoted value with a space, a boolean, and the $ACK, $MAX_DEPTH and
        ' $LAST_UPDATE system items, the last one with a > comparison.
        Dim line As String = "set Users#0.SapUser#[a.b] Password=""x y"", IsAdmin=TRUE $ACK $MAX_DEPTH=-1 $LAST_UPDATE>2019-01-01T00:00:00.000+00:00"
        Dim message As SapMessage = SapMessage.Parse(line & vbCrLf)

        Assert.Equal("set", message.Operation)
        Assert.Equal({"Users#0", "SapUser#[a.b]"}, message.GetEnumeratedObjectPath(False))
        ' The key is lower case while the line says Password, so the property lookup matches
        ' without regard to case.
        Assert.Equal("x y", message.GetPropertyList()("password").Value)
        Assert.True(message.SystemItem_Ack)
        Assert.Equal(-1, message.SystemItem_MaxDepth)
        Assert.Equal("2019-01-01T00:00:00.000+00:00", message.SystemItem_LastUpdate)
        ' Printing the parsed message gives back the exact input, so quoting, case and item order
        ' all survive the round trip.
        Assert.Equal(line, message.ToMessageString().TrimEnd())
        ' A value with backslashes, as a UNC path, comes back whole.
        Dim unc As SapMessage = SapMessage.Parse("set Devices#0 " & New SapMessageProperty("Path", "\\server\share").ToString() & vbCrLf)
        ' The value is written by SapMessageProperty.ToString, so any escaping it applies to
        ' backslashes is undone by Parse.
        Assert.Equal("\\server\share", unc.GetPropertyList()("Path").Value)
    End Sub

    <Fact>
    Public Sub GetAnswersIndiWithDoneOnTheLastAndNoneWhenNothingMatches()
        ' A new Server per test keeps clients and subscriptions apart; only the data folder is
        ' shared.
        Dim peer = New Server().Connect()

        Assert.Equal({"indi Devices#0 Ping=Pong"}, peer.Ask("get Devices#0 Ping"))
        Assert.Equal({"indi Devices#0 AllServicesLoaded=True"}, peer.Ask("get Devices#0 AllServicesLoaded"))
        ' $MAX_DEPTH=2 limits how far down the tree is walked, and $DONE asks for the last reply
        ' to be marked.
        Dim tree = peer.Ask("get . $MAX_DEPTH=2 $DONE")
        Assert.True(tree.Count > 2)
        Assert.StartsWith("indi Devices#0", tree(0))
        Assert.EndsWith("$DONE", tree.Last())
        ' Only the final line may carry $DONE; every earlier line must be free of it.
        Assert.DoesNotContain(tree.Take(tree.Count - 1), Function(l) l.Contains("$DONE"))
        ' A path that names nothing gets the single reply "indi NONE", not an error.
        Assert.Equal({"indi NONE"}, peer.Ask("get Nowhere#1"))
    End Sub

    <Fact>
    Public Sub SetChangesTheValueAndAcksButLeavesReadOnlyProperties()
        Dim server As New Server()
        Dim peer = server.Connect()
        peer.Ask("init Users#0.SapUser username=carol, password=first")
        ' Single also checks that init made exactly one user named carol.
        Dim carol As SapUser = server.Users.Cast(Of SapUser).Single(Function(u) u.Username = "carol")

        ' With $ACK the reply echoes the path and the property that was set.
        Assert.Equal({"ack Users#0.SapUser#carol Password=second"}, peer.Ask("set Users#0.SapUser#carol Password=second $ACK"))
        Assert.True(carol.ValidatePassword("second"))
        Assert.False(carol.ValidatePassword("first"))

        ' Username cannot be changed: the set is dropped, and the user stays reachable under its
        ' old name.
        peer.Ask("set Users#0.SapUser#carol Username=mallory")
        Assert.Equal("carol", carol.Username)
        Assert.Single(peer.Ask("get Users#0.SapUser#carol Username"))
    End Sub

    <Fact>
    Public Sub SubscriberReceivesChangesUntilItUnsubscribes()
        Dim server As New Server()
        Dim setter = server.Connect()
        Dim watcher = server.Connect()
        setter.Ask("init Users#0.SapUser username=dave, password=first")
        watcher.Ask("sub Users#0.SapUser#dave")

        setter.Ask("set Users#0.SapUser#dave Password=second")
        ' Only the prefix is checked, because the value sent out is not the plain password;
        ' PathfinderServerTests sees a quoted $2y$ hash there.
        Assert.Contains(watcher.Received, Function(l) l.StartsWith("indi Users#0.SapUser#dave Password="))

        watcher.Ask("unsub Users#0.SapUser#dave")
        ' Because the in-process link is synchronous, anything pushed by the next set would
        ' already be in Received when Ask returns.
        Dim before As Integer = watcher.Received.Count
        setter.Ask("set Users#0.SapUser#dave Password=third")
        Assert.Equal(before, watcher.Received.Count)
    End Sub

    <Fact>
    Public Sub InitCreatesFromTheConstructorAndNukeRemoves()
        Dim server As New Server()
        Dim peer = server.Connect()
        Dim watcher = server.Connect()
        ' A subscription on Users#0 with $MAX_DEPTH=-1 is what lets the watcher see the new and
        ' led lines for users below it.
        watcher.Ask("sub Users#0 $MAX_DEPTH=-1")

        peer.Ask("create Users#0.SapUser username=erin, password=pw")
        Dim erin As SapUser = server.Users.Cast(Of SapUser).Single(Function(u) u.Username = "erin")
        Assert.True(erin.ValidatePassword("pw"))
        ' A created object is announced to subscribers with a new line carrying its properties.
        Assert.Contains(watcher.Received, Function(l) l.StartsWith("new Users#0.SapUser#erin Username=erin"))
        Assert.StartsWith("indi Users#0.SapUser#erin", peer.Ask("get Users#0.SapUser#erin").Single())

        peer.Ask("nuke Users#0.SapUser#erin")
        Assert.DoesNotContain(server.Users.Cast(Of SapUser), Function(u) u.Username = "erin")
        ' Removal is announced with a bare led line for the removed path.
        Assert.Contains("led Users#0.SapUser#erin", watcher.Received)
        Assert.Equal({"indi NONE"}, peer.Ask("get Users#0.SapUser#erin"))
    End Sub

    <Fact>
    Public Sub UnknownOperationIsAnErrorAndClientsThatMustLogInGetLoginNone()
        Dim server As New Server()
        ' An unknown operation is answered with an error naming it in $OP and the reason in
        ' $STATUS.
        Assert.Equal({"error Devices#0 $OP=frob $STATUS=""Unsupported Operation."""}, server.Connect().Ask("frob Devices#0"))

        ' Over TCP, a peer that is not this host (127.0.0.2) must log in first.
        Dim port As Integer = FreePort()
        Dim listener As New SeltaVo.Pathfinder.Net.Sap2.SapTcpListener(IPAddress.Loopback, port)
        ' TCP connections are given to the same interpreter as the in-process ones.
        AddHandler listener.ConnectionEstablished, Sub(s, e) server.Interpreter.AddClient(e.Connection)
        listener.Start()
        Try
            Using client As New LineClient(port, IPAddress.Parse("127.0.0.2"))
                client.Send("get Devices#0" & vbCrLf)
                ' Instead of an answer to the get, the peer is told it has no login.
                Assert.Equal("login none", client.ReadLine())
            End Using
        Finally
            ' Stopped in Finally, so the port is released even when an assertion fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub InterpreterDisposedTwiceLeavesTheRootItWasGiven()
        Dim root As New SapServerRoot()
        Dim devices As New DeviceManager()
        root.Add(devices)
        Dim interpreter As New SapInterpreter(root, Nothing, AuthoritativeSource.Any)
        interpreter.Dispose()
        ' The second Dispose must not throw or strip the root again.
        interpreter.Dispose()
        ' After disposal the root still holds exactly the one DeviceManager it was given, the same
        ' instance.
        Assert.Same(devices, DirectCast(root, IEnumerable).Cast(Of Object)().Single())
    End Sub

    <Fact>
    Public Sub TcpListenerStoppedRightAfterStartIsInactive()
        ' Repeated so a Stop that races the listener's start on its own thread has more chances to
        ' show.
        For attempt As Integer = 1 To 3
            Dim listener As New SeltaVo.Pathfinder.Net.Sap2.SapTcpListener(IPAddress.Loopback, FreePort())
            listener.Start()
            listener.Stop()
            Assert.False(listener.Active)
        Next
    End Sub

    ''' <summary>
    ''' A socket from localAddress to the loopback port; the listener starts listening on its own
    ''' thread, so the first attempts may be refused.
    ''' </summary>
    Private Shared Function ConnectFrom(localAddress As IPAddress, port As Integer) As Socket
        ' Up to 100 tries 20 ms apart, about two seconds plus connect time, before giving up.
        For attempt As Integer = 1 To 100
            ' The 5000 ms receive timeout makes a read that gets no reply fail instead of hanging
            ' the test.
            Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 5000}
            ' Port 0 lets the system pick the local port; the local address is what the server
            ' sees as the peer.
            socket.Bind(New IPEndPoint(localAddress, 0))
            Try
                socket.Connect(IPAddress.Loopback, port)
                Return socket
            Catch ex As SocketException
                ' A socket whose Connect failed is closed and a new one made on the next try.
                socket.Close()
                Threading.Thread.Sleep(20)
            End Try
        Next
        ' CoreProcess.Connect catches this TimeoutException to keep retrying for up to 30 seconds.
        Throw New TimeoutException("Nothing listens on port " & port)
    End Function

    <Fact>
    Public Sub EachMessageKeepsItsOwnDateTimeStamp()
        Dim first As New SapMessage(SapMessage.Operations.Get, "Devices#0")
        first.SystemItem_DateTimeStamp = True
        Dim firstStamp As String = first.GetSystemItemByName(SapMessageSystemItem.Types.DateTimeStamp).Value
        ' The pause makes sure a stamp taken now would differ from the first one.
        Threading.Thread.Sleep(20)
        Dim second As New SapMessage(SapMessage.Operations.Get, "Devices#0")
        second.SystemItem_DateTimeStamp = True

        ' Reading the first stamp again gives the same text, so the stamp is kept in the message,
        ' not recomputed on each read.
        Assert.Equal(firstStamp, first.GetSystemItemByName(SapMessageSystemItem.Types.DateTimeStamp).Value)
        Assert.NotEqual(firstStamp, second.GetSystemItemByName(SapMessageSystemItem.Types.DateTimeStamp).Value)
    End Sub

End Class
