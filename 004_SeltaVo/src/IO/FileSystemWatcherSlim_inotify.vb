' Watches a directory by running the inotifywait command-line tool as a child process and turning
' its CSV output into FileSystemWatcher-style events. Settings live in fields and are written into
' the command line each time the process starts, so changing Path, Filter or IncludeSubdirectories
' on a running watcher kills the process and launches it again. Standard output is read line by
' line, asynchronously, into ParseOutput, and standard error into ParseError. Every output line
' goes out through Output before any filtering, but only finished writes and files moved in become
' Changed events.
Imports System.IO

Namespace IO

    Public Class FileSystemWatcherSlim_inotify
        Implements IFileSystemWatcherSlim

        ''' <summary>
        ''' Names match inotifywait event names with the underscores kept, so each event token
        ''' parses by name ignoring case; for example CLOSE_WRITE becomes Close_Write.
        ''' </summary>
        Public Enum ChangeEventTypes As Integer
            Access
            Attrib
            Close_Write
            Close_NoWrite
            Create
            Delete
            Delete_Self
            Modify
            Move_Self
            Moved_From
            Moved_To
            Open
            Unmount
        End Enum
        Private m_Process As Process
        Private m_ProcessStartInfo As ProcessStartInfo
        ''' <summary>
        ''' True from a successful Start until StopWatching. It stays True after the process exits
        ''' on its own, which Watching and StartWatching detect through HasExited.
        ''' </summary>
        Private m_HasBeenStarted As Boolean = False
        Private m_Path As String
        Private m_FileFilter As String
        Private m_Recursive As Boolean

        Public Property Watching As Boolean Implements IFileSystemWatcherSlim.Watching
            Get
                ' The flag is checked first so HasExited is never read on a Process that was never
                ' started, where it throws.
                If Not m_HasBeenStarted OrElse m_Process.HasExited Then
                    Return False
                End If
                Return True
            End Get
            Set(value As Boolean)
                If value <> Me.Watching Then
                    If value Then
                        StartWatching()
                    Else
                        StopWatching()
                    End If
                End If
            End Set
        End Property
        Public Property Filter As String Implements IFileSystemWatcherSlim.Filter
            Get
                Return m_FileFilter
            End Get
            Set(value As String)
                ' ReStartWatching does nothing if the process was never started, so a value set
                ' before the first start simply waits for StartWatching.
                If (value <> m_FileFilter) Then
                    m_FileFilter = value
                    Me.ReStartWatching()
                End If
            End Set
        End Property
        Public Property IncludeSubdirectories As Boolean Implements IFileSystemWatcherSlim.IncludeSubdirectories
            Get
                Return m_Recursive
            End Get
            Set(value As Boolean)
                If (value <> m_Recursive) Then
                    m_Recursive = value
                    Me.ReStartWatching()
                End If
            End Set
        End Property
        Public Property NotifyFilter As System.IO.NotifyFilters Implements IFileSystemWatcherSlim.NotifyFilter

        Public Property Path As String Implements IFileSystemWatcherSlim.Path
            Get
                Return m_Path
            End Get
            Set(value As String)
                If (m_Path <> value) Then
                    m_Path = value
                    Me.ReStartWatching()
                End If
            End Set
        End Property

        Public Event Changed As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Changed
        Public Event Created As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Created
        Public Event Deleted As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Deleted
        Public Event [Error] As System.IO.ErrorEventHandler Implements IFileSystemWatcherSlim.Error
        Public Event Renamed As System.IO.RenamedEventHandler Implements IFileSystemWatcherSlim.Renamed
        Public Event Output As EventHandler(Of ReceivedStringEventArgs) Implements IFileSystemWatcherSlim.Output

        Protected Sub OnChanged(ByVal e As System.IO.FileSystemEventArgs)
            RaiseEvent Changed(Me, e)
        End Sub
        Protected Sub OnCreated(ByVal e As System.IO.FileSystemEventArgs)
            RaiseEvent Created(Me, e)
        End Sub
        Protected Sub OnDeleted(ByVal e As System.IO.FileSystemEventArgs)
            RaiseEvent Deleted(Me, e)
        End Sub
        Protected Sub OnError(ByVal e As System.IO.ErrorEventArgs)
            RaiseEvent [Error](Me, e)
        End Sub
        Protected Sub OnRenamed(ByVal e As System.IO.RenamedEventArgs)
            RaiseEvent Renamed(Me, e)
        End Sub
        Protected Sub OnOutput(ByVal e As ReceivedStringEventArgs)
            RaiseEvent Output(Me, e)
        End Sub

        ''' <summary>
        ''' The one Process object and its start info are reused for every launch. Handlers are
        ''' attached only here, so relaunches do not attach them a second time.
        ''' </summary>
        Public Sub New()
            m_Process = New Process
            m_FileFilter = String.Empty
            m_Path = String.Empty
            m_Recursive = False
            With m_Process
                AddHandler .ErrorDataReceived, AddressOf Me.ParseError
                AddHandler .OutputDataReceived, AddressOf Me.ParseOutput
            End With
            m_ProcessStartInfo = New ProcessStartInfo
            With m_ProcessStartInfo
                .FileName = "inotifywait"
                ' Redirecting the streams requires UseShellExecute to be off; both streams are
                ' redirected so they can be read asynchronously.
                .UseShellExecute = False
                .RedirectStandardError = True
                .RedirectStandardOutput = True
            End With
        End Sub

        Public Sub New(ByVal directory As String)
            Me.New()
            m_Path = directory
        End Sub
        Public Sub New(ByVal directory As String, filter As String)
            Me.New()
            m_Path = directory
            m_FileFilter = filter
        End Sub

        Protected Sub StartWatching() Implements IFileSystemWatcherSlim.StartWatching
            ' A process that exited on its own still has its asynchronous reads registered.
            ' Cancelling them and clearing the flag lets the same Process object be started and
            ' read again.
            If m_HasBeenStarted AndAlso m_Process.HasExited Then
                m_Process.CancelErrorRead()
                m_Process.CancelOutputRead()
                m_HasBeenStarted = False
            End If
            If Not m_HasBeenStarted Then
                m_ProcessStartInfo.Arguments = CompileArguments() ' Pass arguments to process *before* passing it to process. This can be done later instead
                m_Process.StartInfo = m_ProcessStartInfo
                m_HasBeenStarted = m_Process.Start() ' Start returns bool value
                ' The BeginErrorReadLine and BeginOutputReadLine calls are made only after a
                ' successful start, because they need a started process with redirected streams.
                If m_HasBeenStarted Then
                    With m_Process
                        .BeginErrorReadLine()
                        .BeginOutputReadLine()
                    End With
                End If
            End If
        End Sub
        Protected Sub StopWatching() Implements IFileSystemWatcherSlim.StopWatching
            ' Nothing happens if the process already exited or was never started. In the running
            ' case the reads are cancelled before Kill, and WaitForExit blocks until the process
            ' has ended, so a following StartWatching can reuse the object.
            If m_HasBeenStarted AndAlso Not m_Process.HasExited Then
                With m_Process
                    .CancelErrorRead()
                    .CancelOutputRead()
                    .Kill()
                    .WaitForExit()
                End With
                m_HasBeenStarted = False
            End If
        End Sub
        Protected Sub ReStartWatching() Implements IFileSystemWatcherSlim.ReStartWatching
            ' Keyed on the flag rather than on Watching, so a process that died on its own is also
            ' relaunched with the new settings: StopWatching skips it as exited, and StartWatching
            ' resets it and starts it.
            If m_HasBeenStarted Then
                StopWatching()
                StartWatching()
            End If
        End Sub
        ''' <summary>
        ''' Builds the inotifywait command line. For Path /data/in with IncludeSubdirectories on,
        ''' the result is --csv --quiet --monitor --recursive "/data/in/". Filter is not passed to
        ''' the tool; ParseOutput applies it to each line. An empty Path becomes the separator
        ''' alone.
        ''' </summary>
        Protected Function CompileArguments() As String
            Dim tgt As String = Me.Path
            If Not tgt.EndsWith(System.IO.Path.DirectorySeparatorChar) Then tgt &= System.IO.Path.DirectorySeparatorChar

            Dim args As String = String.Empty
            args &= "--csv "
            args &= "--quiet "
            args &= "--monitor "
            args &= If(Me.IncludeSubdirectories, "--recursive ", "")
            ' Quotes inside the path are escaped with a backslash so the whole path stays one
            ' argument.
            args &= """" & tgt.Replace("""", "\""") & """" ' put target after flags
            Return args
        End Function
        ''' <summary>
        ''' Handles one line of inotifywait output per call. A line such as
        ''' /data/in/,"CLOSE_WRITE,CLOSE",a.txt is split into directory, event list and file name,
        ''' the event list is split again on commas, and each token that names a ChangeEventTypes
        ''' member is checked.
        ''' </summary>
        Protected Sub ParseOutput(sender As Object, e As System.Diagnostics.DataReceivedEventArgs)
            OnOutput(New ReceivedStringEventArgs(e.Data))
            ' Avoid problem of the path using characters that match our filters
            ' Break the string as a string instead of by splitting it
            ' Counter through the string looking for partial instances of what we want replacing the versions with live data
            If e.Data Is Nothing Then Exit Sub
            ' Like is matched against the whole CSV line, not just the file name. A pattern such
            ' as *.txt works because the file name ends the line, while the bare pattern a.txt
            ' matches no line.
            If Not String.IsNullOrEmpty(Me.Filter) AndAlso Not e.Data Like Me.Filter Then Exit Sub

            Dim tgtType As ChangeEventTypes
            Dim tgtList As List(Of String)

            Dim tret As String
            ' Extract Object, Events, and File parts.
            Dim LineData As String = e.Data
            Dim InString As Boolean
            Dim FieldCount As Integer
            Dim field0 As String = String.Empty ' directory path
            Dim field1 As String = String.Empty ' comma delimited change event types
            tgtList = New List(Of String)
            Dim field2 As String = String.Empty ' file which was changed.
            Dim c As Char

            ' Commas inside quotes belong to the current field, and the quote characters
            ' themselves are dropped. Commas after the second are swallowed, and the text after
            ' them is appended to the file name.
            For Each c In LineData
                If (Not InString) AndAlso (","c = c) Then
                    FieldCount += 1
                ElseIf ControlChars.Quote = c Then
                    InString = Not InString
                Else
                    Select Case FieldCount
                        Case 0 : field0 += c
                        Case 1 : field1 += c
                        Case Else : field2 += c
                    End Select
                End If
            Next

            tret = String.Empty
            For Each c In field1
                If ","c = c Then
                    tgtList.Add(tret)
                    tret = String.Empty
                Else : tret += c
                End If
            Next
            ' The last token has no comma after it, so it is added after the loop. An empty event
            ' field still yields one empty token, which then fails TryParse.
            tgtList.Add(tret)

            ' Use a non-string based method
            field1 = String.Empty
            ' field1 is reused here as the loop variable over the event tokens.
            For Each field1 In tgtList
                ' Tokens with no matching member, such as CLOSE, are skipped. For the example
                ' line, CLOSE_WRITE raises one Changed event whose FullPath joins /data/in/ and
                ' a.txt.
                If System.Enum.TryParse(Of ChangeEventTypes)(field1, True, tgtType) Then
                    Select Case tgtType
                        ' A finished write and a file moved into the directory both count as a
                        ' change; every other event type raises nothing.
                        Case ChangeEventTypes.Close_Write, ChangeEventTypes.Moved_To
                            OnChanged(New System.IO.FileSystemEventArgs(WatcherChangeTypes.Changed, field0, field2))
                        Case Else
                            ' nothing to be done here.
                    End Select
                End If
            Next

        End Sub
        ''' <summary>
        ''' Each line on standard error becomes an Error event carrying an Exception whose message
        ''' is that line.
        ''' </summary>
        Protected Sub ParseError(sender As Object, e As System.Diagnostics.DataReceivedEventArgs)
            ' Process error messages
            OnError(New ErrorEventArgs(New Exception(e.Data)))
        End Sub

    End Class
End Namespace
