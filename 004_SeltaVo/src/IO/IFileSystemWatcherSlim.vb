Namespace IO

	''' <summary>
	''' The shape shared by the file-system watcher wrappers (inotify and .NET FileSystemWatcher).
	''' </summary>
	Public Interface IFileSystemWatcherSlim

		Property Watching As Boolean
		Property Filter As String
		Property IncludeSubdirectories As Boolean
		Property NotifyFilter As System.IO.NotifyFilters
		Property Path As String

		Event Changed As System.IO.FileSystemEventHandler
		Event Created As System.IO.FileSystemEventHandler
		Event Deleted As System.IO.FileSystemEventHandler
		Event [Error] As System.IO.ErrorEventHandler
		Event Renamed As System.IO.RenamedEventHandler
		Event Output As EventHandler(Of ReceivedStringEventArgs)

		Sub StartWatching()
		Sub StopWatching()
		Sub ReStartWatching()

	End Interface

End Namespace
