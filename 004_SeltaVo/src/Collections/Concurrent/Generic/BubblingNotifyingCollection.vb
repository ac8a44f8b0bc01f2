Imports SeltaVo.ComponentModel

Namespace Collections.Concurrent.Generic

	''' <summary>
	''' Joins the concurrent binding collection with bubbling notifications and the AppendSelf
	''' switch.
	''' </summary>
	Public Interface IBubblingNotifyingCollection(Of T)
		Inherits IConcurrentBindingCollection(Of T), IBubbleNotifyPropertyChanges, IAppendSelf
	End Interface

	''' <summary>
	''' A ConcurrentBindingCollection that passes on its items' bubbling events, as
	''' BubblingNotifyingList does for NotifyingList. With AppendSelf the collection is added to the
	''' object path of every change it passes on.
	''' </summary>
	<Serializable()>
	Public Class BubblingNotifyingCollection(Of T)
		Inherits ConcurrentBindingCollection(Of T)
		Implements IBubblingNotifyingCollection(Of T)

		Public Property AppendSelf As Boolean Implements IAppendSelf.AppendSelf

		Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging
		Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged

		Public Sub New()
			Me.New(False)
		End Sub

		Public Sub New(ByVal appendSelf As Boolean)
			Me.AppendSelf = appendSelf
		End Sub

		Protected Overridable Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
			RaiseEvent BubblePropertyChanging(Me, e)
		End Sub

		Protected Overridable Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
			RaiseEvent BubblePropertyChanged(Me, e)
		End Sub

		Protected Overrides Function _TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
			' The base add raises its own events and hooks first. The bubble handlers are attached
			' only when the item was actually added, so a cancelled or failed add leaves nothing
			' attached.
			_TryAdd = MyBase._TryAdd(item, originatingData)
			If _TryAdd Then
				Dim changing As IBubbleNotifyPropertyChanging = TryCast(item, IBubbleNotifyPropertyChanging)
				Dim changed As IBubbleNotifyPropertyChanged = TryCast(item, IBubbleNotifyPropertyChanged)
				If changing IsNot Nothing Then AddHandler changing.BubblePropertyChanging, AddressOf Child_BubblePropertyChanging
				If changed IsNot Nothing Then AddHandler changed.BubblePropertyChanged, AddressOf Child_BubblePropertyChanged
			End If
		End Function

		Protected Overrides Function _TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
			_TryRemove = MyBase._TryRemove(item, originatingData)
			' Handlers are detached only when the item really left the collection.
			If _TryRemove Then UnhookBubble(item)
		End Function

		''' <summary>
		''' A cancelled clear keeps its items, and they stay hooked.
		''' </summary>
		Public Overrides Sub Clear()
			' The snapshot shows which items were held before the clear, so that afterwards only
			' those now gone are unhooked.
			Dim items As T() = Me.ToArray()
			MyBase.Clear()
			For Each item As T In items
				' An item still in the dictionary keeps its handlers.
				If Not m_ConcurrentDictionary.ContainsKey(item) Then UnhookBubble(item)
			Next
		End Sub

		''' <summary>
		''' Detaches exactly the two handlers that _TryAdd attaches; items implementing neither
		''' interface are skipped.
		''' </summary>
		Private Sub UnhookBubble(ByVal item As T)
			Dim changing As IBubbleNotifyPropertyChanging = TryCast(item, IBubbleNotifyPropertyChanging)
			Dim changed As IBubbleNotifyPropertyChanged = TryCast(item, IBubbleNotifyPropertyChanged)
			If changing IsNot Nothing Then RemoveHandler changing.BubblePropertyChanging, AddressOf Child_BubblePropertyChanging
			If changed IsNot Nothing Then RemoveHandler changed.BubblePropertyChanged, AddressOf Child_BubblePropertyChanged
		End Sub

		''' <summary>
		''' A cancel on the passed-on args is handed back to the item's own args.
		''' </summary>
		Private Sub Child_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs)
			Dim eargs As IBubblePropertyChangingEventArgs = e
			' With AppendSelf, new args carrying this collection in the object path are passed on.
			' Without it, the item's own args go out unchanged.
			If Me.AppendSelf Then eargs = e.AppendObjectPath(Me)
			OnBubblePropertyChanging(eargs)
			' When eargs is a separate object, a listener's cancel would otherwise never reach the
			' item.
			If eargs.Cancelled Then e.Cancel()
		End Sub

		Private Sub Child_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs)
			' Changed args are always copied, so each level of the chain passes on its own args
			' object.
			OnBubblePropertyChanged(If(Me.AppendSelf, e.CopyAndAppendObjectPath(Me), e.Copy()))
		End Sub

	End Class

End Namespace
