' Stand-in for the audio engine that VMIXControl drives (not the real engine): one mixer state
' held in this class, served over LWCP (TCP, default port 4010) and LWRP (TCP, default port 93)
' on one loopback address. Lines end in CRLF.
'   LWCP  GET <object> <property>          -> indi <object> <property>=<value>
'         SET <object> <p>=<v>[,<p>=<v>]   -> stored, then indi <object> <p>=<v> to every LWCP link
'         objects: VMIX.SUB#s.IN#i (State, Gain, TimeUp, TimeDown) and VMIX.SUB#s (Master_Gain,
'         TimeUp, TimeDown); gains and times in tenths.
'   LWRP  IP                               -> IP address <a> netmask <m> gateway <g> hostname <h>
'         DST                              -> DST <n> ADDR:"<stream> <name>" for each destination
'         DST <n> ADDR:"<stream> <name>"   -> stored, then that DST line to every LWRP link
'         MTR OCH|ICH <n>                  -> MTR OCH|ICH <n> PEEK:<l>:<r> RMS:<l>:<r> (tenths of dB)
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class Engine
    Public ReadOnly Address As String
    Public ReadOnly LwcpPort, LwrpPort As Integer
    Public HostName As String = "Engine"

    ' The whole state, guarded by Lock.
    Private ReadOnly Lock As New Object
    Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Destinations As New SortedDictionary(Of Integer, String)
    Private ReadOnly Meters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly LwcpLinks As New List(Of StreamWriter)
    Private ReadOnly LwrpLinks As New List(Of StreamWriter)
    Private ReadOnly Listeners As New List(Of TcpListener)
    Private ReadOnly Received As New Queue(Of String)

    Public Sub New(ByVal address As String, ByVal lwcpPort As Integer, ByVal lwrpPort As Integer)
        Me.Address = address
        Me.LwcpPort = lwcpPort
        Me.LwrpPort = lwrpPort
    End Sub

    Public Sub Start()
        For Each port As Integer In {LwcpPort, LwrpPort}
            Dim Listener As New TcpListener(IPAddress.Parse(Address), port)
            Listener.Start()
            Listeners.Add(Listener)
            Dim isLwcp As Boolean = (port = LwcpPort)
            Dim t As New Threading.Thread(Sub() Accept(Listener, isLwcp)) With {.IsBackground = True}
            t.Start()
        Next
    End Sub

    Public Sub [Stop]()
        For Each Listener In Listeners
            Listener.Stop()
        Next
        SyncLock Lock
            For Each Link In LwcpLinks.Concat(LwrpLinks).ToList()
                Link.BaseStream.Close()
            Next
            LwcpLinks.Clear()
            LwrpLinks.Clear()
        End SyncLock
    End Sub

    ''' <summary>Open LWCP and LWRP links.</summary>
    Public ReadOnly Property LinkCount As Integer
        Get
            SyncLock Lock
                Return LwcpLinks.Count + LwrpLinks.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>The last lines received on either protocol, oldest first.</summary>
    Public Function ReceivedLines() As String()
        SyncLock Lock
            Return Received.ToArray()
        End SyncLock
    End Function

    Public Function GetValue(ByVal obj As String, ByVal prop As String) As String
        SyncLock Lock
            Dim v As String = Nothing
            If Values.TryGetValue(obj & " " & prop, v) Then Return v
            Select Case prop.ToUpperInvariant()
                Case "STATE" : Return "OFF"
                Case "TIMEUP", "TIMEDOWN" : Return "20"
                Case Else : Return "0"
            End Select
        End SyncLock
    End Function

    ''' <summary>Changes a value on the engine side and tells every LWCP link.</summary>
    Public Sub SetValue(ByVal obj As String, ByVal prop As String, ByVal value As String)
        SyncLock Lock
            Values(obj & " " & prop) = value
            Broadcast(LwcpLinks, "indi " & obj & " " & prop & "=" & value)
        End SyncLock
    End Sub

    Public Function GetDestination(ByVal n As Integer) As String
        SyncLock Lock
            Dim v As String = Nothing
            Destinations.TryGetValue(n, v)
            Return v
        End SyncLock
    End Function

    ''' <summary>Routes a stream to destination n and tells every LWRP link.</summary>
    Public Sub SetDestination(ByVal n As Integer, ByVal addr As String)
        SyncLock Lock
            Destinations(n) = addr
            Broadcast(LwrpLinks, DstLine(n))
        End SyncLock
    End Sub

    Public Sub SetMeter(ByVal channel As String, ByVal peakLeft As Integer, ByVal peakRight As Integer)
        SyncLock Lock
            Meters(channel) = "PEEK:" & peakLeft & ":" & peakRight & " RMS:" & (peakLeft - 100) & ":" & (peakRight - 100)
        End SyncLock
    End Sub

    Private Sub Accept(ByVal Listener As TcpListener, ByVal isLwcp As Boolean)
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() Serve(Client, isLwcp)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient, ByVal isLwcp As Boolean)
        Dim Links = If(isLwcp, LwcpLinks, LwrpLinks)
        Dim Stream = Client.GetStream()
        Dim Reader As New StreamReader(Stream, Text.Encoding.ASCII)
        Dim Writer As New StreamWriter(Stream, Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
        SyncLock Lock
            Links.Add(Writer)
        End SyncLock
        Try
            Do
                Dim line As String = Reader.ReadLine()
                If line Is Nothing Then Exit Do
                If line.Trim() = "" Then Continue Do
                SyncLock Lock
                    Received.Enqueue(line)
                    If Received.Count > 2000 Then Received.Dequeue()
                    For Each reply In If(isLwcp, Lwcp(line), Lwrp(line))
                        Writer.WriteLine(reply)
                    Next
                End SyncLock
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            SyncLock Lock
                Links.Remove(Writer)
            End SyncLock
            Client.Close()
        End Try
    End Sub

    ' Called under Lock.
    Private Function Lwcp(ByVal line As String) As List(Of String)
        Dim replies As New List(Of String)
        Dim parts() As String = line.Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length < 3 Then Return replies
        Select Case parts(0).ToUpperInvariant()
            Case "GET"
                For Each prop In parts(2).Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    replies.Add("indi " & parts(1) & " " & prop & "=" & GetValue(parts(1), prop))
                Next
            Case "SET"
                For Each pair In parts(2).Split(","c)
                    Dim kv() As String = pair.Split({"="c}, 2)
                    If kv.Length = 2 Then SetValue(parts(1), kv(0).Trim(), kv(1).Trim())
                Next
        End Select
        Return replies
    End Function

    ' Called under Lock.
    Private Function Lwrp(ByVal line As String) As List(Of String)
        Dim replies As New List(Of String)
        Dim parts() As String = line.Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        Dim n As Integer
        Select Case parts(0).ToUpperInvariant()
            Case "IP"
                replies.Add("IP address " & Address & " netmask 255.0.0.0 gateway 0.0.0.0 hostname " & HostName)
            Case "DST"
                If parts.Length = 1 Then
                    For Each d In Destinations.Keys
                        replies.Add(DstLine(d))
                    Next
                ElseIf Integer.TryParse(parts(1), n) Then
                    If parts.Length = 3 AndAlso parts(2).StartsWith("ADDR:", StringComparison.OrdinalIgnoreCase) Then
                        SetDestination(n, parts(2).Substring(5).Trim(""""c))
                    Else
                        replies.Add(DstLine(n))
                    End If
                End If
            Case "MTR"
                If parts.Length = 3 Then
                    Dim channel As String = parts(1).ToUpperInvariant() & " " & parts(2).Trim()
                    Dim level As String = Nothing
                    If Not Meters.TryGetValue(channel, level) Then level = "PEEK:-600:-600 RMS:-700:-700"
                    replies.Add("MTR " & channel & " " & level)
                End If
        End Select
        Return replies
    End Function

    Private Function DstLine(ByVal n As Integer) As String
        Return "DST " & n & " ADDR:""" & GetDestination(n) & """"
    End Function

    Private Shared Sub Broadcast(ByVal Links As List(Of StreamWriter), ByVal line As String)
        For Each Link In Links.ToList()
            Try
                Link.WriteLine(line)
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        Next
    End Sub
End Class

Module Program
    ''' <summary>Engine.exe [address] [LWCP port] [LWRP port]; defaults 127.0.0.1 4010 93.</summary>
    Sub Main(ByVal args() As String)
        Dim Stand As New Engine(If(args.Length > 0, args(0), "127.0.0.1"),
                                If(args.Length > 1, CInt(args(1)), 4010),
                                If(args.Length > 2, CInt(args(2)), 93))
        Stand.Start()
        Console.WriteLine("Engine stand-in on " & Stand.Address & ", LWCP " & Stand.LwcpPort & ", LWRP " & Stand.LwrpPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
