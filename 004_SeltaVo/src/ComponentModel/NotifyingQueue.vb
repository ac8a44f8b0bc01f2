' Implements a first-in, first-out queue on a circular array that announces its own changes
' through QueueChanging and QueueChanged. After Initialize runs, it also relays property
' notifications from the items it holds. Enqueue and Dequeue raise a cancellable QueueChanging
' first, then update m_BackingArray, m_Head, m_Tail and m_Size, hook or unhook item handlers, and
' finally raise QueueChanged. GetElement maps a position counted from the head onto the ring, and
' GetIndex, the enumerator and both item handlers rely on it. Every structural change bumps
' m_Version so that Enumerator can detect modification. Two event-argument classes at the end
' carry strongly typed current, replaced and proposed property values.
Imports System
Imports System.Threading
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports SeltaVo.Collections.Generic

Namespace ComponentModel
    ''' <summary>
    ''' Represents a first-in, first-out collection of an object type. 
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks>
    ''' <para>
    ''' This collection class is intended to become the core collection for several other collections: System.Collections.ObjectModel.KeyedCollection, System.Collections.ObjectModel.Collection
    ''' </para>
    ''' </remarks>
    <DebuggerDisplay("Count = {Count}")>
    <DebuggerTypeProxy(GetType(TORVAVO_QueueDebugView(Of )))>
    <Serializable()>
    <ComVisible(False)>
    Public Class NotifyingQueue(Of T)
        ' NotifyingQueue serves as a core class for mimicking some of the popular collection types such as ObservableCollection, KeyedCollection, Collection (as well as List)
        ' None of the provided types provides for a Peek() method, I had tried using a Stack to do this behavior as well, but sometimes you don't want stack behaviour, you want queue behaviour

        Implements IEnumerable(Of T), ICollection, IRaiseItemChangedEvents, IRaiseItemChangingEvents

#Region "Declarations"
        ''' <summary>
        ''' Growth is a percentage of the current length: 200 doubles the array. MINIMUM_GROW
        ''' guarantees at least four new slots, which is what lifts a zero-length array to 4 on its
        ''' first Enqueue.
        ''' </summary>
        Protected Const GROW_FACTOR As Integer = 200
        Protected Const MINIMUM_GROW As Integer = 4
        Protected Const SHRINK_THRESHOLD As Integer = 32
        ''' <summary>
        ''' Initial length used only by the constructor that copies another sequence.
        ''' </summary>
        Protected Const DEFAULT_CAPACITY As Integer = 4

        ''' <summary>
        ''' Circular storage: the items fill m_Size consecutive slots starting at m_Head and wrap
        ''' past the end to slot 0, and m_Tail is the slot the next Enqueue writes. m_Head equals
        ''' m_Tail both when the queue is empty and when it is full, so only m_Size tells the two
        ''' apart.
        ''' </summary>
        Protected m_BackingArray As T()
        Protected m_Head As Integer
        Protected m_Tail As Integer
        ''' <summary>
        ''' Bumped by every structural change; Enumerator captures it and refuses to continue once
        ''' the two differ.
        ''' </summary>
        Protected m_Version As Integer
        Protected m_Size As Integer

        ' code from the List(Of T) source for determining which type of property change evenargs to use
        <NonSerialized()>
        Protected m_ItemTypeProperties As PropertyDescriptorCollection
        ''' <summary>
        ''' Head-relative position of the item last reported by Child_PropertyChanged, kept so the
        ''' linear search can be skipped when the same item fires again. It goes stale whenever the
        ''' queue shifts, which is why every use first re-checks the item at that position.
        ''' </summary>
        <NonSerialized()>
        Protected m_LastChangeIndex As Integer

        ' From EventQueue(Of T)
        ' The following object will allow the class to implement SyncLock the ICollection.SyncRoot Property
        <NonSerialized()>
        Private m_SyncRoot As Object

        ''' <summary>
        ''' One shared handler instance per event kind, created on the first hook, so every item is
        ''' hooked and unhooked with the same delegate.
        ''' </summary>
        <NonSerialized()>
        Protected m_PropertyChangedEvent As PropertyChangedEventHandler
        <NonSerialized()>
        Protected m_PropertyChangingEvent As PropertyChangingEventHandler
        ''' <summary>
        ''' Stays False until Initialize finds that T implements INotifyPropertyChanged. While it is
        ''' False, items are neither hooked nor unhooked, and Child_PropertyChanged ignores
        ''' notifications.
        ''' </summary>
        Protected m_RaiseItemChangedEvents As Boolean
        ''' <summary>
        ''' Gates OnQueueChanged; the matching changing flag gates OnQueueChanging, and turning that
        ''' one off also means no handler can cancel an operation.
        ''' </summary>
        Protected m_RaiseQueueChangedEvents As Boolean = True
        Protected m_RaiseItemChangingEvents As Boolean
        Protected m_RaiseQueueChangingEvents As Boolean = True
        ''' <summary>
        ''' Shared zero-length array used by the parameterless constructor, so an empty queue
        ''' allocates nothing until its first Enqueue.
        ''' </summary>
        Private Shared sm_EmptyArray As T() = New T(-1) {}
#End Region

