Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports SeltaVo.Pathfinder.PCPConversion.Clients

''' <summary>
''' The PCP/SAP engine behind PathfinderClassicEmulator: it answers the PCP commands of the
''' clients from its DataRoot and asks the emulator to send SAP and PCP messages through events.
''' </summary>
<SapObject()>
Public Class PfsInterpreter
    Inherits SapObject

    Private ReadOnly m_PendingRequests As New List(Of PendingPcpRequestItem)

    Public Event NeedRaiseDebugMessage(ByVal sender As Object, ByVal e As DebugMessageEventArgs)
    Public Event SceneListChanged As EventHandler(Of SceneListChangedEventArgs)
    Public Event SendRouterDefinitionChange As EventHandler(Of RouterDefinitionChangedEventArgs)
    Public Event SendPanelDefinitionChange As EventHandler(Of PanelDefinitionChangedEventArgs)
    Public Event SendPcpMessage(ByVal sender As Object, ByVal e As PcpMessageEventArgs)
    Public Event SendSapMessage(ByVal sender As Object, ByVal e As SendSapMessageEventArgs)

    Public ReadOnly Property DataRoot As New PfsDataRoot

    Public Property SapLoginState As Boolean

    Public Property SapSecurity As IUserSecurity

    Protected Sub OnSendPcpMessage(command As PcpCommand, client As IPcpClient)
        RaiseEvent SendPcpMessage(Me, New PcpMessageEventArgs(command, client))
    End Sub

    ''' <summary>
    ''' Answers one command of a client.
    ''' </summary>
    Public Sub ProcessPcpMessage(e As PcpMessageEventArgs)
        Dim message As PcpCommand = e.PcpMessage
        Select Case CType(message.Command, PcpClientToServerCommands)
            Case PcpClientToServerCommands.hdrCToS_UserPanelPing
                OnSendPcpMessage(New PcpCommand(PcpServerToClientCommands.hdrSToC_IsAliveResponse, message.RouterId, 0, 0, String.Empty), e.Client)
            Case Else
                RaiseEvent NeedRaiseDebugMessage(Me, New DebugMessageEventArgs("PCP command not handled: " & PcpCommand.ToLoggingString(message, True)))
        End Select
    End Sub

    ''' <summary>
    ''' Takes in a SAP message from home.
    ''' </summary>
    Public Sub ProcessSapMessage(message As SapMessage)
    End Sub

    ''' <summary>
    ''' Drops the requests of a client that has gone.
    ''' </summary>
    Public Sub ClearClientFromPendingRequests(client As IPcpClient)
        SyncLock m_PendingRequests
            m_PendingRequests.RemoveAll(Function(item) item.Message.Client Is client)
        End SyncLock
    End Sub

    Public Overrides Function GetSapObjectName() As String
        Return "PfsInterpreter"
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Return MyBase.GetBasePropertyValueByName(propertyName)
    End Function

    Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
        Return New List(Of String)
    End Function

End Class
