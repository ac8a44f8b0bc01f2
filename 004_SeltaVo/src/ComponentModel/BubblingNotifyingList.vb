' Re-raises the bubbling property notifications of its items as its own BubblePropertyChanging and
' BubblePropertyChanged events, so listeners need subscribe only to the list. Initialize decides
' from the type T which kinds are supported and subscribes to the current items. InsertItem and
' RemoveItem hand the base list callbacks that subscribe or unsubscribe each item as it enters or
' leaves. On each notification the handler confirms the sender is still in the list, trying a
' cached index before IndexOf, then forwards the arguments, optionally with this list appended to
' their object path. A cancellation by the list's listeners is passed back to the item's changing
' arguments.
Imports System.ComponentModel
Imports System.Security.Permissions
Imports SeltaVo.ComponentModel.InstanceChangeEventHelpers


Namespace ComponentModel

  ''' <summary>
  ''' Represents a NotifyingList(Of T), where the type parameter T implements INotifyPropertyChanged.  This collection provides notifications of
  ''' property changes from its child objects to allow an application to recieve notifications from just this one object.
  ''' </summary>
  <Serializable()>
  <HostProtection(SecurityAction.LinkDemand, SharedState:=True)>
  Public Class BubblingNotifyingList(Of T)
    Inherits NotifyingList(Of T)
    Implements IRaiseBubbleItemChangeEvents
    Implements IRaiseBubbleItemChangedEvents
    Implements IRaiseBubbleItemChangingEvents
    Implements IBubbleNotifyPropertyChanges
    Implements IBubbleNotifyPropertyChanging
    Implements IBubbleNotifyPropertyChanged
    Implements IBubblingNotifyingList
    ''' <summary>
    ''' These handler delegates are created on first hook and reused for every item, so unhooking
    ''' passes the very delegate that was attached.
    ''' </summary>
    Protected m_BubblePropertyChangedEvent As BubblePropertyChangedEventHandler
    Protected m_BubblePropertyChangingEvent As BubblePropertyChangingEventHandler
    ''' <summary>
    ''' Set only by Initialize, from whether T itself implements the bubbling interfaces. When a
    ''' kind's flag is False, the child handler and the track and untrack callbacks do nothing for
    ''' that kind.
    ''' </summary>
    Protected m_RaiseBubbleItemChangedEvents As Boolean
    Protected m_RaiseBubbleItemChangingEvents As Boolean
    ''' <summary>
    ''' Position of the item that last bubbled a change. It is not serialized, so it is 0 after
    ''' deserialization. That is harmless because the index is trusted only when the item at it
    ''' equals the sender.
    ''' </summary>
    <NonSerialized()>
    Protected m_LastBubbleChangeIndex As Integer

    Protected ReadOnly Property RaisesBubbleItemChangedEvents() As Boolean Implements IRaiseBubbleItemChangedEvents.RaisesBubbleItemChangedEvents
      Get
        Return m_RaiseBubbleItemChangedEvents
      End Get
    End Property
    Protected ReadOnly Property RaisesBubbleItemChangingEvents() As Boolean Implements IRaiseBubbleItemChangingEvents.RaisesBubbleItemChangingEvents
      Get
        Return m_RaiseBubbleItemChangingEvents
      End Get
    End Property

    ''' <summary>
    ''' When True, forwarded arguments get this list appended to their object path; Initialize sets
    ''' it back to False.
    ''' </summary>
    Public Property AppendSelf As Boolean Implements IBubblingNotifyingList.AppendSelf

    Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging
    Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged

    Protected Overridable Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
      RaiseEvent BubblePropertyChanged(Me, e)
    End Sub
    Protected Overridable Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
      RaiseEvent BubblePropertyChanging(Me, e)
    End Sub

    Public Sub New()
      Me.New(False)
    End Sub
    Public Sub New(ByVal appendSelf As Boolean)
      Me.AppendSelf = appendSelf
    End Sub
    Public Sub New(ByVal list As IList(Of T))
      MyBase.New(list)
    End Sub

    Protected Overrides Sub Initialize()
      MyBase.Initialize()

      Dim hookActions As New List(Of Action(Of T))
      Dim itemType As Type = GetType(T)
      Dim RaisesItemChangingEventsType As Type = GetType(IBubbleNotifyPropertyChanging)
      Dim RaisesItemChangedEventsType As Type = GetType(IBubbleNotifyPropertyChanged)
      ' The flags follow the declared type T, not the runtime items. For BubblingNotifyingList(Of
      ' Object) both are False and no item is hooked, even items that implement the interfaces.
      Me.m_RaiseBubbleItemChangingEvents = RaisesItemChangingEventsType.IsAssignableFrom(itemType)
      Me.m_RaiseBubbleItemChangedEvents = RaisesItemChangedEventsType.IsAssignableFrom(itemType)

      If (Me.m_RaiseBubbleItemChangingEvents OrElse Me.m_RaiseBubbleItemChangedEvents) Then
        ' Implement Data Binding requirements
        ' 
        ' If m_RaiseItemChangingEvents, then append the Item_PropertyChanging event to each item
        ' If m_RaiseItemChangedEvents, then append the Item_PropertyChanged event to each item
        ' 

        'Add all event handler code to an collection to execute foreach item in the current collection.
        If (Me.m_RaiseBubbleItemChangingEvents) Then
          hookActions.Add(AddressOf HookBubblePropertyChanging)
        End If
        If (Me.m_RaiseBubbleItemChangedEvents) Then
          hookActions.Add(AddressOf HookBubblePropertyChanged)
        End If

        'Hook events for each item in current collection
        For Each item As T In Me.Items
          Dim itm As T = item
          For Each a As Action(Of T) In hookActions
            a.Invoke(itm)
          Next
        Next
      End If

      ' Runs at the end of every Initialize, so a caller wanting path appending must set
      ' AppendSelf again afterwards.
      Me.AppendSelf = False
    End Sub

    ''' <summary>
    ''' Override to provide Property change synchronizations
    ''' </summary>
    ''' <param name="item"></param>
    Protected Sub HookBubblePropertyChanging(ByVal item As T)
      ' Each call adds one subscription, so an item hooked twice forwards each notification twice.
      ' A Nothing item fails the TypeOf test and is skipped.
      If TypeOf item Is IBubbleNotifyPropertyChanging Then
        If Me.m_BubblePropertyChangingEvent Is Nothing Then Me.m_BubblePropertyChangingEvent = AddressOf Child_BubblePropertyChanging
        AddHandler DirectCast(item, IBubbleNotifyPropertyChanging).BubblePropertyChanging, Me.m_BubblePropertyChangingEvent
      End If
    End Sub
    ''' <summary>
    ''' Override to provide Property change synchronizations
    ''' </summary>
    ''' <param name="item"></param>
    Protected Sub HookBubblePropertyChanged(ByVal item As T)
      If TypeOf item Is IBubbleNotifyPropertyChanged Then
        If Me.m_BubblePropertyChangedEvent Is Nothing Then Me.m_BubblePropertyChangedEvent = AddressOf Child_BubblePropertyChanged
        AddHandler DirectCast(item, IBubbleNotifyPropertyChanged).BubblePropertyChanged, Me.m_BubblePropertyChangedEvent
      End If
    End Sub

    Protected Sub UnhookBubblePropertyChanging(ByVal item As T)
      If TypeOf item Is IBubbleNotifyPropertyChanging AndAlso _
         m_BubblePropertyChangingEvent IsNot Nothing Then
        RemoveHandler CType(item, IBubbleNotifyPropertyChanging).BubblePropertyChanging, m_BubblePropertyChangingEvent
      End If
    End Sub
    Protected Sub UnhookBubblePropertyChanged(ByVal item As T)
      If TypeOf item Is IBubbleNotifyPropertyChanged AndAlso _
         m_BubblePropertyChangedEvent IsNot Nothing Then
        RemoveHandler CType(item, IBubbleNotifyPropertyChanged).BubblePropertyChanged, m_BubblePropertyChangedEvent
      End If
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
      ' The base overload receives TrackChildEvents as a per-item callback, which subscribes to
      ' the new item's notifications.
      InsertItem(index, item, AddressOf TrackChildEvents)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      RemoveItem(index, AddressOf UntrackChildEvents)
    End Sub

    Private Sub Child_BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs)
      Dim eargs As IBubblePropertyChangingEventArgs
      Dim requiresSearch As Boolean = True

      If Not m_RaiseBubbleItemChangingEvents Then Return
      ' A missing sender, missing arguments or an empty property name cannot be forwarded, so the
      ' list falls back to ResetBindings instead.
      If sender Is Nothing OrElse e Is Nothing OrElse e.PropertyName.IsNullOrEmpty Then
        ResetBindings()
        Return
      End If
      Dim item As T

      Try
        item = DirectCast(sender, T)
      Catch ex As Exception
        ' A sender that is not a T is an error. It is rethrown with the expected type name, and
        ' the cast failure becomes the inner exception.
        Throw New Exception("sender is unabled to be cast to type " & GetType(T).FullName, ex)
      End Try
      'Ensure sender is of correct type
      If item Is Nothing Then
        ResetBindings()
        Return
      End If
      'Get last index of item in collection
      Dim itemIndex As Integer = m_LastBubbleChangeIndex
      ' Fast path: IndexOf is skipped if the cached index is in range and the item there equals
      ' the sender under EqualityComparer(Of T).Default. E.g. cache 3, Count 5, and Item(3) equals
      ' the sender: reuse 3. If the sender moved to 1, Item(3) differs and IndexOf returns 1.
      If itemIndex >= 0 AndAlso itemIndex < Count Then
        Dim comparer As T = Me.Item(itemIndex)
        If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(comparer, item) Then requiresSearch = False
      End If
      ' Unlike the changed handler, this one does not store the found index back into the cache.
      If requiresSearch Then itemIndex = Me.IndexOf(item)
      ' The sender is no longer in the list, so its subscription is dropped before bindings are
      ' reset.
      If itemIndex = -1 Then
        UnhookBubblePropertyChanging(item)
        ResetBindings()
      Else
        eargs = e
        If Me.AppendSelf Then
          eargs = eargs.AppendObjectPath(Me)
        End If
        OnBubblePropertyChanging(eargs)
        ' The veto from this list's listeners is copied back to the child's arguments. This
        ' matters when AppendObjectPath returned a separate object.
        If eargs.Cancelled Then
          e.Cancel()
        End If
      End If
    End Sub
    Private Sub Child_BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs)
      Dim eargs As IBubblePropertyChangedEventArgs
      'Gets the index of the item that raised the event, if any
      Dim itemIndex As Integer
      Dim requiresSearch As Boolean = True
      If Not m_RaiseBubbleItemChangedEvents Then Return
      If sender Is Nothing OrElse e Is Nothing OrElse e.PropertyName.IsNullOrEmpty Then
        ResetBindings()
        Return
      End If
      Dim item As T
      Try
        item = DirectCast(sender, T)
      Catch ex As Exception
        Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
      End Try
      'Ensure sender is of correct type
      If item Is Nothing Then
        ResetBindings()
        Return
      End If
      'Get last index of item in collection
      itemIndex = m_LastBubbleChangeIndex
      If itemIndex >= 0 AndAlso itemIndex < Count Then
        Dim comparer As T = Me.Item(itemIndex)
        If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(comparer, item) Then requiresSearch = False
      End If
      ' A fresh search result, including -1, is cached for the next notification.
      If requiresSearch Then
        itemIndex = Me.IndexOf(item)
        m_LastBubbleChangeIndex = itemIndex
      End If

      If itemIndex = -1 Then
        UnhookBubblePropertyChanged(item)
        ResetBindings()
      Else
        ' Unlike the changing handler, this raises the result of e.Copy, or of
        ' e.CopyAndAppendObjectPath(Me) with AppendSelf, rather than e itself.
        eargs = e.Copy
        If Me.AppendSelf Then
          eargs = e.CopyAndAppendObjectPath(Me)
        End If
        OnBubblePropertyChanged(eargs)
      End If
    End Sub

    Private Function TrackChildEvents(ByVal item As T) As Boolean
      If m_RaiseBubbleItemChangingEvents Then
        HookBubblePropertyChanging(item)
      End If
      If m_RaiseBubbleItemChangedEvents Then
        HookBubblePropertyChanged(item)
      End If
      Return True
    End Function

    Private Function UntrackChildEvents(ByVal item As T) As Boolean
      If m_RaiseBubbleItemChangingEvents Then
        UnhookBubblePropertyChanging(item)
      End If
      If m_RaiseBubbleItemChangedEvents Then
        UnhookBubblePropertyChanged(item)
      End If
      Return True
    End Function

  End Class

End Namespace
