' Stand-in for home, the core process of the full system that starts the multicast GPIO process
' and is not in this repository. It runs the core server's start (005's CoreServer.Start: the
' PathfinderCore with its managers, SAP on 127.0.0.1) and, once the process has connected, sends it
' over SAP what home would: the init of its manager (multicastgpios), of an interpreter for each
' multicast group and port, and of their ports (Livewire channels), and any other SAP line. What the process sends back is kept in Received
' and written to the console. Nothing more: it mounts nothing and commands no device.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading
Imports SeltaVo.Pathfinder.DeviceManagement.Devices.TORVAVO
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Public Class HomeStandIn
    Implements IDisposable

    Public ReadOnly Property Core As PathfinderCore
    Public ReadOnly Property Received As New BlockingCollection(Of SapMessage)
    ''' <summary>Every line received, in order; WaitFor takes from Received only.</summary>
    Public ReadOnly Property Log As New ConcurrentQueue(Of String)
    Private m_Process As ISapClient
    Private ReadOnly m_ProcessConnected As New ManualResetEvent(False)

    ''' <summary>dataDirectory: where the core server keeps its users; its default when Nothing.</summary>
    Public Sub New(ByVal port As Integer, Optional ByVal dataDirectory As String = Nothing)
        Core = PathfinderCoreServer.CoreServer.Start("127.0.0.1:" & port, dataDirectory)
        AddHandler Core.Interpreter.SubObjectAdded, AddressOf Interpreter_SubObjectAdded
        ' The listener opens its socket on a thread of its own: return once it listens.
        Dim until As DateTime = DateTime.UtcNow.AddSeconds(5)
        While DateTime.UtcNow < until AndAlso Not NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(l) l.Port = port)
            Thread.Sleep(20)
        End While
    End Sub

    Private Sub Interpreter_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs)
        Dim client As ISapClient = TryCast(e.AddedOrRemoved, ISapClient)
        If client Is Nothing OrElse m_Process IsNot Nothing Then Return
        m_Process = client
        AddHandler client.MessageRx, Sub(s, m)
                                         Dim message As SapMessage = TryCast(m.Message, SapMessage)
                                         If message Is Nothing Then Return
                                         Console.WriteLine("< " & message.ToMessageString(False))
                                         Log.Enqueue(message.ToMessageString(False))
                                         Received.Add(message)
                                     End Sub
        m_ProcessConnected.Set()
    End Sub

    Public Function WaitForProcess(ByVal timeout As TimeSpan) As Boolean
        Return m_ProcessConnected.WaitOne(timeout)
    End Function

    ''' <summary>Sends one SAP line, such as "sub multicastgpios#0.mginterpreter#1", to the process.</summary>
    Public Sub Send(ByVal line As String)
        Console.WriteLine("> " & line)
        m_Process.Submit_Message(LwcpMessageBase.Parse(Of SapMessage)(line))
    End Sub

    Public Sub InitManager()
        Send("init multicastgpios#0")
    End Sub

    Public Sub InitInterpreter(ByVal id As Integer, ByVal group As String, ByVal port As Integer)
        Send(String.Format("init multicastgpios#0.mginterpreter#{0} multicastIp=""{1}"",port={2}", id, group, port))
    End Sub

    Public Sub InitPort(ByVal interpreterId As Integer, ByVal channel As Integer, ByVal silent As Boolean)
        Send(String.Format("init {0}.mgpioport#{1} id=""{1}"",silent={2}", DataPath(interpreterId), channel, silent.ToString().ToLowerInvariant()))
    End Sub

    ''' <summary>Path of an interpreter's data root, where its ports stand.</summary>
    Public Shared Function DataPath(ByVal interpreterId As Integer) As String
        Return String.Format("multicastgpios#0.MulticastGpioInterpreter#{0}.MulticastGpioDataRoot#0", interpreterId)
    End Function

    ''' <summary>The first message from the process that fits, within the timeout, or Nothing.</summary>
    Public Function WaitFor(ByVal fits As Func(Of SapMessage, Boolean), ByVal timeout As TimeSpan) As SapMessage
        Dim until As DateTime = DateTime.UtcNow + timeout
        Dim message As SapMessage = Nothing
        While Received.TryTake(message, Math.Max(0, CInt((until - DateTime.UtcNow).TotalMilliseconds)))
            If fits(message) Then Return message
        End While
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Core.Dispose()
    End Sub
End Class

''' <summary>
''' MulticastGpioHome PORT GROUP:GROUPPORT[,GROUP:GROUPPORT...] CHANNEL[,CHANNEL...]: starts home on
''' 127.0.0.1:PORT, waits for the process, inits its manager, an interpreter for each group:port
''' (ids 0, 1, ...) with the ports (not silent), then sends each line read from standard input
''' until it ends.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args As String())
        Using home As New HomeStandIn(Integer.Parse(args(0)))
            Console.WriteLine("home listening on 127.0.0.1:" & args(0))
            If Not home.WaitForProcess(TimeSpan.FromMinutes(5)) Then Return
            home.InitManager()
            Thread.Sleep(500)
            Dim groups() As String = args(1).Split(","c)
            For id As Integer = 0 To groups.Length - 1
                Dim group() As String = groups(id).Split(":"c)
                home.InitInterpreter(id, group(0), Integer.Parse(group(1)))
                For Each channel As String In args(2).Split(","c)
                    home.InitPort(id, Integer.Parse(channel), False)
                Next
            Next
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                If line.Trim() <> "" Then home.Send(line)
                line = Console.ReadLine()
            End While
        End Using
    End Sub
End Module
