Imports System.Threading
Imports SeltaVo.ComponentModel

''' <summary>
''' A notifier whose properties are written under ThreadLocker's write lock (see SetProperty).
''' </summary>
Public Interface IThreadsafeNotifier
	Inherits INotifyPropertyChanging, INotifyPropertyChanged

	ReadOnly Property ThreadLocker As ReaderWriterLockSlim

End Interface

Public Interface IThreadsafeBubblingNotifier
	Inherits IThreadsafeNotifier, IBubbleNotifyPropertyChanges
End Interface
