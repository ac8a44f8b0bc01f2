' Stand-in for the routing server that VMIXControl logs in to (not the real server), on one
' loopback address and port (default 9500). Lines in end in CRLF; each answer ends in ">>".
'   Login <user> <password> ...  checked against the user file (user TAB password TAB admin|user):
'                                "Login Successful", "Administrator Rights" for an admin, and the
'                                licence text; else "Login Failed".
'   GetList <type> [<router>]     after a login: the block of the data file whose first line is
'                                "BeginList <type> [<router>] <version>", up to its "EndList".
' It has no licence: LicenseText stays "License No License - Demo Mode" unless a caller sets it.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class RoutingServer
    Public ReadOnly Address As String
    Public ReadOnly Port As Integer
    Public LicenseText As String = "License No License - Demo Mode"
    Private ReadOnly UserFile, DataFile As String
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Links As New List(Of TcpClient)

    Public Sub New(ByVal address As String, ByVal port As Integer, ByVal userFile As String, ByVal dataFile As String)
        Me.Address = address
        Me.UserFile = userFile
        Me.DataFile = dataFile
        Listener = New TcpListener(IPAddress.Parse(address), port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
        SyncLock Links
            For Each Link In Links
                Link.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                SyncLock Links
                    Links.Add(Client)
                End SyncLock
                Dim t As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim loggedIn As Boolean = False
        Try
            Dim Reader As New StreamReader(Client.GetStream(), Text.Encoding.ASCII)
            Dim Writer As New StreamWriter(Client.GetStream(), Text.Encoding.ASCII) With {.AutoFlush = True}
            Do
                Dim line As String = Reader.ReadLine()
                If line Is Nothing Then Exit Do
                If line.Trim() <> "" Then Writer.Write(Answer(line, loggedIn) & vbCrLf & ">>")
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            SyncLock Links
                Links.Remove(Client)
            End SyncLock
            Client.Close()
        End Try
    End Sub

    Private Function Answer(ByVal line As String, ByRef loggedIn As Boolean) As String
        Dim args() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Select Case args(0).ToLowerInvariant()
            Case "login"
                loggedIn = False
                For Each userLine In File.ReadAllLines(UserFile)
                    Dim user() As String = userLine.Split(ControlChars.Tab)
                    If args.Length > 2 AndAlso user.Length > 2 AndAlso user(0) = args(1) AndAlso user(1) = args(2) Then
                        loggedIn = True
                        Return "Login Successful" & If(user(2) = "admin", vbCrLf & "Administrator Rights", "") & vbCrLf & LicenseText
                    End If
                Next
                Return "Login Failed"
            Case "getlist"
                If Not loggedIn Then Return "Error Not Logged In"
                Dim wanted As String = "BeginList " & String.Join(" ", args.Skip(1)) & " "
                Dim block As New List(Of String)
                For Each dataLine In File.ReadAllLines(DataFile)
                    If block.Count = 0 AndAlso Not dataLine.StartsWith(wanted, StringComparison.OrdinalIgnoreCase) Then Continue For
                    block.Add(dataLine)
                    If dataLine.StartsWith("EndList") Then Return String.Join(vbCrLf, block)
                Next
                Return "Error No List " & String.Join(" ", args.Skip(1))
            Case Else
                Return "Error Unknown Command " & args(0)
        End Select
    End Function
End Class

Module Program
    ''' <summary>RoutingServer.exe [address] [port] [user file] [data file]; defaults 127.0.0.1 9500
    ''' users.txt lists.txt (beside the program).</summary>
    Sub Main(ByVal args() As String)
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Server As New RoutingServer(If(args.Length > 0, args(0), "127.0.0.1"),
                                        If(args.Length > 1, CInt(args(1)), 9500),
                                        If(args.Length > 2, args(2), Path.Combine(Folder, "users.txt")),
                                        If(args.Length > 3, args(3), Path.Combine(Folder, "lists.txt")))
        Console.WriteLine("Routing server stand-in on " & Server.Address & ":" & Server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