#Region "Properties"
        Public ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                Return m_Size
            End Get
        End Property

        ''' <summary>
        ''' Reports False because the queue takes no locks itself; callers that share it across
        ''' threads must lock on SyncRoot.
        ''' </summary>
        Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                ' The following implementation mimics the EventQueue(Of T) class
                If Me.m_SyncRoot Is Nothing Then
                    Dim obj As New Object()
                    ' CompareExchange stores obj only if no other thread stored one first.
                    ' Concurrent first callers therefore all receive the same lock object, and the
                    ' losing object is discarded.
                    Interlocked.CompareExchange(Of Object)(Me.m_SyncRoot, obj, Nothing)
                End If

                Return Me.m_SyncRoot
            End Get
        End Property

        Public Property RaiseQueueChangedEvents() As Boolean
            Get
                Return Me.m_RaiseQueueChangedEvents
            End Get
            Set(ByVal value As Boolean)
                If Me.m_RaiseQueueChangedEvents <> value Then
                    Me.m_RaiseQueueChangedEvents = value
                End If
            End Set
        End Property

        Public Property RaiseQueueChangingEvents() As Boolean
            Get
                Return Me.m_RaiseQueueChangingEvents
            End Get
            Set(ByVal value As Boolean)
                If Me.m_RaiseQueueChangingEvents <> value Then
                    Me.m_RaiseQueueChangingEvents = value
                End If
            End Set
        End Property

        Public ReadOnly Property RaisesItemChangedEvents() As Boolean Implements IRaiseItemChangedEvents.RaisesItemChangedEvents
            Get
                Return Me.m_RaiseItemChangedEvents
            End Get
        End Property

        Public ReadOnly Property RaisesItemChangingEvents() As Boolean Implements IRaiseItemChangingEvents.RaisesItemChangingEvents
            Get
                Return Me.m_RaiseItemChangingEvents
            End Get
        End Property
#End Region

#Region "Events"
        Public Event QueueChanged As QueueChangedEventHandler
        Public Event QueueChanging As QueueChangingEventHandler

        ''' <summary>
        ''' Raises QueueChanged only while RaiseQueueChangedEvents is True; a derived class that
        ''' overrides this still receives every call.
        ''' </summary>
        Protected Overridable Sub OnQueueChanged(ByVal e As QueueChangedEventArgs)
            If Me.m_RaiseQueueChangedEvents Then
                RaiseEvent QueueChanged(Me, e)
            End If
        End Sub

        ''' <summary>
        ''' When raising is switched off, the args stay uncancelled, so the caller goes ahead with
        ''' the change.
        ''' </summary>
        Protected Overridable Sub OnQueueChanging(ByVal e As IQueueChangingEventArgs)
            If Me.m_RaiseQueueChangingEvents Then
                RaiseEvent QueueChanging(Me, e)
            End If
        End Sub
#End Region

