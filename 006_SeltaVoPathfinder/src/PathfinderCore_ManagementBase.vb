Imports System.Net
Imports System.Threading
Imports CommandLineParser.Arguments
Imports SeltaVo.ComponentModel
Imports SeltaVo.Pathfinder.DeviceManagement.Devices.TORVAVO
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' Base of a manager process that a core server (its home) starts. SetupAndStartup makes the
''' process's own PathfinderCore and connects to home over SAP, logging in when a user is given.
''' Home's init of Manager_SapObjectName goes to ProcessSapInit, which makes the manager; home's
''' other requests go to the local interpreter with the home connection as the client, so the
''' answers go home. The manager's changes go home when they match one of home's subscriptions.
''' WaitForExit is released when home's connection ends or when a subclass sets it;
''' ShutdownAndCleanup disconnects and makes m_ExitCode the process's exit code.
''' </summary>
Public MustInherit Class PathfinderCore_ManagementBase

    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(PathfinderCore_ManagementBase).FullName)

    ''' <summary>Object path of home's manager requests, where a manager reports its errors.</summary>
    Public Shared sm_ManagerRequestsName As String = "ManagerRequests"

    <ValueArgument(GetType(String), "h"c, LongName:="home", Description:="Address of home, the core server that started this process.")>
    Protected m_HomeAddress As String = "127.0.0.1"
    <ValueArgument(GetType(Integer), "p"c, LongName:="port", Description:="SAP port of home.")>
    Protected m_HomePort As Integer = File.MasterSettings.DEFAULT_SAP_PORT
    <ValueArgument(GetType(String), "u"c, LongName:="user", Description:="User to log in to home with; no login when empty.")>
    Protected m_UserName As String = String.Empty
    <ValueArgument(GetType(String), "w"c, LongName:="password", Description:="Password of that user.")>
    Protected m_Password As String = String.Empty

    Protected m_ExitCode As Integer
    Protected m_PathfinderCore As PathfinderCore
    Protected m_ConnectionHome As ISapClient
    Private ReadOnly m_WaitForExit As ManualResetEvent
    Private m_ManagerStarted As Boolean
    Private m_ShuttingDown As Boolean

    Public Sub New(Optional ByVal waitForExit As ManualResetEvent = Nothing)
        m_WaitForExit = If(waitForExit, New ManualResetEvent(False))
    End Sub

    Public MustOverride ReadOnly Property Manager_SapObjectName As String

    ''' <summary>Makes the manager for home's init request; False when that failed.</summary>
    Protected MustOverride Function ProcessSapInit(ByVal message As SapMessage) As Boolean

    Public ReadOnly Property WaitForExit As ManualResetEvent
        Get
            Return m_WaitForExit
        End Get
    End Property

    Public Overridable Sub SetupAndStartup()
        m_PathfinderCore = New PathfinderCore()
        AddHandler m_PathfinderCore.NeedSendSapMessageHome, Sub(sender, message) SendBackHome(message)

        Dim client As New SapClient(IPAddress.Parse(m_HomeAddress), m_HomePort)
        m_ConnectionHome = client
        AddHandler client.MessageRx, AddressOf m_ConnectionHome_MessageRx
        AddHandler client.ConnectedChanged, AddressOf m_ConnectionHome_ConnectedChanged
        client.ConnectBlocking()
        If Not client.Connected Then
            sm_Logger.Error("Could not connect to home at {0}:{1}", m_HomeAddress, m_HomePort)
            m_ExitCode = 1
            m_WaitForExit.Set()
            Return
        End If
        If Not String.IsNullOrEmpty(m_UserName) Then
            client.Submit_Message(New SapMessage(SapMessage.Operations.Login, m_UserName, New List(Of String) From {m_Password}))
        End If
    End Sub

    Public Overridable Sub ShutdownAndCleanup()
        m_ShuttingDown = True
        If m_ConnectionHome IsNot Nothing Then m_ConnectionHome.DisconnectBlocking()
        If m_PathfinderCore IsNot Nothing Then m_PathfinderCore.Dispose()
        Environment.ExitCode = m_ExitCode
    End Sub

    Protected Sub SendBackHome(ByVal message As SapMessage)
        If m_ConnectionHome IsNot Nothing Then m_ConnectionHome.Submit_Message(message)
    End Sub

    Private Sub m_ConnectionHome_ConnectedChanged(ByVal sender As Object, ByVal e As ConnectedChangedEventArgs)
        If Not e.Connected AndAlso Not m_ShuttingDown Then
            sm_Logger.Error("The connection to home ended.")
            m_ExitCode = 1
            m_WaitForExit.Set()
        End If
    End Sub

    ''' <summary>
    ''' Home's answers to what this process sent (login, ack, indi, nop, error) stop here, so the
    ''' two interpreters never answer each other's answers.
    ''' </summary>
    Private Sub m_ConnectionHome_MessageRx(ByVal sender As Object, ByVal e As IMessageReceivedEventArgs)
        Dim message As SapMessage = TryCast(e.Message, SapMessage)
        If message Is Nothing Then Return
        Dim op As String = message.Operation
        If IsOperation(op, SapMessage.Operations.Login) Then
            sm_Logger.Info("Login at home: {0}", message.ObjectPath)
        ElseIf IsOperation(op, SapMessage.Operations.Ack) OrElse IsOperation(op, SapMessage.Operations.Indi) OrElse
               IsOperation(op, SapMessage.Operations.Nop) OrElse IsOperation(op, SapMessage.Operations.Error) Then
            sm_Logger.Debug("From home: {0}", message.ToMessageString())
        ElseIf Not m_ManagerStarted AndAlso IsOperation(op, SapMessage.Operations.Init) AndAlso
               String.Equals(message.ObjectPath.Split(LwcpMessageBase.GetIdSeparator())(0), Manager_SapObjectName, StringComparison.OrdinalIgnoreCase) Then
            m_ManagerStarted = ProcessSapInit(message)
        Else
            m_PathfinderCore.Interpreter.ProcessMessage(m_ConnectionHome, message)
        End If
    End Sub

    Private Shared Function IsOperation(ByVal operation As String, ByVal name As String) As Boolean
        Return String.Equals(operation, name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A change of a SAP object's property is sent home as an indi when home subscribed to it.
    ''' </summary>
    Protected Sub SapObjectManager_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs)
        Dim source As ISapObject = TryCast(e.ObjectPath.Last(), ISapObject)
        If source Is Nothing OrElse String.IsNullOrEmpty(source.PrimaryObjectPath) OrElse m_ConnectionHome Is Nothing Then Return
        Dim value As Object = source.GetPropertyValueByName(e.PropertyName)
        Dim indi As New SapMessage(SapMessage.Operations.Indi, source.PrimaryObjectPath,
                                   New List(Of String) From {New SapMessageProperty(e.PropertyName, Convert.ToString(value)).ToString()})
        For Each subscription As SapMessage In m_ConnectionHome.Settings.Subscriptions.ToList()
            If SapInterpreter.CompareSubscriptionToMessage(subscription, indi, True, False, m_ConnectionHome) Then
                SendBackHome(indi)
                Exit For
            End If
        Next
    End Sub
End Class
