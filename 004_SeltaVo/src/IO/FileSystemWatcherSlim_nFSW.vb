' Implements the same watcher interface by holding a System.IO.FileSystemWatcher and forwarding
' its events. Path, Filter, IncludeSubdirectories and NotifyFilter are kept in fields and copied
' to the wrapped watcher only when StartWatching runs. Values set while stopped therefore take
' effect at the next start, and values set while running cause a stop and a start. The wrapped
' watcher is created on the first start and then kept; stopping only turns its events off.
Imports System.IO

Namespace IO
    ''' <summary>
    ''' Wraps an internal instance of .NET's FileSystemWatcher. The idea of this class is as an abstraction
    ''' point in case we wish to wrap a different file system watcher such as Mono.Unix.UnixFileSystemInfo
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileSystemWatcherSlim_nFSW
        Implements IFileSystemWatcherSlim

        Private m_Path As String = ""
        Private m_FileFilter As String = ""
        Private m_Recursive As Boolean = False
        ''' <summary>
        ''' The starting notify filter reports changes to last-write time, file name and directory
        ''' name.
        ''' </summary>
        Private m_NotifyFilter As System.IO.NotifyFilters = NotifyFilters.LastWrite Or NotifyFilters.FileName Or NotifyFilters.DirectoryName
        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to whichever instance is assigned here,
        ''' including the one created in StartWatching.
        ''' </summary>
        Private WithEvents m_WrappedWatcher As System.IO.FileSystemWatcher = Nothing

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
            RaiseEvent Output(Me, e) ' In this instance output simply reports the events as they happen
        End Sub

        ''' <summary>
        ''' Does no work; the field initialisers already give an empty path and filter, no recursion
        ''' and the starting notify filter.
        ''' </summary>
        Public Sub New()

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

        Public Event Changed As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Changed
        Public Event Created As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Created
        Public Event Deleted As System.IO.FileSystemEventHandler Implements IFileSystemWatcherSlim.Deleted
        Public Event [Error] As System.IO.ErrorEventHandler Implements IFileSystemWatcherSlim.Error
        Public Event Output As EventHandler(Of ReceivedStringEventArgs) Implements IFileSystemWatcherSlim.Output
        Public Event Renamed As System.IO.RenamedEventHandler Implements IFileSystemWatcherSlim.Renamed

        Protected Sub StartWatching() Implements IFileSystemWatcherSlim.StartWatching
            ' Returns early when already watching, so a second call changes nothing.
            If Me.Watching Then Exit Sub
            ' The FileSystemWatcher constructor needs an existing directory, so a first start with
            ' an empty or missing Path throws here. Later starts reuse this instance and only
            ' reassign its settings.
            If (m_WrappedWatcher Is Nothing) Then m_WrappedWatcher = New FileSystemWatcher(m_Path, m_FileFilter)
            With m_WrappedWatcher
                .Filter = Me.Filter
                .IncludeSubdirectories = Me.IncludeSubdirectories
                .NotifyFilter = Me.NotifyFilter
                ' Settings are copied on every start so changes made while stopped are picked up.
                ' EnableRaisingEvents is set last, so events begin only once all settings are in
                ' place.
                .Path = Me.Path
                .EnableRaisingEvents = True
            End With
        End Sub
        Protected Sub StopWatching() Implements IFileSystemWatcherSlim.StopWatching
            If Me.Watching Then
                ' The wrapped watcher is kept rather than disposed, so Watching reads False from
                ' here on and StartWatching turns the same instance back on.
                m_WrappedWatcher.EnableRaisingEvents = False
            End If
        End Sub
        Protected Sub ReStartWatching() Implements IFileSystemWatcherSlim.ReStartWatching
            ' While stopped this does nothing; the new value waits in its field until the next
            ' StartWatching.
            If Me.Watching Then
                StopWatching()
                StartWatching()
            End If
        End Sub

#Region "Passthrough, simply export events"
        ''' <summary>
        ''' Each handler raises the event again with this object as sender and the same event
        ''' arguments, on whichever thread the wrapped watcher raised it.
        ''' </summary>
        Private Sub m_WrappedWatcher_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles m_WrappedWatcher.Changed
            OnChanged(e)
        End Sub
        Private Sub m_WrappedWatcher_Created(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles m_WrappedWatcher.Created
            OnCreated(e)
        End Sub
        Private Sub m_WrappedWatcher_Deleted(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles m_WrappedWatcher.Deleted
            OnDeleted(e)
        End Sub
        Private Sub m_WrappedWatcher_Error(ByVal sender As Object, ByVal e As ErrorEventArgs) Handles m_WrappedWatcher.Error
            OnError(e)
        End Sub
        Private Sub m_WrappedWatcher_Renamed(ByVal sender As Object, ByVal e As RenamedEventArgs) Handles m_WrappedWatcher.Renamed
            OnRenamed(e)
        End Sub
#End Region

        Public Property Watching As Boolean Implements IFileSystemWatcherSlim.Watching
            Get
                ' False before the first start, because no wrapped watcher exists yet.
                Return Not (m_WrappedWatcher Is Nothing) AndAlso m_WrappedWatcher.EnableRaisingEvents
            End Get
            Set(value As Boolean)
                ' Setting the current value again has no effect.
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
            Get
                Return m_NotifyFilter
            End Get
            Set(value As System.IO.NotifyFilters)
                If (value <> m_NotifyFilter) Then
                    m_NotifyFilter = value
                    Me.ReStartWatching()
                End If
            End Set
        End Property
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
    End Class
End Namespace