#Region "Constructors"
        Public Sub New()
            m_BackingArray = sm_EmptyArray
        End Sub

        Public Sub New(ByVal collection As IEnumerable(Of T))
            ' Starts at four slots, and Enqueue doubles the array as needed; for example, five
            ' source items end up in an array of eight slots.
            Me.m_BackingArray = New T(DEFAULT_CAPACITY - 1) {}

            Me.m_Size = 0
            Me.m_Version = 0

            ' populate the collection
            Using enumerator = collection.GetEnumerator
                While enumerator.MoveNext
                    ' Each item goes through Enqueue, so each raises QueueChanging and
                    ' QueueChanged, and a derived OnQueueChanging that cancels drops that item. No
                    ' item is hooked here because Initialize has not run yet.
                    Me.Enqueue(enumerator.Current)
                End While
            End Using
        End Sub

        Public Sub New(ByVal capacity As Integer)
            If capacity < 0 Then
            End If
            ' A capacity of 0 gives a zero-length array, which Enqueue grows to four slots before
            ' its first write.
            Me.m_BackingArray = New T(capacity - 1) {}

            m_Head = 0
            m_Tail = 0
            m_Size = 0
        End Sub

        ''' <summary>
        ''' Must be called after construction to switch on item notifications, because none of the
        ''' constructors here call it. It decides from T alone whether items can raise
        ''' PropertyChanging and PropertyChanged, picks the matching hook, and attaches it to every
        ''' item already held. Calling it twice attaches the handlers to each held item a second
        ''' time.
        ''' </summary>
        Protected Overridable Sub Initialize()
            Dim itemT As Type = GetType(T)
            Dim changingT As Type = GetType(INotifyPropertyChanging)
            Dim changedT As Type = GetType(INotifyPropertyChanged)

            Dim hookProcedure As Action(Of T) = Sub(item)
                                                    Me.HookPropertyChanging(item)
                                                    Me.HookPropertyChanged(item)
                                                End Sub

            ' Determine the child class
            Me.m_RaiseItemChangingEvents = changingT.IsAssignableFrom(itemT)
            ' IsAssignableFrom tests the static type, so an item whose runtime type implements the
            ' interface is still not hooked when T itself does not, for example when T is Object.
            Me.m_RaiseItemChangedEvents = changedT.IsAssignableFrom(itemT)

            If Me.m_RaiseItemChangingEvents OrElse Me.m_RaiseItemChangedEvents Then
                Dim hookAction As Action(Of T)
                If Me.m_RaiseItemChangingEvents And Me.m_RaiseItemChangedEvents Then
                    hookAction = hookProcedure
                ElseIf Me.m_RaiseItemChangingEvents Then
                    hookAction = AddressOf Me.HookPropertyChanging
                Else
                    hookAction = AddressOf Me.HookPropertyChanged
                End If

                If Me.m_Size <> 0 Then
                    ' When the ring wraps, it is walked in two pieces: from m_Head to the array
                    ' end, then from slot 0 up to m_Tail. A full queue has m_Head equal to m_Tail
                    ' and takes this second branch, which visits all m_Size slots.
                    If Me.m_Head < Me.m_Tail Then
                        For i As Integer = m_Head To Me.m_Tail - 1
                            hookAction(Me.m_BackingArray(i))
                        Next
                    Else
                        For i As Integer = Me.m_Head To Me.m_BackingArray.Length - 1
                            hookAction(Me.m_BackingArray(i))
                        Next

                        For i As Integer = 0 To Me.m_Tail - 1
                            hookAction(Me.m_BackingArray(i))
                        Next
                    End If
                End If
            End If

        End Sub
#End Region

#Region "Notification"
        ''' <summary>
        ''' Relays an item's PropertyChanging as a cancellable QueueChanging of type ItemChanging
        ''' that carries the item's head-relative index. A cancellation by a handler is passed back
        ''' to the item through e.Cancel. A missing sender, missing args, empty property name, or a
        ''' sender no longer in the queue is reported as a reset instead.
        ''' </summary>
        Protected Sub Child_PropertyChanging(ByVal sender As Object, ByVal e As IPropertyChangingEventArgs)
            Dim notify As Boolean = True
            Dim childElement As T
            Dim eventArgs As QueueChangingEventArgs
            If Me.m_RaiseItemChangingEvents Then
                If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not StringExtensions.IsNullOrEmpty(e.PropertyName) Then
                    ' can it be cast?
                    Try
                        ' A sender that is not a T throws here, and the wrapping Exception escapes
                        ' to whatever raised the item's event.
                        childElement = DirectCast(sender, T)
                    Catch ex As Exception
                        Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
                    End Try

                    If childElement IsNot Nothing Then
                        ' see if it exists in the collection
                        Dim index As Integer = Me.m_LastChangeIndex

                        ' If the item at the remembered position is the sender, that position is
                        ' used and the search is skipped. For example, with A, B and C queued and
                        ' B remembered at 1, a change on B needs no search. After A is dequeued,
                        ' position 1 holds C, so the search runs and finds B at 0.
                        If index >= 0 AndAlso index < Count Then
                            Dim itemAtIndex As T = GetElement(index)
                            If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(itemAtIndex, childElement) Then
                                notify = False
                            End If
                        End If

                        If notify Then
                            ' GetIndex returns the first equal item, so with duplicates the
                            ' reported index is that of the first match, not necessarily the
                            ' sender's own slot. Only Child_PropertyChanged stores the result in
                            ' m_LastChangeIndex.
                            index = Me.GetIndex(childElement)
                        End If

                        ' if we can't find it in the collection then remove the hook and exit the event
                        If index = -1 Then
                            ' An item that raises after leaving the queue is detached here, so it
                            ' stops calling back.
                            UnhookPropertyChanging(childElement)
                            ResetBindings()
                        Else
                            ' determine whether or not to prepare for a specific property changing event, or a generic
                            If Me.m_ItemTypeProperties Is Nothing Then Me.m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))

                            ' Property descriptors for T are read once and cached, and Find
                            ' ignores case. A name with no matching descriptor gets a
                            ' FakePropertyDescriptor that carries just that name.
                            Dim itemProperty As PropertyDescriptor = Me.m_ItemTypeProperties.Find(e.PropertyName, True)

                            If itemProperty Is Nothing Then itemProperty = New FakePropertyDescriptor(e.PropertyName)

                            eventArgs = New QueueChangingEventArgs(QueueChangingType.ItemChanging, index, itemProperty, e.ProposedValue)
                            OnQueueChanging(eventArgs)
                            ' A QueueChanging handler that cancels makes the item's own
                            ' PropertyChanging args report cancellation to whoever raised it.
                            If eventArgs.Cancelled Then
                                e.Cancel()
                            End If
                        End If
                    Else
                        ' couldn't be converted into T, then we need to reset
                        ResetBindings()
                    End If
                Else
                    ' reset the lists bindings
                    ResetBindings()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Follows the same flow as Child_PropertyChanging, but for PropertyChanged: nothing can be
        ''' cancelled, and the index found is remembered in m_LastChangeIndex. An item not found
        ''' stores -1 there, which the next range check rejects.
        ''' </summary>
        Protected Sub Child_PropertyChanged(ByVal sender As Object, ByVal e As IPropertyChangedEventArgs)
            Dim notify As Boolean = True
            Dim childElement As T
            Dim eventArgs As QueueChangedEventArgs
            If Me.m_RaiseItemChangedEvents Then
                If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not StringExtensions.IsNullOrEmpty(e.PropertyName) Then
                    ' can it be cast into t?
                    Try
                        childElement = DirectCast(sender, T)
                    Catch ex As Exception
                        Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
                    End Try

                    If childElement IsNot Nothing Then
                        ' see if it exists in the collection
                        Dim index As Integer = Me.m_LastChangeIndex

                        If index >= 0 AndAlso index < Count Then
                            Dim itemAtIndex As T = GetElement(index)
                            If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(itemAtIndex, childElement) Then
                                notify = False
                            End If
                        End If

                        If notify Then
                            index = Me.GetIndex(childElement)
                            m_LastChangeIndex = index
                        End If

                        If index = -1 Then
                            UnhookPropertyChanged(childElement)
                            ResetBindings()
                        Else
                            ' determine whether or not to prepare for a specific property changed event, or a generic
                            If Me.m_ItemTypeProperties Is Nothing Then Me.m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))

                            Dim itemProperty As PropertyDescriptor = Me.m_ItemTypeProperties.Find(e.PropertyName, True)

                            If itemProperty Is Nothing Then itemProperty = New FakePropertyDescriptor(e.PropertyName)

                            ' Reported as QueueChanged of type ItemChanged, with the item's
                            ' head-relative index and the matched or substituted descriptor.
                            eventArgs = New QueueChangedEventArgs(QueueChangedType.ItemChanged, index, itemProperty)
                            OnQueueChanged(eventArgs)
                        End If
                    Else
                        ' couldn't be converted into T, then we need to reset
                        ResetBindings()
                    End If
                Else
                    ' reset the lists bindings
                    ResetBindings()
                End If
            End If
        End Sub

        Protected Overridable Sub HookPropertyChanging(ByVal item As T)
            ' Casting through Object lets TryCast test an unconstrained T. Nothing, and items that
            ' do not implement the interface, are skipped without error.
            Dim eventingItem As INotifyPropertyChanging = TryCast(CType(item, Object), INotifyPropertyChanging)
            If eventingItem IsNot Nothing Then
                ' Create the event delegate
                If m_PropertyChangingEvent Is Nothing Then m_PropertyChangingEvent = New PropertyChangingEventHandler(AddressOf Child_PropertyChanging)
                AddHandler eventingItem.PropertyChanging, m_PropertyChangingEvent
            End If
        End Sub

        Protected Overridable Sub HookPropertyChanged(ByVal item As T)
            Dim eventingItem As INotifyPropertyChanged = TryCast(CType(item, Object), INotifyPropertyChanged)
            If eventingItem IsNot Nothing Then
                ' Create the event delegate
                If m_PropertyChangedEvent Is Nothing Then m_PropertyChangedEvent = New PropertyChangedEventHandler(AddressOf Child_PropertyChanged)
                AddHandler eventingItem.PropertyChanged, m_PropertyChangedEvent
            End If
        End Sub

        Protected Overridable Sub UnhookPropertyChanging(ByVal item As T)
            Dim eventingItem As INotifyPropertyChanging = TryCast(CType(item, Object), INotifyPropertyChanging)
            ' Does nothing when no handler was ever created, which is the case when no item has
            ' been hooked yet.
            If Not eventingItem Is Nothing AndAlso Not m_PropertyChangingEvent Is Nothing Then
                RemoveHandler eventingItem.PropertyChanging, m_PropertyChangingEvent
            End If
        End Sub

        Protected Overridable Sub UnhookPropertyChanged(ByVal item As T)
            Dim eventingItem As INotifyPropertyChanged = TryCast(CType(item, Object), INotifyPropertyChanged)
            If Not eventingItem Is Nothing AndAlso Not m_PropertyChangedEvent Is Nothing Then
                RemoveHandler eventingItem.PropertyChanged, m_PropertyChangedEvent
            End If
        End Sub
