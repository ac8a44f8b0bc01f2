' Base class for notifiers that raise both standard and bubbling property-change events and expose
' a ReaderWriterLockSlim for callers to synchronize on; none of its own methods take that lock.
' The changing helpers build the arguments, raise the event and return the arguments so a caller
' can inspect them after handlers ran, while the changed helpers only raise. Bubbling overloads
' without a source object pass Me, and every event is raised with Me as sender.
Imports System
Imports System.Threading
Imports SeltaVo.Collections
Imports SeltaVo.ComponentModel

#Region "Bases"

Public Class ThreadsafeBubblingNotifierBase
	Implements IThreadsafeBubblingNotifier

	''' <summary>
	''' One lock per instance, shared with subclasses through this field and with outside code
	''' through ThreadLocker.
	''' </summary>
	Protected m_ThreadLocker As New ReaderWriterLockSlim()

	Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
		Get
			Return Me.m_ThreadLocker
		End Get
	End Property

	Public Event BubblePropertyChanging(sender As Object, e As IBubblePropertyChangingEventArgs) Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging
	Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Public Event BubblePropertyChanged(sender As Object, e As IBubblePropertyChangedEventArgs) Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged

	Protected Function OnPropertyChanging(Of T)(propertyName As String, previous As T, current As T) As IPropertyChangingEventArgs
		Dim e As New PropertyChangingEventArgs(Of T)(propertyName, previous, current)
		Me.OnPropertyChanging(e)
		Return e
	End Function

	Protected Sub OnPropertyChanging(Of T)(eventArgs As PropertyChangingEventArgs(Of T))
		RaiseEvent PropertyChanging(Me, eventArgs)
	End Sub

	Protected Sub OnPropertyChanged(Of T)(propertyName As String, previous As T, current As T)
		Dim e As New PropertyChangedEventArgs(Of T)(propertyName, previous, current)
		RaiseEvent PropertyChanged(Me, e)
	End Sub

	Protected Function OnBubblePropertyChanging(Of T)(propertyName As String, previous As T, current As T) As BubblePropertyChangingEventArgs(Of T)
		Return Me.OnBubblePropertyChanging(Me, propertyName, previous, current)
	End Function

	Protected Function OnBubblePropertyChanging(Of T)(sourceObject As Object, propertyName As String, previous As T, current As T) As BubblePropertyChangingEventArgs(Of T)
		Dim e As New BubblePropertyChangingEventArgs(Of T)(sourceObject, propertyName, previous, current)
		' Because e is the concrete generic type, this binds to the
		' BubblePropertyChangingEventArgs(Of T) overload rather than the interface one.
		Me.OnBubblePropertyChanging(Of T)(e)
		Return e
	End Function

	''' <summary>
	''' T is not used in the body and cannot be inferred from an interface argument, so callers must
	''' supply it explicitly.
	''' </summary>
	Protected Sub OnBubblePropertyChanging(Of T)(eventArgs As IBubblePropertyChangingEventArgs)
		RaiseEvent BubblePropertyChanging(Me, eventArgs)
	End Sub

	Protected Sub OnBubblePropertyChanging(Of T)(eventArgs As BubblePropertyChangingEventArgs(Of T))
		RaiseEvent BubblePropertyChanging(Me, eventArgs)
	End Sub

	Protected Sub OnBubblePropertyChanged(Of T)(e As IBubblePropertyChangedEventArgs)
		RaiseEvent BubblePropertyChanged(Me, e)
	End Sub

	Protected Sub OnBubblePropertyChanged(Of T)(propertyName As String, previous As T, current As T)
		Me.OnBubblePropertyChanged(Me, propertyName, previous, current)
	End Sub

	Protected Sub OnBubblePropertyChanged(Of T)(sourceObject As Object, propertyName As String, previous As T, current As T)
		Dim e As New BubblePropertyChangedEventArgs(Of T)(sourceObject, propertyName, previous, current)
		RaiseEvent BubblePropertyChanged(Me, e)
	End Sub


End Class

#End Region
