' Stand-in for System.ServiceProcess as SA_AudioPlayConfig uses it: ServiceController and
' ServiceControllerStatus, with only the members frmConfig calls. There is no Windows service
' manager here. A service is the exe that Mono's mono-service hosts: by default <ServiceName>.exe
' in the calling program's folder; the environment variable <ServiceName>_SERVICE may name the exe
' and its start parameters instead. It is Running while the process named in mono-service's lock
' file (/tmp/<exe file name>.lock) lives, Stopped otherwise.
Imports System.IO

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Private Declare Function kill Lib "libc" (ByVal pid As Integer, ByVal sig As Integer) As Integer
        Private Const SIGTERM As Integer = 15
        Private Const SIGUSR2 As Integer = 12

        Private strServiceName As String
        Private prvtStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped

        Public Property ServiceName() As String
            Get
                Return strServiceName
            End Get
            Set(ByVal value As String)
                strServiceName = value
                Refresh()
            End Set
        End Property

        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Return prvtStatus
            End Get
        End Property

        Public Sub Refresh()
            prvtStatus = If(GetProcessID() > 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
        End Sub

        Public Sub Start()
            If GetProcessID() > 0 Then
                Throw New InvalidOperationException("Service " & strServiceName & " is already running")
            End If
            ' mono-service refuses to start while a lock file is left from a process that ended.
            File.Delete(GetLockPath())
            ' mono-service loads the service's assemblies from its working folder (-d).
            Dim psi As New ProcessStartInfo("mono-service", "-d:""" & Path.GetDirectoryName(GetExe()) & """ -l:""" & GetLockPath() & """ " & GetCommand())
            psi.UseShellExecute = False
            Process.Start(psi).WaitForExit()
        End Sub

        Public Sub [Stop]()
            Signal(SIGTERM)
        End Sub

        ''' <summary>
        ''' mono-service resumes a paused service on SIGUSR2.
        ''' </summary>
        Public Sub [Continue]()
            Signal(SIGUSR2)
        End Sub

        Private Sub Signal(ByVal sig As Integer)
            Dim intPID As Integer = GetProcessID()
            If intPID <= 0 Then
                Throw New InvalidOperationException("Service " & strServiceName & " is not running")
            End If
            kill(intPID, sig)
        End Sub

        Private Function GetCommand() As String
            Dim strCommand As String = Environment.GetEnvironmentVariable(strServiceName & "_SERVICE")
            If strCommand = Nothing Then
                strCommand = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strServiceName & ".exe") & """"
            End If
            Return strCommand
        End Function

        Private Function GetExe() As String
            Dim strCommand As String = GetCommand().TrimStart()
            If strCommand.StartsWith("""") Then
                Return strCommand.Substring(1, strCommand.IndexOf(""""c, 1) - 1)
            End If
            Return Split(strCommand, " ")(0)
        End Function

        Private Function GetLockPath() As String
            Return Path.Combine(Path.GetTempPath, Path.GetFileName(GetExe()) & ".lock")
        End Function

        ''' <summary>
        ''' 0 unless the lock file names a living process.
        ''' </summary>
        Private Function GetProcessID() As Integer
            Dim intPID As Integer
            Try
                If Integer.TryParse(File.ReadAllText(GetLockPath).Trim, intPID) AndAlso Directory.Exists("/proc/" & intPID) Then
                    Return intPID
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function
    End Class

End Namespace
