Imports System.Threading
Imports SeltaVo.Pathfinder.File
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Utilities
Imports SeltaVo.Pathfinder.Sap2
Imports System.Net
Imports System.Net.Sockets

Namespace Clustering

    ''' <summary>
    ''' Runs a node's attempt to join an existing cluster as a chain of states that is driven mostly
    ''' by events. JoinToCluster starts a background task that resolves the endpoint and begins an
    ''' asynchronous SapClient connection. After that, the connection events and
    ''' m_Connection_MessageRx move the join forward, choosing what to do from the current
    ''' JoinProgress: login, node-list query, node init, then the backup request. The backup is then
    ''' downloaded over HTTP and restored by starting an external process. Every state change goes
    ''' through the JoinProgress setter, which resets fields on Idle and undoes remote changes on
    ''' Failed, so each failure path sets Failed and then Idle.
    ''' </summary>
    Public Class ClusterJoinEngine

        'basic flow through states
        '1) idle
        '2) starting
        '3) parsing IP - basic state transition before we start trying to connect to our sap2 service on the IP
        '4) connecting - does an async connection state transition goes directly to 5 or 6
        '5) connected - successfully connected, next it sends a login request.
        '6) failed - we didn't successfully connect, just fail and go directly back to 1, Idle. 
        '7) Login - sending login request
        '8) Login successful - sending and receiving of clustereEnum and adding self to the cluster as a node and joining the cluster
        '9) Requesting backup - sending down command to generate backup
        '10) Backup created - down and up and recieving of lines in the backup file
        '11) Backup streamed to cache file - uploading of lines in the backup file
        '12) Delete backup from source
        ' if delete backup from source fails we probably didn't have proper permissions
        '13) Delete backup from this server's backups folder
        '14) Download backup from path
        '15) Backup downloaded
        '16) Delete backup from this server's backups folder
        '17) Restart system and recover backup state

        'join to cluster should be done in multiple phases via different methods and raise events showing state changes so UI can be updated

        Private m_ThreadLocker As New ReaderWriterLockSlim
        Private m_JoinProgress As JoinState = JoinState.Idle
        Private m_Ip As String
        Private m_ClusterPassword As String
        ''' <summary>
        ''' Guards only the Starting, ParsingIp and Connecting states; once Connected is reached the
        ''' timer is switched off.
        ''' </summary>
        Private WithEvents m_JoinTimoutTimer As New Timers.Timer
        Private m_Disconnecting As Boolean
        ''' <summary>
        ''' Random transaction id that tags the node-list Get request, so the DONE reply for that
        ''' request can be told apart from other traffic.
        ''' </summary>
        Private m_NodeRequestTxid As Integer
        Private m_FoundNode As Boolean
        ''' <summary>
        ''' Stays Nothing until SendNodeInit records the new node's endpoint; the
        ''' SendingNodeInitCommand branch ignores messages until then.
        ''' </summary>
        Private m_LocalAxiaEndpoint As IPEndPoint
        ''' <summary>
        ''' Holds a bare file name with no directory. ResetChanges also uses it to know whether a
        ''' backup must be removed on failure.
        ''' </summary>
        Private m_BackupFileName As String
        ''' <summary>
        ''' Holds the backup state as text and is compared against BackupState enum names.
        ''' </summary>
        Private m_BackupState As String

        ''' <summary>
        ''' The same account name is used for the SAP login and for the HTTP credentials of the
        ''' backup download.
        ''' </summary>
        Public Shared sm_ClusterAdminUserName As String = "ClusterAdmin"
        ''' <summary>
        ''' Interval in milliseconds, so 60000 is 60 seconds. It is read only in the constructor, so
        ''' changing it affects only instances created afterwards.
        ''' </summary>
        Public Shared sm_Timeout As Integer = 60000

        Public Property JoinProgress As JoinState
            Get
                Dim state As JoinState = JoinState.Idle

                ' A timeout of -1 waits with no limit. If the lock were not taken, the getter
                ' would report Idle.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    state = m_JoinProgress
                    m_ThreadLocker.ExitReadLock()
                End If

                Return state
            End Get
            Set(value As JoinState)
                Dim success As Boolean = False

                ' The lock is released before the event and the resets run. This matters because
                ' ResetChanges and event handlers set JoinProgress again, and a default
                ' ReaderWriterLockSlim throws on recursive entry.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    ' Setting the current value again raises nothing and runs no reset, so the
                    ' repeated Starting in StartJoin is silent.
                    If m_JoinProgress <> value Then
                        m_JoinProgress = value
                        success = True
                    End If

                    m_ThreadLocker.ExitWriteLock()
                End If

                If success Then

                    OnJoinStateChanged(value)

                    ' Failed runs ResetChanges while the connection is still open; the Idle that
                    ' callers set right after it then disconnects and clears fields. That is why
                    ' failure paths set the two states in this order.
                    If value = JoinState.Idle Then
                        ResetParameters()
                    ElseIf value = JoinState.Failed Then
                        ResetChanges()
                    End If

                End If
            End Set
        End Property

        Public ReadOnly Property ClusterPassword As String
            Get
                Return m_ClusterPassword
            End Get
        End Property

        Public Event JoinStateChanged As EventHandler(Of JoinStateChangedEventArgs)

        ''' <summary>
        ''' Wraps a bare state in event args so the setter can raise the event with a single call.
        ''' </summary>
        Private Overloads Sub OnJoinStateChanged(e As JoinState)
            OnJoinStateChanged(New JoinStateChangedEventArgs(e))
        End Sub

        Private Overloads Sub OnJoinStateChanged(e As JoinStateChangedEventArgs)
            RaiseEvent JoinStateChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Arms the timer's interval but leaves it stopped; StartJoin enables it.
        ''' </summary>
        Public Sub New()
            m_JoinTimoutTimer.Interval = sm_Timeout
            m_JoinTimoutTimer.Enabled = False

            ResetParameters()
        End Sub

        ''' <summary>
        ''' Returns the engine to a fresh Idle state. It stops the timer, blocks until an open
        ''' connection is closed, clears the target and the learned backup details, and picks a new
        ''' transaction id for the next attempt.
        ''' </summary>
        Private Sub ResetParameters()
            Dim r As Random = New Random()

            m_JoinTimoutTimer.Enabled = False

            m_Ip = String.Empty
            m_ClusterPassword = String.Empty

            If m_Connection IsNot Nothing AndAlso m_Connection.Connected Then
                m_Connection.DisconnectBlocking()
            End If

            m_Connection = Nothing
            m_Disconnecting = False
            m_FoundNode = False
            m_LocalAxiaEndpoint = Nothing
            ' Random.Next excludes its upper bound, so the id falls in 900 to 8999, for example
            ' 4321.
            m_NodeRequestTxid = r.Next(900, 9000)
            m_BackupFileName = String.Empty
            m_BackupState = String.Empty
        End Sub

        ''' <summary>
        ''' Undoes what this attempt added on the remote side, and only while still connected. It
        ''' deletes this node's entry, and if a backup name was learned, it asks the source to
        ''' remove the backup and deletes the local copy. Each step sets its own JoinProgress, which
        ''' raises events in the middle of the failure.
        ''' </summary>
        Private Sub ResetChanges()
            If m_Connection IsNot Nothing AndAlso m_Connection.Connected Then
                SendNodeDel()
                If m_BackupFileName <> String.Empty Then
                    SendDeleteBackup(m_BackupFileName)
                    DeleteLocalBackup(m_BackupFileName)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Fires on a timer thread. Later states are left alone, so a slow login or backup cannot
        ''' be cut short by this timeout.
        ''' </summary>
        Private Sub m_JoinTimoutTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_JoinTimoutTimer.Elapsed
            'our connection timed out, fail and go to join state reset to idle for another attempt
            Dim state As JoinState = JoinProgress
            If state = JoinState.Starting OrElse state = JoinState.ParsingIp OrElse state = JoinState.Connecting Then
                JoinProgress = JoinState.Failed
                JoinProgress = JoinState.Idle
            End If
        End Sub

        Private WithEvents m_Connection As sap2.SapClient
        Private Sub m_Connection_Connection_Established(sender As Object, e As EventArgs) Handles m_Connection.Connection_Established
            'connected so update our join state and send login
            m_JoinTimoutTimer.Enabled = False
            JoinProgress = JoinState.Connected
            SendLogin()
        End Sub

        Private Sub m_Connection_Connection_Refused(sender As Object, e As EventArgs) Handles m_Connection.Connection_Refused
            JoinProgress = JoinState.Failed
            JoinProgress = JoinState.Idle
        End Sub

        Private Sub m_Connection_Connection_Timedout(sender As Object, e As EventArgs) Handles m_Connection.Connection_Timedout
            JoinProgress = JoinState.Failed
            JoinProgress = JoinState.Idle
        End Sub

        ''' <summary>
        ''' Incoming messages are read according to the current state; a message that does not fit
        ''' that state's checks is ignored.
        ''' </summary>
        Private Sub m_Connection_MessageRx(sender As Object, e As IMessageReceivedEventArgs) Handles m_Connection.MessageRx

            Select Case JoinProgress

                Case JoinState.SendingLogin

                    ' A Login reply counts as success only when its object path reads
                    ' "successful"; any other Login reply fails the join.
                    If String.Equals(e.Message.Operation, sap2.SapMessage.Operations.Login, StringComparison.OrdinalIgnoreCase) Then

                        If String.Equals(e.Message.ObjectPath, "successful", StringComparison.OrdinalIgnoreCase) Then
                            JoinProgress = JoinState.LoginSucceeded
                            SendRequestForNodes()
                        Else
                            JoinProgress = JoinState.Failed
                            JoinProgress = JoinState.Idle
                        End If

                    Else

                        ' Login outcome can also arrive as a root-path message whose first
                        ' property starts with "logged". "logged=TRUE" succeeds, any other
                        ' "logged..." value fails, and other properties are ignored.
                        If e.Message.ObjectPath = sap2.SapMessage.GetObjectSeparator Then

                            If e.Message.PropertyList.Count > 0 Then

                                If String.Equals(e.Message.PropertyList(0), "logged=TRUE", StringComparison.OrdinalIgnoreCase) Then
                                    JoinProgress = JoinState.LoginSucceeded
                                    SendRequestForNodes()
                                ElseIf e.Message.PropertyList(0).IndexOf("logged", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    JoinProgress = JoinState.Failed
                                    JoinProgress = JoinState.Idle
                                End If

                            End If

                        End If
                    End If
                Case JoinState.RequestingClusterNodeList

                    ' Because the test is greater than zero, a match counts only when the
                    ' ClusterNode type name appears after the first character of the path. A reply
                    ' naming a node moves on to node init.
                    If e.Message.ObjectPath.IndexOf(SapObject.GetSapObjectNameByType(GetType(ClusterNode)), 0, StringComparison.OrdinalIgnoreCase) > 0 Then
                        m_FoundNode = True
                        JoinProgress = JoinState.IsInACluster
                        SendNodeInit()
                    Else

                        ' If no node appears, the join waits for the reply that ends the
                        ' transaction. A DONE message carrying m_NodeRequestTxid (for example
                        ' "4321") means no node was found, and the join fails.
                        Dim message As SapMessage = TryCast(e.Message, SapMessage)

                        If message IsNot Nothing Then

                            Dim m As ILwcpMessageSystemItem = message.GetSystemItemByName(SapMessageSystemItem.Types.Trxi)

                            If String.Equals(m.Value, m_NodeRequestTxid.ToString) AndAlso message.SystemItem_Done = True Then
                                'if the last message is a DONE message from the transaction the end of our transaction
                                JoinProgress = JoinState.Failed
                                JoinProgress = JoinState.Idle
                            End If

                        End If

                    End If
                Case JoinState.SendingNodeInitCommand

                    If m_LocalAxiaEndpoint Is Nothing Then
                        Exit Select
                    End If

                    ' The key is the ClusterNode type name, the id separator and the local
                    ' endpoint in brackets. Any path containing it past its first character
                    ' confirms that this node was created remotely.
                    Dim m_CurrentNodeKey As String = SapObject.GetSapObjectNameByType(GetType(ClusterNode)) & LwcpMessageBase.GetIdSeparator() & "[" & m_LocalAxiaEndpoint.ToString & "]"

                    If e.Message.ObjectPath.IndexOf(m_CurrentNodeKey, 0, StringComparison.OrdinalIgnoreCase) > 0 Then
                        ' Both states are set in turn so listeners see each one. The Sleep then
                        ' blocks the thread that runs this handler for five seconds before the
                        ' backup is requested.
                        JoinProgress = JoinState.NodeInitSuccessful

                        'we are now in the cluster, wait before requesting the backup
                        JoinProgress = JoinState.Pausing5seconds
                        Thread.Sleep(5000)

                        RequestBackup()
                    End If

                ' Backup-generator updates may carry the state and the file name in the same
                ' message or in separate ones. Both values are kept in fields so the success check
                ' works in either case.
                Case JoinState.RequestingBackup

                    'check the messages here for the results of the backup generation and check for success
                    If e.Message.ObjectPath.IndexOf(SapObject.GetSapObjectNameByType(GetType(BackupGenerator)), 0, StringComparison.OrdinalIgnoreCase) > 0 Then
                        Dim message As SapMessage = TryCast(e.Message, SapMessage)
                        If message IsNot Nothing Then
                            Dim properies As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList()

                            If properies.ContainsKey(BackupGenerator.sm_BackupState_PropertyName) Then
                                'we parse the backup state and if it's failed stop here no reason to keep processing
                                Dim backupStateProperty As SapMessageProperty = properies(BackupGenerator.sm_BackupState_PropertyName)
                                m_BackupState = backupStateProperty.Value

                                ' After Failed and then Idle, ResetParameters has cleared
                                ' m_BackupState, so the success check below cannot fire for this
                                ' message.
                                If backupStateProperty.Value = BackupState.Failed.ToString Then
                                    JoinProgress = JoinState.Failed
                                    JoinProgress = JoinState.Idle
                                End If

                            End If

                            If properies.ContainsKey(BackupGenerator.sm_LastBackupFile_PropertyName) Then
                                'if the backup is successful parse the file name
                                Dim backupFileNameProperty As SapMessageProperty = properies(BackupGenerator.sm_LastBackupFile_PropertyName)
                                ' GetFileName drops any directory the source reports, so
                                ' "a/b/name" becomes "name". Only that name is used locally and in
                                ' the download URL.
                                m_BackupFileName = System.IO.Path.GetFileName(backupFileNameProperty.Value)

                            End If

                            ' Needs a Succeeded state and a known file name together. Whichever of
                            ' them arrives last starts the download.
                            If m_BackupState = BackupState.Succeeded.ToString AndAlso m_BackupFileName <> String.Empty Then
                                JoinProgress = JoinState.BackupCreated
                                RetrieveBackup(m_BackupFileName)
                            End If

                        End If

                    End If

            End Select

        End Sub

        ''' <summary>
        ''' Calls made when the engine is not Idle are ignored. Setting Starting here, on the
        ''' caller's thread, makes an immediate second call see a busy engine.
        ''' </summary>
        Public Sub JoinToCluster(ip As String, clusterPassword As String)
            If JoinProgress = Clustering.JoinState.Idle Then
                JoinProgress = JoinState.Starting

                m_Ip = ip
                m_ClusterPassword = clusterPassword

                ' The rest of the join runs on a thread-pool task, so the caller returns at once.
                Dim t = New Task(AddressOf StartJoin)
                t.Start()
            End If
        End Sub

        Private Sub StartJoin()

            m_JoinTimoutTimer.Enabled = True

            'there's probably more to this back and forth protocol, but in short it's a connection attemp, then if successful send a login command
            Dim r As IPAddress = IPAddress.Any
            JoinProgress = JoinState.Starting

            ' GetEndpoint parses the stored target. A Nothing result fails the attempt before any
            ' connection is made.
            JoinProgress = JoinState.ParsingIp

            Dim endpoint As IPEndPoint = File.MasterSettings.GetEndpoint(m_Ip)

            If endpoint IsNot Nothing Then
                m_Connection = New sap2.SapClient(endpoint.Address, endpoint.Port, Nothing)
                ' The state is set before StartConnect so that the connection events, which may
                ' fire at any time after it, find Connecting.
                JoinProgress = JoinState.Connecting
                'once we get this updated state we'll wait for the Sap2Client to make the connection_established event
                m_Connection.StartConnect()

            Else
                JoinProgress = JoinState.Failed
                m_Connection = Nothing
                JoinProgress = JoinState.Idle
            End If

        End Sub

        ''' <summary>
        ''' The state is set before submitting, so the reply is read under SendingLogin. The
        ''' password comes from JoinToCluster.
        ''' </summary>
        Private Sub SendLogin()
            JoinProgress = JoinState.SendingLogin
            'something like send a login, rather the sending is done somewhere else, we exit the method safely and wait for an event to trigger when the travelss

            Dim m = New sap2.SapMessage(sap2.SapMessage.Operations.Login, sap2.SapMessage.GetObjectSeparator().ToString, Nothing, Nothing)
            m.PropertyList.Add(New sap2.SapMessageProperty("username", sm_ClusterAdminUserName).ToString)
            m.PropertyList.Add(New sap2.SapMessageProperty("password", m_ClusterPassword).ToString)
            m_Connection.Submit_Message(m)
        End Sub

        Private Sub SendRequestForNodes()

            JoinProgress = JoinState.RequestingClusterNodeList

            ' The path is ClusterManager with id 0 followed by an object separator, so the Get
            ' asks for that manager's children.
            Dim objectSap2Path As String = SapObject.GetSapObjectNameByType(GetType(ClusterManager)) & LwcpMessageBase.GetIdSeparator.ToString & "0" & sap2.SapMessage.GetObjectSeparator.ToString

            Dim sm As New sap2.SapMessage(sap2.SapMessage.Operations.Get, objectSap2Path, Nothing, Nothing)
            sm.SystemItem_Done = True
            sm.SystemItem_Unsorted = True
            ' The Trxi item carries m_NodeRequestTxid, which the handler matches to recognise the
            ' end of this request.
            sm.SystemItemList.Add(New sap2.SapMessageSystemItem(sap2.SapMessageSystemItem.Types.Trxi, m_NodeRequestTxid.ToString))
            m_Connection.Submit_Message(sm)

        End Sub

        ''' <summary>
        ''' First subscribes to ClusterManager 0 one level deep so node changes are pushed back. It
        ''' then sends the init messages for a new ClusterNode under that manager. The endpoint is
        ''' stored before submitting so the confirmation can be matched.
        ''' </summary>
        Private Sub SendNodeInit()
            JoinProgress = JoinState.SendingNodeInitCommand
            'subscribe to cluster then
            Dim parentObjectPath As String = SapObject.GetSapObjectNameByType(GetType(ClusterManager)) & LwcpMessageBase.GetIdSeparator() & "0"

            Dim m As New sap2.SapMessage(sap2.SapMessage.Operations.Sub, parentObjectPath, Nothing, Nothing)
            m.SystemItem_MaxDepth = 1
            m_Connection.Submit_Message(m)

            Dim n As New ClusterNode
            n.LastSync = DateTimeOffset.Now
            Dim n2List As List(Of SapMessage) = n.GenerateSap2InitMessages(
                SapObject.GetSapObjectNameByType(GetType(ClusterManager)) & LwcpMessageBase.GetIdSeparator() & "0",
                False
            )

            ' If no init message is generated, nothing is sent and m_LocalAxiaEndpoint stays
            ' Nothing, so the join waits in SendingNodeInitCommand until the timer or a failure
            ' ends it.
            If n2List.Count > 0 Then
                Dim n2 As SapMessage = n2List.First
                m_LocalAxiaEndpoint = n.AxiaEndpoint
                m_Connection.Submit_Message(n2) 'just send the first but there's only one item in the array
            End If

        End Sub

        ''' <summary>
        ''' Deletes the path ClusterManager 0 followed by the name and id that a fresh ClusterNode
        ''' reports. It relies on that name identifying this machine's node.
        ''' </summary>
        Private Sub SendNodeDel()
            JoinProgress = JoinState.RemovingNodeDueToJoinFailure
            Dim n As New ClusterNode
            Dim parentObjectPath As String = SapObject.GetSapObjectNameByType(GetType(ClusterManager)) & LwcpMessageBase.GetIdSeparator() & "0"
            parentObjectPath &= sap2.SapMessage.GetObjectSeparator() & n.GetSapObjectNameWithId

            Dim n2 As New sap2.SapMessage(sap2.SapMessage.Operations.Del, parentObjectPath, Nothing, Nothing)
            m_Connection.Submit_Message(n2)

        End Sub

        ''' <summary>
        ''' The subscription is sent before the TakeBackup Set so that the generator's later state
        ''' and file-name changes reach m_Connection_MessageRx.
        ''' </summary>
        Private Sub RequestBackup()

            JoinProgress = JoinState.RequestingBackup
            Dim backupObjectPath As String = GetBackupGeneratorObjectPath()
            Dim bKeepOpen As New sap2.SapMessage(sap2.SapMessage.Operations.Sub, backupObjectPath, Nothing, Nothing)
            bKeepOpen.SystemItem_MaxDepth = 1
            m_Connection.Submit_Message(bKeepOpen)

            Dim b As New sap2.SapMessage(sap2.SapMessage.Operations.Set, backupObjectPath, Nothing, Nothing)
            b.PropertyList.Add(New sap2.SapMessageProperty(BackupGenerator.sm_TakeBackup_PropertyName, Boolean.TrueString).ToString)
            'this command wil lgenerate a backup but will expire our connection to it so we need the bKeepOpen to follow any changes
            m_Connection.Submit_Message(b)

        End Sub

        ''' <summary>
        ''' Asks the source to drop the named backup by setting the RemoveBackup property. It is
        ''' used both when undoing a failed join and after a successful download.
        ''' </summary>
        Private Sub SendDeleteBackup(fileName As String)
            JoinProgress = JoinState.SendingDeleteBackup
            Dim b As New sap2.SapMessage(sap2.SapMessage.Operations.Set, GetBackupGeneratorObjectPath(), Nothing, Nothing)
            b.PropertyList.Add(New sap2.SapMessageProperty(BackupGenerator.sm_RemoveBackup_PropertyName, fileName).ToString)

            m_Connection.Submit_Message(b)
        End Sub

        ''' <summary>
        ''' Only the local backups folder is touched; a file that is already missing is skipped
        ''' quietly.
        ''' </summary>
        Private Sub DeleteLocalBackup(fileName As String)
            JoinProgress = JoinState.DeletingLocalBackup

            Dim backupFilePath As String = System.IO.Path.Combine(File.MasterSettings.sm_BackupsFolder, fileName)

            If System.IO.File.Exists(backupFilePath) Then
                System.IO.File.Delete(backupFilePath)
            End If

        End Sub

        ''' <summary>
        ''' Downloads from the source host with the cluster credentials, using the stored target
        ''' text as the host part of the URL. Any exception fails the join, and ResetChanges then
        ''' removes the remote node, the remote backup and any partial local file. On success the
        ''' source's copy is deleted and the restore begins.
        ''' </summary>
        Private Sub RetrieveBackup(fileName As String)

            JoinProgress = JoinState.DownloadingBackupFile

            Dim downloadSucceeded As Boolean = False
            Dim backupFilePath As String = System.IO.Path.Combine(File.MasterSettings.sm_BackupsFolder, fileName)

            Dim client As WebClient = New WebClient

            Try
                client.Credentials = New System.Net.NetworkCredential(sm_ClusterAdminUserName, m_ClusterPassword)
                client.DownloadFile("http://" & m_Ip & "/backups/" & fileName, backupFilePath)
                JoinProgress = JoinState.DownloadedBackupFile
                downloadSucceeded = True
            Catch e As Exception
                JoinProgress = JoinState.Failed
                JoinProgress = JoinState.Idle
            Finally
                client.Dispose()
            End Try

            If downloadSucceeded Then
                SendDeleteBackup(fileName)
                RestoreAndReboot(backupFilePath)
            End If
        End Sub

        ''' <summary>
        ''' Starts the restore on the downloaded file. On success it passes through RestoreStarted
        ''' and Succeeded to Idle; because Failed is skipped, the remote node entry stays, and Idle
        ''' closes the connection.
        ''' </summary>
        Private Sub RestoreAndReboot(localFilePath As String)
            JoinProgress = JoinState.RestoreAndReboot

            If System.IO.File.Exists(localFilePath) Then
                Dim restoreProcess As Process
                Dim restoreInfo As ProcessStartInfo = New ProcessStartInfo

                With restoreInfo

                    ' On Linux the restore script runs under setsid, so it is started in a new
                    ' session apart from this process.
                    If File.MasterSettings.sm_EnvironmentIsLinux Then
                        .FileName = "/usr/bin/setsid"
                        ' Double quotes inside the path are escaped with a backslash, so the path
                        ' reaches the script as one quoted argument.
                        .Arguments = "/srv/www/shell/restore_pfcore.sh """ & localFilePath.Replace("""", "\""") & """ False"
                    Else
                        .FileName = "notepad.exe"
                    End If
                    .UseShellExecute = False
                    .RedirectStandardError = False
                    .RedirectStandardOutput = False
                End With

                restoreProcess = New Process()

                restoreProcess.StartInfo = restoreInfo

                Try
                    restoreProcess.Start()

                    JoinProgress = JoinState.RestoreStarted
                    JoinProgress = JoinState.Succeeded
                    JoinProgress = JoinState.Idle

                Catch e As Exception

                    JoinProgress = JoinState.CouldNotStartProcess
                    JoinProgress = JoinState.Failed
                    JoinProgress = JoinState.Idle

                Finally
                    ' Disposing the Process object frees only its handle; the restore process it
                    ' started keeps running.
                    restoreProcess.Dispose()
                End Try

            Else
                ' A missing file is reported as its own state before the usual Failed then Idle.
                JoinProgress = JoinState.LocalBackupFileDoesNotExist
                JoinProgress = JoinState.Failed
                JoinProgress = JoinState.Idle
            End If
        End Sub


        ''' <summary>
        ''' Builds the path for BackupGenerator 0 under ClusterManager 0. It is shared so that code
        ''' outside this class can address the same object.
        ''' </summary>
        Public Shared Function GetBackupGeneratorObjectPath() As String
            Return SapObject.GetSapObjectNameByType(GetType(ClusterManager)) & LwcpMessageBase.GetIdSeparator() & "0" & SapMessage.GetObjectSeparator() &
                SapObject.GetSapObjectNameByType(GetType(BackupGenerator)) & LwcpMessageBase.GetIdSeparator() & "0"
        End Function

    End Class

End Namespace
