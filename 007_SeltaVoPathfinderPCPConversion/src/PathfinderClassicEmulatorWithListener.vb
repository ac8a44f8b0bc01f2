'' A PFC emulator that is integrated with a TCP\IP listener
<Sap2.SapObject("PFCEmulator", False, False, False)> Public Class PathfinderClassicEmulatorWithListener
    Inherits PathfinderClassicEmulator

    ''' <summary>
    ''' WithEvents lets the Handles clause below receive this listener's ReceivedNewConnection
    ''' events, so each accepted connection reaches the emulator without any manual subscription.
    ''' </summary>
    Private WithEvents m_PcpTcpLIstener As PcpTcpListener

    Public Overrides Property Ready As Boolean
        Get
            Return MyBase.Ready
        End Get
        Set(value As Boolean)
            ' The listener starts only when Ready moves from False to True; setting True again
            ' while already True does not call Start a second time, and setting False does not
            ' stop it.
            Dim oldValue As Boolean = Me.Ready
            MyBase.Ready = value
            If oldValue = False Then
                If value Then StartTcpListener()
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' With no address given, the emulator listens on every local interface at port 5200.
        m_PcpTcpLIstener = New PcpTcpListener(System.Net.IPAddress.Any, 5200)
    End Sub
    Public Sub New(ByVal connectionHome As Sap2.ISapClient)
        MyBase.New(connectionHome)
        m_PcpTcpLIstener = New PcpTcpListener(System.Net.IPAddress.Any, 5200)
    End Sub
    Public Sub New(ByVal connectionHome As Sap2.ISapClient, ByVal listenAddress As System.Net.IPAddress, ByVal listenPort As Integer)
        MyBase.New(connectionHome)
        m_PcpTcpLIstener = New PcpTcpListener(listenAddress, listenPort)
    End Sub

    Private Sub m_PcpTcpLIstener_ReceivedNewConnection(sender As Object, e As ConnectionEventArgs) Handles m_PcpTcpLIstener.ReceivedNewConnection
        ' The connection is registered with the base emulator before receiving begins, so it is
        ' already known when its first data arrives.
        Me.AddClient(e.Connection)
        e.Connection.BeginReceive()
    End Sub
    Public Sub StartTcpListener()
        m_PcpTcpLIstener.Start()
    End Sub
    Public Sub StopTcpListener()
        m_PcpTcpLIstener.Stop()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The base class is disposed first, then the listener is stopped; a failure to stop is
        ' only trace-logged, so disposal still finishes and the field is cleared, after which
        ' StartTcpListener and StopTcpListener can no longer be used.
        MyBase.Dispose(disposing)
        Try
            m_PcpTcpLIstener.Stop()
        Catch ex As Exception
            PathfinderClassicEmulator.sm_Logger.Trace("Error stopping PCP listener:" & ex.Message)
        End Try
        m_PcpTcpLIstener = Nothing
    End Sub
End Class