#End Region

#Region "Supporting Methods"
        ''' <summary>
        ''' Maps a position counted from the head to an array slot; with an 8-slot array and m_Head
        ''' = 6, position 3 gives (6 + 3) Mod 8 = 1. Positions are not checked against Count, and a
        ''' zero-length array makes the Mod divide by zero, so callers check Count first.
        ''' </summary>
        Friend Function GetElement(ByVal index As Integer) As T
            Return Me.m_BackingArray((Me.m_Head + index) Mod Me.m_BackingArray.Length)
        End Function

        ''' <summary>
        ''' Linear scan from the head using T's default equality. Returns the first equal position,
        ''' or -1 when the item is absent or the queue is empty.
        ''' </summary>
        Friend Function GetIndex(ByVal item As T) As Integer
            Dim index As Integer = -1
            For i As Integer = 0 To Count - 1
                If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(GetElement(i), item) Then
                    index = i
                    Exit For
                End If
            Next

            Return index
        End Function

        ''' <summary>
        ''' Reallocates the ring to exactly capacity slots, copying the items in FIFO order so they
        ''' start at slot 0; capacity must be at least m_Size. For example, a full 4-slot array with
        ''' m_Head = m_Tail = 2 copies slots 2 to 3 and then 0 to 1 into a new 8-slot array, leaving
        ''' m_Head = 0 and m_Tail = 4.
        ''' </summary>
        Private Sub SetCapacity(ByVal capacity As Integer)
            Dim destinationArray As T() = New T(capacity - 1) {}
            If Me.m_Size > 0 Then
                If Me.m_Head < Me.m_Tail Then
                    Array.Copy(Me.m_BackingArray, Me.m_Head, destinationArray, 0, Me.m_Size)
                Else
                    Array.Copy(Me.m_BackingArray, Me.m_Head, destinationArray, 0, Me.m_BackingArray.Length - Me.m_Head)
                    Array.Copy(Me.m_BackingArray, 0, destinationArray, Me.m_BackingArray.Length - Me.m_Head, Me.m_Tail)
                End If
            End If

            Me.m_BackingArray = destinationArray
            Me.m_Head = 0
            ' When the new array is exactly full, the next write slot wraps to 0 rather than
            ' sitting one past the end.
            Me.m_Tail = If(Me.m_Size = capacity, 0, Me.m_Size)
            Me.m_Version += 1
        End Sub

        ''' <summary>
        ''' Unhooks every item while GetElement can still reach it, then clears the used slots so
        ''' the array no longer references them. It raises neither QueueChanging nor QueueChanged.
        ''' </summary>
        Public Sub Clear()
            For i As Integer = 0 To Me.m_Size - 1
                If Me.m_RaiseItemChangingEvents Then UnhookPropertyChanging(GetElement(i))
                If Me.m_RaiseItemChangedEvents Then UnhookPropertyChanged(GetElement(i))
            Next
            ' On an empty queue whose head and tail meet at the same nonzero slot, the else branch
            ' clears slots that are already empty, which changes nothing.
            If Me.m_Head < Me.m_Tail Then
                Array.Clear(Me.m_BackingArray, Me.m_Head, Me.m_Size)
            Else
                Array.Clear(Me.m_BackingArray, Me.m_Head, Me.m_BackingArray.Length - Me.m_Head)
                Array.Clear(Me.m_BackingArray, 0, Me.m_Tail)
            End If
            Me.m_Head = 0
            Me.m_Tail = 0
            Me.m_Size = 0
            Me.m_Version += 1
        End Sub

        ''' <summary>
        ''' Walks m_Size slots from m_Head, wrapping with Mod. A Nothing argument matches only an
        ''' empty slot value, and non-null values are compared with the default comparer, so T's
        ''' Equals decides.
        ''' </summary>
        Public Function Contains(ByVal item As T) As Boolean
            Dim equalityComparer As EqualityComparer(Of T)
            Dim index As Integer = Me.m_Head
            Dim remaining As Integer = Me.m_Size
            equalityComparer = System.Collections.Generic.EqualityComparer(Of T).Default

            While remaining > 0
                If item Is Nothing Then
                    If Me.m_BackingArray(index) Is Nothing Then
                        Return True
                    End If
                ElseIf Me.m_BackingArray(index) IsNot Nothing AndAlso equalityComparer.Equals(Me.m_BackingArray(index), item) Then
                    Return True
                End If
                index = (index + 1) Mod Me.m_BackingArray.Length
                remaining -= 1
            End While

            Return False
        End Function

        ''' <summary>
        ''' Copies in FIFO order in at most two pieces: from m_Head to the array end, then from slot
        ''' 0, and copies only as many items as fit after arrayIndex. Example: with 8 slots, m_Head
        ''' = 6 and four items, slots 6 to 7 land at arrayIndex and arrayIndex + 1, and slots 0 to 1
        ''' at arrayIndex + 2 and arrayIndex + 3.
        ''' </summary>
        Public Sub CopyTo(ByVal targetArray As T(), ByVal arrayIndex As Integer)
            Dim length As Integer = targetArray.Length
            If arrayIndex >= 0 AndAlso arrayIndex > targetArray.Length Then
            End If

            If (length - arrayIndex) < Me.m_Size Then
            End If

            Dim copyLength As Integer = If((length - arrayIndex) < Me.m_Size, (length - arrayIndex), Me.m_Size)
            If copyLength = 0 Then Exit Sub

            Dim length2 As Integer = If((Me.m_BackingArray.Length - Me.m_Head) < copyLength, (Me.m_BackingArray.Length - Me.m_Head), copyLength)
            Array.Copy(Me.m_BackingArray, Me.m_Head, targetArray, arrayIndex, length2)
            copyLength -= length2
            If copyLength > 0 Then
                Array.Copy(Me.m_BackingArray, 0, targetArray, arrayIndex + Me.m_BackingArray.Length - Me.m_Head, copyLength)
            End If

        End Sub

        ''' <summary>
        ''' Performs the same two-piece copy as CopyTo, but into an untyped array. An element type
        ''' that cannot hold T surfaces as ArgumentException instead of ArrayTypeMismatchException.
        ''' </summary>
        Private Sub ICollectionCopyTo(ByVal targetArray As Array, ByVal index As Integer) Implements ICollection.CopyTo
            Dim targetLength As Integer = targetArray.Length
            targetLength = targetArray.Length
            If targetArray.Rank <> 1 Then
            End If

            If targetArray.GetLowerBound(0) <> 0 Then
            End If

            If index >= 0 AndAlso index > targetLength Then
            End If

            If (targetLength - index) < Me.m_Size Then
            End If

            Dim copyLength As Integer = If((targetLength - index) < Me.m_Size, (targetLength - index), Me.m_Size)
            If copyLength = 0 Then Exit Sub

            Try
                Dim length2 As Integer = If((Me.m_BackingArray.Length - Me.m_Head) < copyLength, (Me.m_BackingArray.Length - Me.m_Head), copyLength)
                Array.Copy(Me.m_BackingArray, Me.m_Head, targetArray, index, length2)
                copyLength -= length2
                If copyLength > 0 Then
                    Array.Copy(Me.m_BackingArray, 0, targetArray, index + Me.m_BackingArray.Length - Me.m_Head, copyLength)
                End If
            Catch ex As System.ArrayTypeMismatchException
                Throw New ArgumentException("Target array type is not compatible with the type of items in the queue.", ex)
            End Try
        End Sub

        Public Sub Enqueue(ByVal item As T)
            EnqueueItem(item, Nothing)
        End Sub
        ''' <summary>
        ''' Overridable entry for derived classes; the base version passes no callback.
        ''' </summary>
        Protected Overridable Sub EnqueueItem(ByVal item As T)
            EnqueueItem(item, Nothing)
        End Sub
        ''' <summary>
        ''' Raises a cancellable QueueChanging of type ItemQueuing first; if a handler cancels, the
        ''' item is dropped silently and nothing changes. Otherwise the item is stored, hooked,
        ''' handed to duringEnqueue, and announced with QueueChanged of type ItemQueued.
        ''' </summary>
        Protected Sub EnqueueItem(ByVal item As T, ByVal duringEnqueue As Func(Of T, Boolean))
            ' See if we can enqueue this item
            Dim cancelChange As Boolean
            Dim queueChangingEA As New QueueChangingEventArgs(QueueChangingType.ItemQueuing)
            cancelChange = False
            OnQueueChanging(queueChangingEA)
            If cancelChange = False AndAlso queueChangingEA.Cancelled = False Then

                ' The array grows before the write, so the tail write below always has a free
                ' slot: 0 slots become 4, 4 become 8, and 8 become 16. Because a zero-length array
                ' grows here first, the Mod below never divides by zero.
                If m_Size = m_BackingArray.Length Then
                    Dim newCapacity As Integer = CType(m_BackingArray.Length * GROW_FACTOR / 100, Integer)
                    If newCapacity < m_BackingArray.Length + MINIMUM_GROW Then
                        newCapacity = m_BackingArray.Length + MINIMUM_GROW
                    End If
                    SetCapacity(newCapacity)
                End If

                m_BackingArray(m_Tail) = item
                ' Advances the write slot with wrap-around; after slot 7 of 8 is written, m_Tail
                ' becomes 0.
                m_Tail = (m_Tail + 1) Mod m_BackingArray.Length
                m_Size += 1
                m_Version += 1

                ' Hooks the item only when Initialize found that T can notify. The same item
                ' enqueued twice is hooked twice.
                If Me.m_RaiseItemChangingEvents Then HookPropertyChanging(item)
                If Me.m_RaiseItemChangedEvents Then HookPropertyChanged(item)

                ' this allows the implementing event queue to register the callback with the producer consumer
                If duringEnqueue IsNot Nothing Then duringEnqueue(item)

                ' Runs after the duringEnqueue callback, whose Boolean result is not used, so
                ' listeners see the item only after that callback has finished.
                OnQueueChanged(New QueueChangedEventArgs(QueueChangedType.ItemQueued))
            End If
        End Sub

        Public Function Dequeue() As T
            Return DequeueItem(Nothing)
        End Function
        ''' <summary>
        ''' Overridable entry for derived classes; the base version passes no callback.
        ''' </summary>
        Protected Overridable Function DequeueItem() As T
            Return DequeueItem(Nothing)
        End Function

        ''' <summary>
        ''' Throws on an empty queue, then raises a cancellable QueueChanging of type ItemDequeuing.
        ''' If a handler cancels, the head item stays in place but is still returned, as Peek would
        ''' return it. Otherwise the item is unhooked, passed to duringDequeue and removed, and
        ''' QueueChanged of type ItemDequeued is raised with index -1.
        ''' </summary>
        Protected Function DequeueItem(ByVal duringDequeue As Func(Of T, Boolean)) As T
            If m_Size = 0 Then
                Throw New InvalidOperationException("Queue empty.")
            End If

            Dim removedItem As T = m_BackingArray(m_Head)

            ' The head item is position 0 and the scan starts there, so this yields 0 whenever T's
            ' Equals treats a value as equal to itself.
            Dim itemIndex As Integer = GetIndex(removedItem)

            Dim queueChangingEA As New QueueChangingEventArgs(QueueChangingType.ItemDequeuing, itemIndex)
            OnQueueChanging(queueChangingEA)
            If Not queueChangingEA.Cancelled Then
                If Me.m_RaiseItemChangingEvents Then UnhookPropertyChanging(removedItem)
                If Me.m_RaiseItemChangedEvents Then UnhookPropertyChanged(removedItem)

                ' The callback sees the item after it is unhooked but while it still occupies the
                ' head slot; its Boolean result is ignored.
                If duringDequeue IsNot Nothing Then duringDequeue(removedItem)

                ' Clearing the slot drops the array's reference to the removed item.
                m_BackingArray(m_Head) = Nothing
                ' The head advances with wrap-around. Once the last item leaves, m_Head and m_Tail
                ' meet again at whatever slot they had reached.
                m_Head = (m_Head + 1) Mod m_BackingArray.Length
                m_Size -= 1
                m_Version += 1

                OnQueueChanged(New QueueChangedEventArgs(QueueChangedType.ItemDequeued, -1))
            End If
            Return removedItem
        End Function

        ''' <summary>
        ''' Returns the head item without removing it or raising any event.
        ''' </summary>
        Public Function Peek() As T
            If m_Size = 0 Then
                Throw New InvalidOperationException("Queue empty.")
            End If

            Return m_BackingArray(m_Head)
        End Function

        ''' <summary>
        ''' Returns the struct enumerator boxed as an interface; it walks positions 0 to Count - 1
        ''' through GetElement.
        ''' </summary>
        Public Function GetEnumeratorGeneric() As IEnumerator(Of T)
            Return New Enumerator(Of T)(Me)
        End Function

        Private Function GetEnumerator1() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return GetEnumeratorGeneric()
        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New Enumerator(Of T)(Me)
        End Function

        ''' <summary>
        ''' Builds an exactly sized array in FIFO order, using the same two-piece copy as
        ''' SetCapacity. An empty queue yields a zero-length array.
        ''' </summary>
        Public Function ToArray() As T()
            Dim targetArray As T() = New T(Me.m_Size - 1) {}
            If Me.m_Size <> 0 Then
                If Me.m_Head < Me.m_Tail Then
                    Array.Copy(Me.m_BackingArray, Me.m_Head, targetArray, 0, Me.m_Size)
                Else
                    Array.Copy(Me.m_BackingArray, Me.m_Head, targetArray, 0, Me.m_BackingArray.Length - Me.m_Head)
                    Array.Copy(Me.m_BackingArray, 0, targetArray, Me.m_BackingArray.Length - Me.m_Head, Me.m_Tail)
                End If
            End If
            Return targetArray
        End Function

        ''' <summary>
        ''' Shrinks to exactly m_Size slots only when less than 90 percent of the array is used.
        ''' With 8 slots, CInt(7.2) = 7, so six items shrink the array to 6 while seven items leave
        ''' it alone. An empty queue shrinks to zero slots, and the next Enqueue grows it back to
        ''' four.
        ''' </summary>
        Public Sub TrimExcess()
            Dim num As Integer = CInt(Me.m_BackingArray.Length * 0.9)
            If Me.m_Size < num Then
                Me.SetCapacity(Me.m_Size)
            End If
        End Sub

        ''' <summary>
        ''' Announces a Reset with index -1; if a QueueChanging handler cancels, QueueChanged is not
        ''' raised.
        ''' </summary>
        Public Sub ResetBindings()
            Dim eventArgs As New QueueChangingEventArgs(QueueChangingType.Reset, -1)
            OnQueueChanging(eventArgs)
            If Not eventArgs.Cancelled Then
                OnQueueChanged(New QueueChangedEventArgs(QueueChangedType.Reset))
            End If
        End Sub
