' Stand-in for the audio engine that VMIXControl drives (not the real engine): one mixer state
' held in this class, served over LWCP (TCP, default port 4010) and LWRP (TCP, default port 93)
' on one loopback address. Lines end in CRLF.
'   LWCP  LOGIN unit user="user",pwd="<p>"  -> accepted (no reply)
'         GET|SUB <object> <p>[,<p>]       -> indi <object> <p>=<value> for each property (SUB: the
'                                             link gets every change anyway); without properties,
'                                             every property the engine holds for the object; supv
'                                             always answers whole (state, device_type, version)
'         SET <object> <p>=<v>[,<p>=<v>]   -> stored, then indi <object> <p>=<v> to every LWCP link
'         objects: supv, AppControl (ShowProfID), VMIX.SUB#s.IN#i (State, Gain, TimeUp, TimeDown)
'         and VMIX.SUB#s (Master_Gain, TimeUp, TimeDown); gains and times in tenths.
'   LWRP  (the engine as an LWRP device; its port and password are settings: arguments or fields)
'         LOGIN [pwd]                      -> nothing, or ERROR 1004 invalid password
'         PASSWD <old> <new>               -> password changed, or ERROR 1004 invalid password
'         VER                              -> VER LWRP:.. DEVN:.. SYSV:.. NSRC NDST NGPI NGPO (counts of the state)
'         IP [key value ...]               -> IP address <a> netmask <m> gateway <g> hostname <h>
'         SET | ICOM [ATTR:v ...]          -> the section's line; attributes given are stored first
'         SRC | DST | INP | MIX [n [ATTR:v ...]] -> one line per element (SRC <n> PSNM:"..." ...);
'                                             attributes given are stored first
'         CFG GPO [n ATTR:v ...]           -> CFG GPO <n> NAME:.. lines, likewise
'         GPI | GPO [n <pins> [DURATION:ms]] -> GPI|GPO <n> <pins> lines; x keeps a pin, h/l sets it,
'                                             a DURATION sets it back after ms
'         ADD GPI | ADD GPO                -> the current GPI or GPO lines
'         BEGIN ... EXE|END                -> the lines between run together at EXE (or END)
'         SAVE                             -> nothing;  anything else -> ERROR 1000 bad command
'         MTR OCH|ICH <n>                  -> MTR OCH|ICH <n> PEEK:<l>:<r> RMS:<l>:<r> (tenths of dB)
'         Every change is sent to every LWRP link as the element's line (DST <n> ADDR:"..." ...).
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class Engine
    Public ReadOnly Address As String
    Public ReadOnly LwcpPort, LwrpPort As Integer
    Public HostName As String = "Engine"
    Public DeviceName As String = "Engine"
    Public Password As String = ""

    ' The whole state, guarded by Lock.
    Private ReadOnly Lock As New Object
    Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' LWRP elements: "SRC", "DST", "INP", "MIX", "CFG GPO" -> number -> attributes; "SET", "ICOM" -> number 0.
    Private ReadOnly Elements As New Dictionary(Of String, SortedDictionary(Of Integer, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
    ' "GPI", "GPO" -> port -> pin states, e.g. "hhlhh".
    Private ReadOnly Ports As New Dictionary(Of String, SortedDictionary(Of Integer, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Meters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly LwcpLinks As New List(Of StreamWriter)
    Private ReadOnly LwrpLinks As New List(Of StreamWriter)
    Private ReadOnly Listeners As New List(Of TcpListener)
    Private ReadOnly Received As New Queue(Of String)

    Public Sub New(ByVal address As String, ByVal lwcpPort As Integer, ByVal lwrpPort As Integer)
        Me.Address = address
        Me.LwcpPort = lwcpPort
        Me.LwrpPort = lwrpPort
        Values("supv state") = "READY"
        Values("supv device_type") = "Engine"
        Values("supv version") = "4.2.0"
        Values("AppControl ShowProfID") = "1"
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
        Return GetAttribute("DST", n, "ADDR")
    End Function

    ''' <summary>Routes a stream to destination n and tells every LWRP link.</summary>
    Public Sub SetDestination(ByVal n As Integer, ByVal addr As String)
        SetAttribute("DST", n, "ADDR", addr)
    End Sub

    Public Function GetAttribute(ByVal element As String, ByVal n As Integer, ByVal attr As String) As String
        SyncLock Lock
            Dim v As String = Nothing
            If Elements.ContainsKey(element) AndAlso Elements(element).ContainsKey(n) Then Elements(element)(n).TryGetValue(attr, v)
            Return v
        End SyncLock
    End Function

    ''' <summary>Changes an attribute of an LWRP element on the device side and tells every LWRP link.</summary>
    Public Sub SetAttribute(ByVal element As String, ByVal n As Integer, ByVal attr As String, ByVal value As String)
        SyncLock Lock
            Attributes(element, n)(attr) = value
            Broadcast(LwrpLinks, ElementLine(element, n))
        End SyncLock
    End Sub

    Public Function GetPins(ByVal kind As String, ByVal n As Integer) As String
        SyncLock Lock
            Dim v As String = Nothing
            If Ports.ContainsKey(kind) Then Ports(kind).TryGetValue(n, v)
            Return v
        End SyncLock
    End Function

    ''' <summary>Sets the pins of GPI or GPO port n on the device side (x keeps a pin) and tells every LWRP link.</summary>
    Public Sub SetPins(ByVal kind As String, ByVal n As Integer, ByVal pins As String)
        SyncLock Lock
            If Not Ports.ContainsKey(kind) Then Ports(kind.ToUpperInvariant()) = New SortedDictionary(Of Integer, String)
            Dim current As String = If(GetPins(kind, n), "")
            Dim result As New Text.StringBuilder(current.PadRight(Math.Max(current.Length, pins.Length), "h"c))
            For i = 0 To pins.Length - 1
                If Char.ToLowerInvariant(pins(i)) <> "x"c Then result(i) = Char.ToLowerInvariant(pins(i))
            Next
            Ports(kind)(n) = result.ToString()
            Broadcast(LwrpLinks, kind.ToUpperInvariant() & " " & n & " " & Ports(kind)(n))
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
        Dim Batch As List(Of String) = Nothing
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
                    For Each reply In If(isLwcp, Lwcp(line), Lwrp(line, Batch))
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
        If parts.Length < 2 Then Return replies
        Select Case parts(0).ToUpperInvariant()
            Case "GET", "SUB"
                Dim props As IEnumerable(Of String)
                If parts.Length = 3 AndAlso Not parts(1).Equals("supv", StringComparison.OrdinalIgnoreCase) Then
                    props = parts(2).Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Else
                    props = From k In Values.Keys Where k.StartsWith(parts(1) & " ", StringComparison.OrdinalIgnoreCase) Select k.Substring(parts(1).Length + 1)
                End If
                For Each prop In props.ToList()
                    replies.Add("indi " & parts(1) & " " & prop & "=" & GetValue(parts(1), prop))
                Next
            Case "SET"
                If parts.Length < 3 Then Return replies
                For Each pair In parts(2).Split(","c)
                    Dim kv() As String = pair.Split({"="c}, 2)
                    If kv.Length = 2 Then SetValue(parts(1), kv(0).Trim(), kv(1).Trim())
                Next
        End Select
        Return replies
    End Function

    ' Called under Lock. Batch holds the lines of a BEGIN batch of this link.
    Private Function Lwrp(ByVal line As String, ByRef Batch As List(Of String)) As List(Of String)
        Dim replies As New List(Of String)
        Dim parts() As String = line.Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        Dim command As String = parts(0).ToUpperInvariant()
        Dim rest As String = If(parts.Length > 1, line.Trim().Substring(parts(0).Length).Trim(), "")
        Dim n As Integer
        If Batch IsNot Nothing AndAlso command <> "EXE" AndAlso command <> "END" Then
            Batch.Add(line)
            Return replies
        End If
        Select Case command
            Case "BEGIN"
                Batch = New List(Of String)
            Case "EXE", "END"
                Dim lines As List(Of String) = If(Batch, New List(Of String))
                Batch = Nothing
                For Each batchLine In lines
                    replies.AddRange(Lwrp(batchLine, Batch))
                Next
            Case "LOGIN"
                If rest <> Password Then replies.Add("ERROR 1004 invalid password")
            Case "PASSWD"
                Dim words() As String = line.Trim().Split(" "c)
                If words.Length = 3 AndAlso words(1) = Password Then Password = words(2) Else replies.Add("ERROR 1004 invalid password")
            Case "SAVE"
            Case "VER"
                replies.Add("VER LWRP:1.0 DEVN:" & Quote(DeviceName) & " SYSV:1.0 NSRC:" & Count("SRC") & " NDST:" & Count("DST") &
                            " NGPI:" & If(Ports.ContainsKey("GPI"), Ports("GPI").Count, 0) & " NGPO:" & If(Ports.ContainsKey("GPO"), Ports("GPO").Count, 0))
            Case "IP"
                Dim words() As String = rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To words.Length - 2 Step 2
                    If words(i).Equals("hostname", StringComparison.OrdinalIgnoreCase) Then HostName = words(i + 1).Trim(""""c)
                Next
                Dim ipLine As String = "IP address " & Address & " netmask 255.0.0.0 gateway 0.0.0.0 hostname " & HostName
                If words.Length > 0 Then Broadcast(LwrpLinks, ipLine) Else replies.Add(ipLine)
            Case "SET", "ICOM"
                If rest = "" Then
                    replies.Add(ElementLine(command, 0))
                Else
                    ApplyAttributes(command, 0, rest)
                End If
            Case "SRC", "DST", "INP", "MIX", "CFG"
                Dim element As String = command
                If command = "CFG" Then
                    If Not rest.ToUpperInvariant().StartsWith("GPO") Then Return Bad(replies)
                    element = "CFG GPO"
                    rest = rest.Substring(3).Trim()
                End If
                Dim words() As String = rest.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then
                    If Elements.ContainsKey(element) Then replies.AddRange(Elements(element).Keys.Select(Function(k) ElementLine(element, k)))
                ElseIf Not Integer.TryParse(words(0), n) Then
                    Return Bad(replies)
                ElseIf words.Length = 1 Then
                    replies.Add(ElementLine(element, n))
                Else
                    ApplyAttributes(element, n, words(1))
                End If
            Case "GPI", "GPO", "ADD"
                Dim kind As String = command
                If command = "ADD" Then kind = rest.ToUpperInvariant() : rest = ""
                If kind <> "GPI" AndAlso kind <> "GPO" Then Return Bad(replies)
                Dim words() As String = rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then
                    If Ports.ContainsKey(kind) Then replies.AddRange(Ports(kind).Select(Function(p) kind & " " & p.Key & " " & p.Value))
                ElseIf words.Length < 2 OrElse Not Integer.TryParse(words(0), n) Then
                    Return Bad(replies)
                Else
                    Dim before As String = GetPins(kind, n)
                    SetPins(kind, n, words(1))
                    Dim ms As Integer
                    If before IsNot Nothing AndAlso words.Length > 2 AndAlso words(2).ToUpperInvariant().StartsWith("DURATION:") AndAlso Integer.TryParse(words(2).Substring(9), ms) Then
                        Threading.Tasks.Task.Delay(ms).ContinueWith(Sub(t) SetPins(kind, n, before))
                    End If
                End If
            Case "MTR"
                If parts.Length = 3 Then
                    Dim channel As String = parts(1).ToUpperInvariant() & " " & parts(2).Trim()
                    Dim level As String = Nothing
                    If Not Meters.TryGetValue(channel, level) Then level = "PEEK:-600:-600 RMS:-700:-700"
                    replies.Add("MTR " & channel & " " & level)
                End If
            Case Else
                Return Bad(replies)
        End Select
        Return replies
    End Function

    Private Shared Function Bad(ByVal replies As List(Of String)) As List(Of String)
        replies.Add("ERROR 1000 bad command")
        Return replies
    End Function

    ' Called under Lock: stores ATTR:value pairs (values may be quoted) and tells every LWRP link.
    Private Sub ApplyAttributes(ByVal element As String, ByVal n As Integer, ByVal pairs As String)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(pairs, "([\w.]+):(""[^""]*""|\S*)")
            Attributes(element, n)(m.Groups(1).Value.ToUpperInvariant()) = m.Groups(2).Value.Trim(""""c)
        Next
        Broadcast(LwrpLinks, ElementLine(element, n))
    End Sub

    ' Called under Lock.
    Private Function Attributes(ByVal element As String, ByVal n As Integer) As Dictionary(Of String, String)
        If Not Elements.ContainsKey(element) Then Elements(element.ToUpperInvariant()) = New SortedDictionary(Of Integer, Dictionary(Of String, String))
        If Not Elements(element).ContainsKey(n) Then Elements(element)(n) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Return Elements(element)(n)
    End Function

    Private Function Count(ByVal element As String) As Integer
        Return If(Elements.ContainsKey(element), Elements(element).Count, 0)
    End Function

    ' "DST 2 ADDR:"239.192.0.3" NAME:Out", "SET ADIP:..."; an ADDR is always quoted.
    Private Function ElementLine(ByVal element As String, ByVal n As Integer) As String
        Dim result As String = element.ToUpperInvariant() & If(element = "SET" OrElse element = "ICOM", "", " " & n)
        For Each kv In Attributes(element, n)
            result &= " " & kv.Key & ":" & If(kv.Key = "ADDR", """" & kv.Value & """", Quote(kv.Value))
        Next
        Return result
    End Function

    Private Shared Function Quote(ByVal value As String) As String
        Return If(value = "" OrElse value.Contains(" ") OrElse value.Contains("."), """" & value & """", value)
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
    ''' <summary>Engine.exe [address] [LWCP port] [LWRP port] [LWRP password]; defaults 127.0.0.1 4010 93, no password.</summary>
    Sub Main(ByVal args() As String)
        Dim Stand As New Engine(If(args.Length > 0, args(0), "127.0.0.1"),
                                If(args.Length > 1, CInt(args(1)), 4010),
                                If(args.Length > 2, CInt(args(2)), 93)) With {.Password = If(args.Length > 3, args(3), "")}
        Stand.Start()
        Console.WriteLine("Engine stand-in on " & Stand.Address & ", LWCP " & Stand.LwcpPort & ", LWRP " & Stand.LwrpPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
