Imports System.IO
Imports System.Net
Imports Mono.Data.Sqlite
Imports SeltaVo.Pathfinder

''' <summary>
''' Users, passwords, path security and the SQLite store, run against the core
''' server's start in its own process (mono PathfinderCoreServer.exe 127.0.0.1:port folder), each
''' test on its own port and data folder. Part of PathfinderSapTests for its line client.
''' </summary>
Partial Public Class PathfinderSapTests

    ''' <summary>
    ''' A client bound to this address is not taken as local, so it must log in.
    ''' </summary>
    Private Shared ReadOnly sm_Remote As IPAddress = IPAddress.Parse("127.0.0.2")

    ''' <summary>
    ''' The core server's start as a process of its own, with a fresh data folder.
    ''' </summary>
    Private Class CoreProcess
        Implements IDisposable
        Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "pf005sec-" & Guid.NewGuid().ToString("N"))
        Private m_Port As Integer
        Private m_Process As Process

        Public Sub New(port As Integer)
            Start(port)
        End Sub

        ''' <summary>
        ''' Ends the running server, if any, and starts it again on port with the same folder.
        ''' </summary>
        Public Sub Start(port As Integer)
            [Stop]()
            m_Port = port
            ' The code base, not the location: the test runner may run a shadow copy of the assembly.
            Dim exe As String = New Uri(GetType(PathfinderCoreServer.CoreServer).Assembly.CodeBase).LocalPath
            m_Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 127.0.0.1:{1} ""{2}""", exe, port, DataDir)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            m_Process.BeginOutputReadLine()
            m_Process.BeginErrorReadLine()
        End Sub

        ''' <summary>
        ''' A line client from the loopback address or from one given, once the server listens.
        ''' </summary>
        Public Function Connect(Optional localAddress As IPAddress = Nothing) As LineClient
            Dim until As DateTime = DateTime.Now.AddSeconds(30)
            Do
                Try
                    Return New LineClient(m_Port, localAddress)
                Catch ex As TimeoutException When DateTime.Now < until
                End Try
            Loop
        End Function

        ''' <summary>
        ''' Sends the lines from a local client and waits until they were handled.
        ''' </summary>
        Public Sub SendAsLocal(ParamArray lines() As String)
            Using client As LineClient = Connect()
                client.Send(String.Concat(lines.Select(Function(l) l & vbCrLf)))
                client.ReadUntilPong()
            End Using
        End Sub

        Public Function Htpasswd() As String()
            Return System.IO.File.ReadAllLines(Path.Combine(DataDir, ".htpasswd"))
        End Function

        Private Sub [Stop]()
            If m_Process Is Nothing Then Return
            m_Process.Kill()
            m_Process.WaitForExit()
            m_Process.Dispose()
            m_Process = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            Try
                Directory.Delete(DataDir, True)
            Catch ex As IOException
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' The Apache MD5-crypt hash of password with the salt of hash, computed by openssl.
    ''' </summary>
    Private Shared Function OpensslApr1(password As String, hash As String) As String
        Using openssl As Process = Process.Start(New ProcessStartInfo("openssl", String.Format("passwd -apr1 -salt {0} {1}", hash.Split("$"c)(2), password)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim result As String = openssl.StandardOutput.ReadToEnd().Trim()
            openssl.WaitForExit()
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Whether the web server's own tool (Apache's htpasswd) takes password for user in the
    ''' server's .htpasswd.
    ''' </summary>
    Private Shared Function HtpasswdVerifies(server As CoreProcess, user As String, password As String) As Boolean
        Using htpasswd As Process = Process.Start(New ProcessStartInfo("htpasswd", String.Format("-vb ""{0}"" {1} {2}", Path.Combine(server.DataDir, ".htpasswd"), user, password)) With {
            .UseShellExecute = False, .RedirectStandardError = True})
            htpasswd.StandardError.ReadToEnd()
            htpasswd.WaitForExit()
            Return htpasswd.ExitCode = 0
        End Using
    End Function

    <Fact>
    Public Sub UserCreatedOverSapIsWrittenWithABcryptHash()
        Using server As New CoreProcess(FreePort())
            server.SendAsLocal("init Users#0.SapUser username=ann, password=secret1")
            Assert.StartsWith("ann:$2y$10$", server.Htpasswd().Single())
            Assert.True(HtpasswdVerifies(server, "ann", "secret1"))
            Assert.False(HtpasswdVerifies(server, "ann", "secret2"))
        End Using
    End Sub

    <Fact>
    Public Sub UserStoredWithAnApr1HashStillLogsIn()
        Using server As New CoreProcess(FreePort())
            server.Connect().Dispose()
            System.IO.File.WriteAllText(Path.Combine(server.DataDir, ".htpasswd"), "ann:" & OpensslApr1("secret1", "$apr1$salt1234$") & vbLf)
            server.Start(FreePort())
            Using ann As LineClient = server.Connect(sm_Remote)
                ann.Send("login ann secret1" & vbCrLf)
                Assert.Equal("login successful", ann.ReadLine())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClientFromAnotherHostLogsInWithTheRightPasswordOnly()
        Using server As New CoreProcess(FreePort())
            server.SendAsLocal("init Users#0.SapUser username=ann, password=secret1")
            Using client As LineClient = server.Connect(sm_Remote)
                client.Send("login ann wrong" & vbCrLf & "get Devices#0 Ping" & vbCrLf & "login . user=ann, password=wrong" & vbCrLf &
                            "login . user=ann, password=secret1 $TRXI=4" & vbCrLf & "login ann secret1" & vbCrLf)
                Assert.Equal({"login failed", "login none", "ack . logged=FALSE", "ack . logged=TRUE $TRXI=4", "login successful"},
                             Enumerable.Range(0, 5).Select(Function(n) client.ReadLine()).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReadOnlyPathIsGotButNotSetAndFullAccessSetsIt()
        Using server As New CoreProcess(FreePort())
            server.SendAsLocal("init Users#0.SapUser username=ann, password=secret1", "init Users#0.SapUser username=bob, password=first",
                               "set Users#0.SapUser#ann.UserSecurity#ann SecurityPaths=""Users#0.SapUser#bob_ReadOnly""")
            Dim before() As String = server.Htpasswd()
            Using ann As LineClient = server.Connect(sm_Remote)
                ann.Send("login ann secret1" & vbCrLf & "set Users#0.SapUser#bob Password=second $ACK" & vbCrLf & "get Users#0.SapUser#bob Username" & vbCrLf)
                Assert.Equal("login successful", ann.ReadLine())
                Assert.Equal("indi Users#0.SapUser#bob Username=bob", ann.ReadLine())
                Assert.Equal(before, server.Htpasswd())

                server.SendAsLocal("set Users#0.SapUser#ann.UserSecurity#ann SecurityPaths=""Users#0.SapUser#bob_FullAccess""")
                ann.Send("set Users#0.SapUser#bob Password=second $ACK" & vbCrLf)
                Assert.Equal("ack Users#0.SapUser#bob Password=second", ann.ReadLine())
            End Using
            Assert.True(HtpasswdVerifies(server, "bob", "second"))
        End Using
    End Sub

    ''' <summary>
    ''' The security paths of user as usersecurity.db3 holds them; Nothing while the server writes.
    ''' </summary>
    Private Shared Function StoredSecurityPaths(server As CoreProcess, user As String) As String
        Try
            Using db As New SqliteConnection("Data Source=" & Path.Combine(server.DataDir, "usersecurity.db3"))
                db.Open()
                Using query As SqliteCommand = db.CreateCommand()
                    query.CommandText = "SELECT securityPaths FROM Users WHERE name=@name"
                    query.Parameters.AddWithValue("@name", user)
                    Return Convert.ToString(query.ExecuteScalar())
                End Using
            End Using
        Catch ex As SqliteException
            Return Nothing
        End Try
    End Function

    <Fact>
    Public Sub SecuritySettingsAreKeptInTheDatabaseOverARestart()
        Using server As New CoreProcess(FreePort())
            server.SendAsLocal("init Users#0.SapUser username=ann, password=secret1",
                               "set Users#0.SapUser#ann.UserSecurity#ann SecurityPaths=""Devices#0_ReadOnly""")
            WaitFor(Function() StoredSecurityPaths(server, "ann") = "Devices#0_2")

            server.Start(FreePort())
            Using ann As LineClient = server.Connect(sm_Remote)
                ann.Send("login ann secret1" & vbCrLf & "get Devices#0 Ping" & vbCrLf & "get Users#0.SapUser#ann Username" & vbCrLf)
                Assert.Equal({"login successful", "indi Devices#0 Ping=Pong", "indi NONE"}, Enumerable.Range(0, 3).Select(Function(n) ann.ReadLine()).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChangedPasswordAndRemovedUserFollowInTheFile()
        Using server As New CoreProcess(FreePort())
            server.SendAsLocal("init Users#0.SapUser username=ann, password=secret1", "init Users#0.SapUser username=bob, password=first")
            Assert.Equal(2, server.Htpasswd().Length)
            Dim first As String = server.Htpasswd().First(Function(l) l.StartsWith("ann:"))

            server.SendAsLocal("set Users#0.SapUser#ann Password=secret2", "nuke Users#0.SapUser#bob")
            Assert.StartsWith("ann:", server.Htpasswd().Single())
            Assert.True(HtpasswdVerifies(server, "ann", "secret2"))

            ' A hash handed over as the password, as a cluster peer sends it, is kept as it is.
            server.SendAsLocal("set Users#0.SapUser#ann Password=""" & first.Substring(4) & """")
            Assert.Equal(first, server.Htpasswd().Single())
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseAccessServesAgainAfterASecondPath()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pf005db-" & Guid.NewGuid().ToString("N"))).FullName
        Dim first As New FileInfo(Path.Combine(dir, "first.db3"))
        Dim second As New FileInfo(Path.Combine(dir, "second.db3"))
        DatabaseAccess.CreateDatabase(first, "CREATE TABLE t (v TEXT);")
        DatabaseAccess.CreateDatabase(second, "CREATE TABLE t (v TEXT);")
        first.Refresh()
        second.Refresh()
        Using db As New DatabaseAccess(first)
            db.SetDatabasePath(second)
            Assert.True(db.InsertSync("INSERT INTO t (v) VALUES (@v)", New List(Of KeyValuePair(Of String, Object)) From {New KeyValuePair(Of String, Object)("@v", "x")}))
            Assert.Equal(1, db.QuerySync("SELECT v FROM t", Nothing).ReturnedData.Tables(0).Rows.Count)
        End Using
        Directory.Delete(dir, True)
    End Sub

End Class
