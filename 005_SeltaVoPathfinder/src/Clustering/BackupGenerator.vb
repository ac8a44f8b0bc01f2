' Runs an external backup program on request and publishes the outcome as properties of a SAP
' object. Writing TakeBackup starts a background task. The task launches the program with a
' timestamped .tgz path and waits for it. It then records the file, the state and the attempt
' time, while a one-minute timer kills a process that runs too long. The four stored property
' values share one ReaderWriterLockSlim, and each setter raises a change notification after
' releasing it. SetPropertyValueByName and GetPropertyValueByName match names case-insensitively,
' and GetPropertyValueByName passes unmatched names to the base class.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports System.Threading.Tasks
Imports System.Timers
Imports NLog

Namespace Clustering
<SapObject>
Public Class BackupGenerator
    Inherits SapObject

    ''' <summary>
    ''' Shared by the caller threads and the backup task; it protects the backing fields of
    ''' LastBackupFile, BackupState, LastAttempt and IsRunning.
    ''' </summary>
    Private m_ThreadLocker As ReaderWriterLockSlim

    Public Shared sm_Logger As Logger = LogManager.GetLogger(GetType(BackupGenerator).FullName)

    ''' <summary>
    ''' Used both as the change-notification name and as the key matched case-insensitively in the
    ''' by-name lookups below.
    ''' </summary>
    Public Shared sm_LastBackupFile_PropertyName As String = "LastBackupFile"
    Private m_LastBackupFile As String
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
    Public Property LastBackupFile As String
        Get
            Dim result As String = String.Empty

            ' A timeout of -1 waits indefinitely, so the lock is normally taken; otherwise the
            ' empty default is returned.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_LastBackupFile
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get

        Set(value As String)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_LastBackupFile = value
                m_ThreadLocker.ExitWriteLock()
            End If

            ' Raised after the write lock is released, so a listener that reads the property back
            ' does not re-enter the lock while it is held.
            OnSapObjectPropertyChanged(sm_LastBackupFile_PropertyName)
        End Set
    End Property

    Public Shared sm_BackupState_PropertyName As String = "BackupState"
    Private m_BackupState As BackupState
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
    Public Property BackupState As BackupState
        Get
            Dim result As BackupState = BackupState.Unknown

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_BackupState
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get

        Set(value As BackupState)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_BackupState = value
                m_ThreadLocker.ExitWriteLock()
            End If

            OnSapObjectPropertyChanged(sm_BackupState_PropertyName)
        End Set
    End Property

    Public Shared sm_LastAttempt_PropertyName As String = "LastAttempt"
    Private m_LastAttempt As DateTimeOffset
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TIM, False, True)>
    Public Property LastAttempt As DateTimeOffset
        Get
            ' MinValue is also the constructor's initial value, so it reads as no attempt recorded
            ' yet.
            Dim result As DateTimeOffset = DateTimeOffset.MinValue

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_LastAttempt
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get

        Set(value As DateTimeOffset)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_LastAttempt = value
                m_ThreadLocker.ExitWriteLock()
            End If

            OnSapObjectPropertyChanged(sm_LastAttempt_PropertyName)
        End Set
    End Property

    Public Shared sm_TakeBackup_PropertyName As String = "TakeBackup"
    ''' <summary>
    ''' Write-only command: the getter always returns False, and assigning any value, True or False,
    ''' calls _TakeBackup.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.WO, SapPropertyAttribute.SyntaxTypes.BOL, False, True)>
    Public Property TakeBackup As Boolean
        Get
            Return False
        End Get

        Set(value As Boolean)

            _TakeBackup()

        End Set
    End Property

    Public Shared sm_IsRunning_PropertyName As String = "IsRunning"
    ''' <summary>
    ''' Also serves as the guard against overlapping backup runs.
    ''' </summary>
    Private m_IsRunning As Boolean
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL, False, True)>
    Public Property IsRunning As Boolean
        Get
            Dim result As Boolean = False

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_IsRunning
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get

        Set(value As Boolean)

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_IsRunning = value
                m_ThreadLocker.ExitWriteLock()
            End If

            OnSapObjectPropertyChanged(sm_IsRunning_PropertyName)
        End Set
    End Property

    Public Shared sm_RemoveBackup_PropertyName As String = "RemoveBackup"
    ''' <summary>
    ''' Write-only command that deletes a backup. Values containing ".." are ignored. A path
    ''' beginning with the full clustersync prefix is deleted as given, and a bare name such as
    ''' clustersync_x.tgz becomes /srv/www/backups/clustersync_x.tgz. Any other value does nothing.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.WO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
    Public Property RemoveBackup As String
        Get
            Return String.Empty
        End Get

        Set(value As String)

            If value.Contains("..") Then Return

            If value.StartsWith("/srv/www/backups/clustersync") Then
                System.IO.File.Delete(value)
            ElseIf value.StartsWith("clustersync") Then
                System.IO.File.Delete("/srv/www/backups/" + value)
            End If

        End Set
    End Property


    ''' <summary>
    ''' Watchdog for the backup process: enabled when a run starts and disabled when it ends, so a
    ''' run longer than its interval is killed.
    ''' </summary>
    Private WithEvents m_KillTimer As System.Timers.Timer

    Public Overrides ReadOnly Property SapId As String
        Get
            Return "0"
        End Get
    End Property

    Public Sub New()

        m_KillTimer = New System.Timers.Timer()
        m_ThreadLocker = New ReaderWriterLockSlim

        If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
            m_LastBackupFile = String.Empty
            m_BackupState = BackupState.Unknown
            m_LastAttempt = DateTimeOffset.MinValue
            m_IsRunning = False
            m_BackupProcess = Nothing
            m_KillTimer = New System.Timers.Timer()
            ' 60000 ms, one minute per backup run.
            m_KillTimer.Interval = 60000
            m_KillTimer.Enabled = False

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Disables itself first, so it fires at most once per run. Killing the process makes
    ''' WaitForExit in _TakeBackupTask return, and that run is then judged by its exit code and
    ''' output file.
    ''' </summary>
    Private Sub m_KillTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_KillTimer.Elapsed
        m_KillTimer.Enabled = False

        If m_BackupProcess IsNot Nothing Then

            Try

                m_BackupProcess.Kill()

            Catch ex As Exception
                sm_Logger.Log(LogLevel.Error, "BackupGenerator kill timer failed")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Quick check only. The check-and-set that actually decides is inside _TakeBackupTask, under
    ''' the write lock.
    ''' </summary>
    Private Sub _TakeBackup()

        If IsRunning Then Return

        ' Runs on the thread pool so the property setter returns immediately.
        Dim syncTask As New Task(AddressOf _TakeBackupTask)

        syncTask.Start()

    End Sub

    Private m_BackupProcess As Process

    Private Sub _TakeBackupTask()

        ' Defaults to True so that, if the lock cannot be taken, the task gives up rather than
        ' running unguarded.
        Dim alreadyRunning As Boolean = True
        ' Test and set under a single write lock, so of two tasks started together only one
        ' proceeds; the other returns silently.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            alreadyRunning = m_IsRunning
            m_IsRunning = True
            m_ThreadLocker.ExitWriteLock()
        End If
        If alreadyRunning Then Return
        ' Raised by hand because the field was set directly rather than through the IsRunning
        ' setter.
        OnSapObjectPropertyChanged(sm_IsRunning_PropertyName)
        m_KillTimer.Enabled = True

        ' HH-mm-ss uses dashes, and the colon in the zzz offset is replaced, so +02:00 becomes
        ' +02_00; the name therefore has no colons or spaces.
        Dim currentDate As String = DateTimeOffset.Now.ToString("yyyy-MM-ddTHH-mm-sszzz").Replace(":", "_")

        Dim backupFile As String = "/srv/www/backups/clustersync_" + currentDate + ".tgz"

        Dim startInfo As New ProcessStartInfo

        With startInfo
            .FileName = "/usr/bin/torvavo/backuppfcore"
            ' The output path is followed by two literal False arguments; the path contains no
            ' spaces, so it arrives as one argument.
            .Arguments = backupFile + " False False"
            .UseShellExecute = False
            ' Both streams are redirected and then drained asynchronously below; with no handlers
            ' attached the output is discarded, but the child cannot block on a full pipe.
            .RedirectStandardError = True
            .RedirectStandardOutput = True
        End With

        Dim updateProcess As Process = New Process()

        ' Published so the kill timer can reach the running process.
        m_BackupProcess = updateProcess

        updateProcess.StartInfo = startInfo
        Try
            updateProcess.Start()
        Catch ex As Exception
            sm_Logger.Log(LogLevel.Error, "BackupGenerator could not start backup script")
            m_KillTimer.Enabled = False
            m_BackupProcess = Nothing
            updateProcess.Dispose()
            LastBackupFile = ""
            BackupState = BackupState.Failed
            LastAttempt = DateTimeOffset.Now
            IsRunning = False
            Return
        End Try
        updateProcess.BeginOutputReadLine()
        updateProcess.BeginErrorReadLine()

        ' Blocks this pool thread until the process exits, whether it finishes normally or is
        ' killed by the timer.
        updateProcess.WaitForExit()

        ' Success requires both a zero exit code and the expected file on disk.
        If updateProcess.ExitCode = 0 AndAlso System.IO.File.Exists(backupFile) Then
            LastBackupFile = backupFile
            BackupState = BackupState.Succeeded
        Else
            LastBackupFile = ""
            BackupState = BackupState.Failed
        End If

        LastAttempt = DateTimeOffset.Now
        ' The timer is stopped before the process reference is cleared, and IsRunning is reset
        ' last, after the results are published.
        m_KillTimer.Enabled = False

        m_BackupProcess = Nothing
        updateProcess.Dispose()
        IsRunning = False
    End Sub

    ''' <summary>
    ''' Only TakeBackup and RemoveBackup are writable here; any other name is ignored and yields an
    ''' empty list. The list holds the property name only when the command was acted on.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

        Dim response As New List(Of String)
        Dim changed As Boolean = False
        Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

        If String.Equals(PropertyName, sm_TakeBackup_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            ' Because the TakeBackup getter always returns False, a true value always starts a
            ' backup and reports a change, while a false value never does. Unrecognized spellings
            ' are ignored.
            Select Case cleanValue.ToLower
                Case "t", "true", "1"
                    If Not TakeBackup Then
                        TakeBackup = True
                        changed = True
                    End If
                Case "f", "false", "0"
                    If TakeBackup Then
                        TakeBackup = False
                        changed = True
                    End If
            End Select
        ElseIf String.Equals(PropertyName, sm_RemoveBackup_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            ' Reported as changed even if no file was deleted.
            RemoveBackup = cleanValue
            changed = True
        End If

        If changed Then
            response.Add(PropertyName)
        End If

        Return response

    End Function

    ''' <summary>
    ''' Get property with given name
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object

        ' Each name matched below yields a non-Nothing value: strings default to empty and
        ' TakeBackup boxes False. So only unmatched names reach the base lookup.
        Dim response As Object = Nothing

        If String.Equals(PropertyName, sm_LastBackupFile_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = LastBackupFile
        ElseIf String.Equals(PropertyName, sm_BackupState_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = BackupState
        ElseIf String.Equals(PropertyName, sm_LastAttempt_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = LastAttempt
        ElseIf String.Equals(PropertyName, SapObject.sm_SapId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = SapId
        ElseIf String.Equals(PropertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            response = FriendlyName
        ElseIf String.Equals(PropertyName, sm_TakeBackup_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = TakeBackup
        ElseIf String.Equals(PropertyName, sm_IsRunning_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = IsRunning
        ElseIf String.Equals(PropertyName, sm_RemoveBackup_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            response = RemoveBackup
        End If

        If response Is Nothing Then
            response = GetBasePropertyValueByName(PropertyName)
        End If

        Return response

    End Function

End Class
End Namespace