#End Region

#Region "Nested Types"

        ''' <summary>
        ''' Struct enumerator bound to one queue. It records m_Version when created, so any Enqueue,
        ''' Dequeue, Clear or resize afterwards makes the next MoveNext throw. An _index of -1 means
        ''' not started, and -2 means finished or disposed.
        ''' </summary>
        <Serializable()>
        Public Structure Enumerator(Of eT)
            Implements IEnumerator(Of eT)


#Region "Declarations"
            Private _q As NotifyingQueue(Of eT)
            Private _index As Integer
            Private _version As Integer
            Private _currentElement As eT
#End Region

#Region "Initialization"
            Friend Sub New(ByVal q As NotifyingQueue(Of eT))
                Me._q = q
                _version = Me._q.m_Version
                _index = -1
                _currentElement = Nothing
            End Sub
#End Region

#Region "IEnumerator Implementation"
            Public Sub Dispose() Implements IDisposable.Dispose
                _index = -2
                _currentElement = Nothing
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' The version check comes first, so even a finished enumerator throws once the
                ' queue has changed.
                If _version <> _q.m_Version Then
                    Throw New InvalidOperationException("Collection was modified; enumeration operation may not execute.")
                End If

                If _index = -2 Then Return False


                _index += 1

                If _index >= Me._q.m_Size Then
                    _index = -2
                    _currentElement = Nothing
                    Return False
                End If

                ' The position is head-relative, so items come out oldest first.
                _currentElement = Me._q.GetElement(_index)
                Return True
            End Function

            Private ReadOnly Property Current1() As eT Implements IEnumerator(Of eT).Current
                Get
                    If _index < 0 AndAlso _index <> -1 Then
                    End If
                    Return _currentElement
                End Get
            End Property

            Private ReadOnly Property ICurrent1() As Object Implements System.Collections.IEnumerator.Current
                Get
                    If Me._index < 0 AndAlso Me._index <> -1 Then
                    End If
                    Return Me._currentElement
                End Get
            End Property

            ''' <summary>
            ''' Rewinds to before the first item but keeps the recorded version, so a queue changed
            ''' since creation still makes MoveNext throw.
            ''' </summary>
            Private Sub Reset() Implements System.Collections.IEnumerator.Reset
                If _version <> _q.m_Version Then
                End If
                _index = -1
                _currentElement = Nothing
            End Sub
#End Region

        End Structure

#End Region

    End Class

#Region "NotifiyingQueue<T> Support Classes"
    ''' <summary>
    ''' Provides strongly typed PropertyChangedEventArgs for classes supporting INotifyPropertyChanged. This includes bubbling eventing.
    ''' </summary>
    ''' <typeparam name="TProperty"><para><em>Type argument.</em> Specifies the type of property, and the <paramref name="CurrentValue" /> and <paramref name="ReplacedValue" /> value types.</para></typeparam>
    ''' <remarks></remarks>
    Public Class PropertyChangedEventArgs(Of TProperty)
        Inherits System.ComponentModel.PropertyChangedEventArgs
        Implements IPropertyChangedEventArgs

