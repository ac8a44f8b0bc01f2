' Applies incoming LWCP messages to the data root and drives a two-stage sync of that root.
' SyncLwcpRoot_LevelOne marks level one as syncing and sends a SUPV state query, then an
' AppControl ShowProfID query. m_Client_MessageRx applies each received LWCP message and raises
' property-changed for each reported change. It ends level one when an AppControl reply arrives
' during that phase, which starts level two on the sending client. After that, messages for other
' objects let Check_IsLevelTwoSyncComplete decide when level two is done. The SapObject members
' expose ShortId, AuthoritativeSource, Clients and LwcpDataRoot by name, and only ShortId can be
' written.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo
Imports System.Threading
Imports SeltaVo.Pathfinder.Io

Namespace Lwcp
    <SapObject("LwcpInterpreter", False, False, False)> _
    Public Class LwcpInterpreter_Element
        Inherits LwcpInterpreter

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpInterpreter_Element).FullName)

        ''' <summary>
        ''' All three constructors pass their arguments straight to the base class, and clients are
        ''' the authoritative source unless another is given.
        ''' </summary>
        Public Sub New(Optional ByVal authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)
            MyBase.New(authoritativeSource)
        End Sub

        Public Sub New(ByVal client As LwcpClient, Optional ByVal authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)
            MyBase.New(client, authoritativeSource)
        End Sub

        Public Sub New(ByVal root As ILwcpRoot, ByVal client As LwcpClient, Optional ByVal authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)
            MyBase.New(root, client, authoritativeSource)
        End Sub

        ''' <summary>
        ''' Interpretation Incoming Messages
        ''' </summary>
        Protected Overrides Sub m_Client_MessageRx(sender As Object, e As IMessageReceivedEventArgs)
            Dim msgRx = TryCast(e, MessageReceivedEventArgs(Of LwcpMessage))
            Dim dataRoot = TryCast(MyBase.DataRoot, ILwcpRoot)

            Dim anyGroup As Boolean = False
            Dim syncComplete As Boolean = False

            ' If the payload is not an LwcpMessage, or the data root is not an ILwcpRoot, the
            ' handler does nothing, so neither sync flag moves.
            If dataRoot IsNot Nothing AndAlso msgRx IsNot Nothing Then
                'the update returns a list of properties that changed, this allows us to 'prod'
                'the object to either request further properties or send events to listeners
                'inform them that something has changed on the object

                Dim allCh = dataRoot.ExecuteUpdate(msgRx)
                ' Each change is raised together with the message that caused it, so a listener
                ' can tell which reply produced the new value.
                For Each ch In allCh
                    ch.ChangedObject.RaiseSapPropertyChanged(ch.ChangedPropertyName, ch.OriginatingMessage)
                    'if required raise the property changed event for objects, 
                    'or send a get message to retrieve more properties 
                Next

                ' The path test ignores case, so the "AppControl" request sent by
                ' SyncLwcpRoot_LevelOne matches this check.
                If String.Equals(msgRx.Message.ObjectPath, "appcontrol", StringComparison.OrdinalIgnoreCase) Then
                    'this is a system object update, check to see if we're currently in sync
                    'and set the flag for sync complete
                    If m_LevelOne_Syncing Then
                        syncComplete = True
                    End If
                Else
                    ' Any other object path counts as group data, and that is what feeds the
                    ' level-two completion check below.
                    anyGroup = True
                End If

            End If


            ' A repeated AppControl reply has no effect: once level one is complete the Else
            ' branch runs, and anyGroup is False for AppControl, so nothing happens.
            If syncComplete AndAlso Not m_LevelOne_SyncComplete Then
                m_LevelOne_Syncing = False
                m_LevelOne_SyncComplete = True
                MyBase.OnLevelOne_SyncComplete(EventArgs.Empty)

                ' Level two starts only on the client that delivered the completing reply, and
                ' only if no level-two sync is running or finished. A sender that is not an
                ' LwcpClient leaves level two unstarted.
                Dim cli = TryCast(sender, LwcpClient)
                If cli IsNot Nothing Then


                    If Not m_LevelTwo_SyncComplete AndAlso Not m_LevelTwo_Syncing Then
                        m_LevelTwo_Syncing = True
                        SyncLwcpRoot_LevelTwo(cli)
                    End If

                End If

            Else
                If anyGroup AndAlso Not m_LevelTwo_SyncComplete Then
                    Check_IsLevelTwoSyncComplete()
                End If
            End If

        End Sub

        ''' <summary>
        ''' A Nothing client means every connected client is synced through the recursive branch. A
        ''' given client is synced only if it is in Clients and connected; otherwise nothing is sent
        ''' and no event is raised.
        ''' </summary>
        Protected Overrides Sub SyncLwcpRoot_LevelOne(ByVal client As IProtocolClient)
            If client IsNot Nothing Then
                Dim cli = TryCast(client, LwcpClient)
                If cli IsNot Nothing Then
                    If Clients.Contains(cli) AndAlso cli.Connected Then
                        ' The syncing flag is set under the write lock before any request goes
                        ' out, so the reply handler sees it set when the AppControl answer
                        ' arrives. With an infinite timeout, TryEnterWriteLock waits until it gets
                        ' the lock.
                        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                            m_LevelOne_Syncing = True
                            m_ThreadLocker.ExitWriteLock()
                        End If
                        MyBase.OnLevelOne_SyncStarted(EventArgs.Empty)
                        ' Requests are submitted in order: supervisor state first, then
                        ' AppControl, whose reply is the one the handler uses to end level one.
                        cli.Submit_Message(LwcpMessage.CommonMessages.Get_Supv_State)

                        Dim propList = New List(Of String)
                        propList.Add("ShowProfID")
                        Dim msg = New LwcpMessage(LwcpMessage.Operations.Get, "AppControl", propList, Nothing)
                        cli.Submit_Message(msg)
                    End If
                End If
            Else

                ' Each connected client re-enters this method and is checked again for membership
                ' in Clients.
                For Each cli As LwcpClient In Clients.Where(Function(c) c.Connected)
                    SyncLwcpRoot_LevelOne(cli)
                Next

            End If

        End Sub

#Region " Self Sapiens Implementations "

        Public Overrides Function GetSapObjectName() As String
            Return "LwcpInterpreter"
        End Function

        ''' <summary>
        ''' Only ShortId can be written, and the value is cleaned first, so a quoted " 7 " is stored
        ''' as 7. The returned list holds the name as the caller spelled it when the value changed,
        ''' and is empty otherwise, including for unknown names.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ShortId = cleanValue Then
                    Me.ShortId = cleanValue
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "AuthoritativeSource", StringComparison.OrdinalIgnoreCase) Then
                'this is a read only property
            End If

            Dim out As New List(Of String)
            If changed Then
                out.Add(PropertyName)
            End If
            Return out
        End Function

        ''' <summary>
        ''' Known names match without regard to case. An unknown name, or a known property whose
        ''' value is Nothing, falls through to the base class lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim out As Object = Nothing
            If String.Equals(propertyName, "LwcpDataRoot", StringComparison.OrdinalIgnoreCase) Then
                out = LwcpDataRoot
            ElseIf String.Equals(propertyName, "Clients", StringComparison.OrdinalIgnoreCase) Then
                out = Clients
            ElseIf String.Equals(propertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then
                out = ShortId
            ElseIf String.Equals(propertyName, "AuthoritativeSource", StringComparison.OrdinalIgnoreCase) Then
                out = Me.AuthoritativeSource
            End If

            If out Is Nothing Then
                out = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return out
        End Function

#End Region

    End Class

End Namespace