#Region "Declarations"
        ''' <summary>
        ''' Hold the value after the change and the value it replaced, both typed as TProperty.
        ''' </summary>
        Private m_CurrentValue As TProperty
        Private m_ReplacedValue As TProperty

#End Region

#Region "Properties (IPropertyChangeEventArgs)"
        ''' <summary>
        ''' Constant True for this class, which pairs with PropertyType reporting TProperty for
        ''' consumers that hold only the interface.
        ''' </summary>
        Public ReadOnly Property StronglyTyped() As Boolean Implements IPropertyChangeEventArgs.StronglyTyped
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property PropertyType() As Type Implements IPropertyChangeEventArgs.PropertyType
            Get
                Return GetType(TProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyName() As String Implements IPropertyChangeEventArgs.PropertyName
            Get
                Return MyBase.PropertyName
            End Get
        End Property

        Private ReadOnly Property ICurrentValue() As Object Implements IPropertyChangeEventArgs.CurrentValue
            Get
                Return Me.m_CurrentValue
            End Get
        End Property

        Public ReadOnly Property CurrentValue() As TProperty
            Get
                Return Me.m_CurrentValue
            End Get
        End Property

        Private ReadOnly Property IReplacedValue() As Object Implements IPropertyChangedEventArgs.ReplacedValue
            Get
                Return Me.m_ReplacedValue
            End Get
        End Property

        Public ReadOnly Property ReplacedValue() As TProperty
            Get
                Return Me.m_ReplacedValue
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Takes the name, then the replaced value, then the current value; ToBubbleEventArgs
        ''' forwards them with the source object in front, in the same order.
        ''' </summary>
        Public Sub New(ByVal propertyName As String, ByVal replacedValue As TProperty, ByVal currentValue As TProperty)
            MyBase.New(propertyName)
            Me.m_ReplacedValue = replacedValue
            Me.m_CurrentValue = currentValue
        End Sub
#End Region

#Region "Methods"

        ''' <summary>
        ''' Copies the name and both values into a bubble args object tagged with the given source.
        ''' </summary>
        Public Function ToBubbleEventArgs(ByVal sourceObject As Object) As BubblePropertyChangedEventArgs(Of TProperty)
            ToBubbleEventArgs = New BubblePropertyChangedEventArgs(Of TProperty)(sourceObject, Me.PropertyName, Me.ReplacedValue, Me.CurrentValue)
        End Function

        Public Function ToIBubbleEventArgs(ByVal sourceObject As Object) As IBubblePropertyChangedEventArgs Implements IPropertyChangedEventArgs.ToIBubbleEventArgs
            Return Me.ToBubbleEventArgs(sourceObject)
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Typed PropertyChanging args holding the current value, the proposed value and a cancellation
    ''' flag that goes from False to True only through Cancel. Child_PropertyChanging calls Cancel
    ''' when a QueueChanging handler cancels.
    ''' </summary>
    Public Class PropertyChangingEventArgs(Of TProperty)
        Inherits System.ComponentModel.PropertyChangingEventArgs
        Implements IPropertyChangingEventArgs

#Region "Declarations"
        Private m_ProposedValue As TProperty
        Private m_CurrentValue As TProperty
        Private m_Cancelled As Boolean
#End Region

#Region "Properties (IPropertyChangeEventArgs)"
        Public ReadOnly Property StronglyTyped() As Boolean Implements IPropertyChangeEventArgs.StronglyTyped
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property PropertyType() As Type Implements IPropertyChangeEventArgs.PropertyType
            Get
                Return GetType(TProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyName() As String Implements IPropertyChangeEventArgs.PropertyName
            Get
                Return MyBase.PropertyName
            End Get
        End Property

        Private ReadOnly Property IProposedValue() As Object Implements IPropertyChangingEventArgs.ProposedValue
            Get
                Return Me.m_ProposedValue
            End Get
        End Property

        Public ReadOnly Property ProposedValue() As TProperty
            Get
                Return Me.m_ProposedValue
            End Get
        End Property

        Private ReadOnly Property ICurrentValue() As Object Implements IPropertyChangeEventArgs.CurrentValue
            Get
                Return Me.m_CurrentValue
            End Get
        End Property

        Public ReadOnly Property CurrentValue() As TProperty
            Get
                Return Me.m_CurrentValue
            End Get
        End Property

        Public ReadOnly Property Cancelled() As Boolean Implements IPropertyChangingEventArgs.Cancelled
            Get
                Return m_Cancelled
            End Get
        End Property
#End Region

#Region "Constructors"
        Public Sub New(ByVal propertyName As String, ByVal currentValue As TProperty, ByVal proposedValue As TProperty)
            MyBase.New(propertyName)
            Me.m_CurrentValue = currentValue
            Me.m_ProposedValue = proposedValue
        End Sub
        ''' <summary>
        ''' Untyped overload: DirectCast requires each non-null value to be a TProperty, and
        ''' otherwise throws InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal propertyName As String, ByVal currentValue As Object, ByVal proposedValue As Object)
            MyBase.New(propertyName)
            Me.m_CurrentValue = DirectCast(currentValue, TProperty)
            Me.m_ProposedValue = DirectCast(proposedValue, TProperty)
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' The current value is passed before the proposed value, which is the reverse of the
        ''' name-then-replaced order used by the changed args.
        ''' </summary>
        Public Function ToBubbleEventArgs(ByVal sourceObject As Object) As BubblePropertyChangingEventArgs(Of TProperty)
            ToBubbleEventArgs = New BubblePropertyChangingEventArgs(Of TProperty)(sourceObject, Me.PropertyName, Me.CurrentValue, Me.ProposedValue)
        End Function

        Public Function ToIBubbleEventArgs(ByVal sourceObject As Object) As IBubblePropertyChangingEventArgs Implements IPropertyChangingEventArgs.ToIBubbleEventArgs
            Return Me.ToBubbleEventArgs(sourceObject)
        End Function

        Public Sub Cancel() Implements IPropertyChangingEventArgs.Cancel
            Me.m_Cancelled = True
        End Sub
#End Region

    End Class

#End Region

End Namespace
