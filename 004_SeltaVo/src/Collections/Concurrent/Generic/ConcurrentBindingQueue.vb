' Wraps a ConcurrentQueue(Of T) in a collection that announces its changes: every enqueue, every
' TryDequeue/TryRemove and every Clear first raises a cancellable CollectionChanging event, then
' performs the queue operation and raises CollectionChanged. Items that implement the
' property-change interfaces are hooked when enqueued, through one shared delegate per kind, and
' their notifications are re-raised as ItemChanging and ItemChanged collection events. A listener
' can therefore follow both membership and item edits through just two events. The untyped
' interface members check the argument with IsCompatibleObject and forward to the typed methods.
' Lookups, searches and ordered copies work on enumeration snapshots, and RemoveFirst bypasses the
' events.
#Region  " Imports "

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.ComponentModel

#End Region 'Imports

Namespace Collections.Concurrent.Generic

#Region " ConcurrentBindingQueue(Of T) "

    ' Namespace: SeltaVo.Collections.Concurrent.Generic
    ' 
    ' Inheritance: Object
    '
    ' Imports: System.Collections.Concurrent
    '          System.Collections.Generic
    '          System.Linq
    '          System.ComponentModel
    '          SeltaVo.ComponentModel
    '          System.Runtime.Serialization
    '          SeltaVo.Collections.Concurrent


    <Serializable, HostProtection(SecurityAction.LinkDemand, SharedState:=True)> _
    Public Class ConcurrentBindingQueue(Of T)
        Implements IConcurrentCollection,
                   IConcurrentBindingCollection,
                   IConcurrentCollection(Of T),
                   IConcurrentBindingCollection(Of T)

#Region "Member Fields"

#Region " Instance "

        ''' <summary>
        ''' The only storage for the items. Every add, remove, search and enumeration goes through
        ''' this queue, which is created by its initializer, so the constructor needs to do nothing
        ''' more.
        ''' </summary>
        Protected m_ConcurrentQueue As ConcurrentQueue(Of T) = New ConcurrentQueue(Of T)

#End Region ' Instance

#Region "Binding"

        ''' <summary>
        ''' These four switches are read at the moment each operation runs. The item switches decide
        ''' at enqueue time whether an item gets hooked, and at removal time whether it gets
        ''' unhooked.
        ''' </summary>
        Protected m_RaiseItemChangedEvents As Boolean = True
        Protected m_RaiseItemChangingEvents As Boolean = True
        Protected m_RaiseCollectionChangedEvents As Boolean = True
        Protected m_RaiseCollectionChangingEvents As Boolean = True

        ''' <summary>
        ''' A single delegate instance per kind is created lazily and attached to every hooked item.
        ''' RemoveHandler only detaches a handler when given this same instance, so the field must
        ''' not be replaced while items are hooked.
        ''' </summary>
        <NonSerialized()> _
        Protected m_PropertyChangedEvent As ComponentModel.PropertyChangedEventHandler
        <NonSerialized()> _
        Protected m_PropertyChangingEvent As ComponentModel.PropertyChangingEventHandler
        ''' <summary>
        ''' Filled lazily from TypeDescriptor by the item-change handlers and reused for every later
        ''' notification.
        ''' </summary>
        <NonSerialized()> _
        Protected m_ItemTypeProperties As PropertyDescriptorCollection


#End Region 'Binding

#Region "Reflection"

        ''' <summary>
        ''' Computed once per closed generic type from the public properties of T. FindItems uses a
        ''' count of 0 to skip property matching entirely.
        ''' </summary>
        Private Shared sm_PropertyCount As Integer = GetType(T).GetProperties.Count

#End Region 'Reflection

#End Region 'Member Fields

#Region "Public Properties"
#Region " IConcurrentBindingCollection Properties "

        ''' <summary>
        ''' The setter only stores the value. Turning the switch off suppresses every
        ''' CollectionChanged raised afterwards, including the forwarded ItemChanged events.
        ''' </summary>
        Public Property RaiseCollectionChangedEvents As Boolean Implements IConcurrentBindingCollection.RaiseCollectionChangedEvents
            Get
                Return m_RaiseCollectionChangedEvents
            End Get
            Set(ByVal value As Boolean)
                If m_RaiseCollectionChangedEvents <> value Then
                    m_RaiseCollectionChangedEvents = value
                End If
            End Set
        End Property

        Public Property RaiseCollectionChangingEvents As Boolean Implements IConcurrentBindingCollection.RaiseCollectionChangingEvents
            Get
                Return m_RaiseCollectionChangingEvents
            End Get
            Set(ByVal value As Boolean)
                If m_RaiseCollectionChangingEvents <> value Then
                    m_RaiseCollectionChangingEvents = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Always True, whatever the four switches are set to.
        ''' </summary>
        Public ReadOnly Property SupportsChangeNotification As Boolean Implements IConcurrentBindingCollection.SupportsChangeNotification
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' There is no public setter for the item switches, so only derived classes can read them,
        ''' and only through these properties or the fields.
        ''' </summary>
        Protected ReadOnly Property RaisesItemChangedEvents As Boolean
            Get
                Return m_RaiseItemChangedEvents
            End Get
        End Property

        Protected ReadOnly Property RaisesItemChangingEvents As Boolean
            Get
                Return m_RaiseItemChangingEvents
            End Get
        End Property
#End Region ' IConcurrentBindingCollection Properties

#End Region 'Public Properties

#Region "Delegates And Events"

#Region " IConcurrentBindingCollection Events "

        Public Event CollectionChanged As ISACollectionChanged.CollectionChangedEventHandler _
            Implements IConcurrentBindingCollection.CollectionChanged

        Public Event CollectionChanging As IBindingEvents.CollectionChangingEventHandler _
            Implements IConcurrentBindingCollection.CollectionChanging

#End Region ' IConcurrentBindingCollection Events

#End Region 'Delegates And Events

#Region "Event Invokers"

        ''' <summary>
        ''' Every CollectionChanged, including the forwarded item changes, passes through one of
        ''' these two overloads, and each of them checks the switch again.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanged(ByVal e As ISACollectionChangedEventArgs)
            If m_RaiseCollectionChangedEvents Then
                RaiseEvent CollectionChanged(Me, e)
            End If
        End Sub

        ''' <summary>
        ''' Builds the event arguments only when the event will actually be raised, so nothing is
        ''' allocated while the switch is off.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanged(ByVal type As System.ComponentModel.ListChangedType,
                                                      ByVal item As T,
                                                      ByVal originatingData As Object)
            If m_RaiseCollectionChangedEvents Then
                RaiseEvent CollectionChanged(Me, New SACollectionChangedEventArgs(type, item, originatingData))
            End If
        End Sub

        ''' <summary>
        ''' When the switch is off, no handler runs, so e.Cancelled keeps whatever value its
        ''' constructor gave it. Callers then proceed as if nothing had cancelled.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanging(ByVal e As ISACollectionChangingEventArgs)
            If m_RaiseCollectionChangingEvents Then
                RaiseEvent CollectionChanging(Me, e)
            End If
        End Sub

#End Region 'Event Invokers

#Region "Constructors / Finalizer / Initializer"

        ''' <summary>
        ''' All state comes from the field initializers, so this constructor only chains to Object.
        ''' </summary>
        Sub New()

            Call MyBase.New()

        End Sub 'New

#End Region 'Constructors / Finalizer / Initializer

#Region "Methods"
#Region " ConcurrentBindingQueue Methods"
#Region " Binding "

#Region " Private Methods "

        ''' <summary>
        ''' Items that do not implement INotifyPropertyChanging are ignored silently. Hooking the
        ''' same item twice attaches the handler twice, and it then fires twice per change.
        ''' </summary>
        Protected Overridable Sub HookPropertyChanging(ByVal item As T)

            Dim inpcItem As ComponentModel.INotifyPropertyChanging = TryCast(item, ComponentModel.INotifyPropertyChanging)
            If inpcItem IsNot Nothing Then
                If m_PropertyChangingEvent Is Nothing Then
                    m_PropertyChangingEvent = New ComponentModel.PropertyChangingEventHandler(AddressOf Child_PropertyChanging)
                End If
                AddHandler inpcItem.PropertyChanging, m_PropertyChangingEvent
            End If
        End Sub

        ''' <summary>
        ''' Mirrors HookPropertyChanging for the PropertyChanged notification, using the shared
        ''' m_PropertyChangedEvent delegate.
        ''' </summary>
        Protected Overridable Sub HookPropertyChanged(ByVal item As T)
            Dim inpc As ComponentModel.INotifyPropertyChanged = TryCast(item, ComponentModel.INotifyPropertyChanged)
            If inpc IsNot Nothing Then
                If m_PropertyChangedEvent Is Nothing Then
                    m_PropertyChangedEvent = New ComponentModel.PropertyChangedEventHandler(AddressOf Child_PropertyChanged)
                End If
                AddHandler inpc.PropertyChanged, m_PropertyChangedEvent
            End If
        End Sub

        ''' <summary>
        ''' Does nothing if no item was ever hooked, because the shared delegate only exists after
        ''' the first hook.
        ''' </summary>
        Protected Overridable Sub UnhookPropertyChanging(ByVal item As T)

            Dim inpcItem As ComponentModel.INotifyPropertyChanging = TryCast(item, ComponentModel.INotifyPropertyChanging)
            If inpcItem IsNot Nothing Then
                If m_PropertyChangingEvent IsNot Nothing Then
                    RemoveHandler inpcItem.PropertyChanging, m_PropertyChangingEvent
                End If
            End If
        End Sub

        Protected Overridable Sub UnhookPropertyChanged(ByVal item As T)
            Dim inpc As ComponentModel.INotifyPropertyChanged = TryCast(item, ComponentModel.INotifyPropertyChanged)
            If inpc IsNot Nothing Then
                If m_PropertyChangedEvent IsNot Nothing Then
                    RemoveHandler inpc.PropertyChanged, m_PropertyChangedEvent
                End If
            End If
        End Sub

        ''' <summary>
        ''' Translates a single item's pending property change into a cancellable ItemChanging
        ''' collection event, and hands a cancellation from any collection listener back to the
        ''' item.
        ''' </summary>
        Protected Sub Child_PropertyChanging(ByVal sender As Object,
                                             ByVal e As IPropertyChangingEventArgs)

            ' Notifications are dropped when the switch is off, when sender or e is Nothing, or
            ' when IsNullOrEmpty reports the property name as null or empty.
            If Not (m_RaiseItemChangingEvents AndAlso sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not e.PropertyName.IsNullOrEmpty) Then
                Return
            End If

            Dim sct As T
            Try
                ' A sender that is not a T makes the cast throw. It is rethrown as a general
                ' Exception naming T, with the original cast exception kept as the inner
                ' exception.
                sct = DirectCast(sender, T)
            Catch ex As Exception
                Throw New Exception(String.Concat("sender is unable to be cast to type ", GetType(T).FullName), ex)
            End Try
            'This is a normal item changing action

            If sct Is Nothing Then
                Return
            End If

            ' The descriptors are read from the declared type T, not from the runtime type of the
            ' sender.
            If m_ItemTypeProperties Is Nothing Then
                m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
            End If

            Dim pd As PropertyDescriptor =
                m_ItemTypeProperties.Find(e.PropertyName, True)
            If pd Is Nothing Then
                ' A property name with no matching descriptor still produces an event, carried by
                ' a FakePropertyDescriptor built from the name.
                pd = New FakePropertyDescriptor(e.PropertyName)
            End If
            Dim args As New SACollectionChangingEventArgs(ComponentModel.ListChangingType.ItemChanging, sct, pd, e.ProposedValue)
            OnCollectionChanging(args)
            ' A cancel from any CollectionChanging handler becomes e.Cancel() on the item's own
            ' event arguments.
            If args.Cancelled Then
                e.Cancel()
            End If
        End Sub

        ''' <summary>
        ''' Re-raises a completed property change of an item as an ItemChanged collection event.
        ''' Unlike the changing path, it carries neither a descriptor nor a proposed value.
        ''' </summary>
        Protected Sub Child_PropertyChanged(ByVal sender As Object,
                                            ByVal e As IPropertyChangedEventArgs)

            ' The same filter as the changing handler. The event reaches listeners only if
            ' m_RaiseCollectionChangedEvents is also True, because OnCollectionChanged checks it
            ' again.
            If Not (m_RaiseItemChangedEvents AndAlso sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not e.PropertyName.IsNullOrEmpty) Then
                Return
            End If

            Dim sct As T
            Try
                sct = DirectCast(sender, T)
            Catch ex As Exception
                Throw New Exception(String.Concat("sender is unable to be cast to type ", GetType(T).FullName), ex)
            End Try
            'This is a normal item changed action.
            If sct Is Nothing Then
                Return
            End If

            If m_ItemTypeProperties Is Nothing Then
                m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
            End If

            ' originatingData is Nothing here, because the change came from the item rather than
            ' from a call on this collection.
            Dim args As New SACollectionChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, sct, Nothing)
            OnCollectionChanged(args)

        End Sub

#End Region 'Private Methods

#End Region 'Binding

#Region " Enqueue "

        ''' <summary>
        ''' Returns False without raising any event when item is neither a T nor a Nothing that T
        ''' accepts. Compatible items take the same path as TryEnqueue.
        ''' </summary>
        Public Function TryAdd(item As Object,
                               Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentBindingCollection.TryAdd
            If IsCompatibleObject(item) Then
                Return _TryEnqueue(DirectCast(item, T), originatingData)
            End If
            Return False
        End Function

        Public Function TryEnqueue(item As T,
                                   Optional ByVal originatingData As Object = Nothing) As Boolean
            Return _TryEnqueue(item, originatingData)
        End Function

        ''' <summary>
        ''' The sequence is: ItemAddition changing event, then Enqueue, then ItemAdded changed
        ''' event, then hooking. A cancelled addition returns False, with no changed event and no
        ''' hooking.
        ''' </summary>
        Protected Overridable Function _TryEnqueue(item As T,
                                                  Optional ByVal originatingData As Object = Nothing) As Boolean

            Dim e As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.ItemAddition, item)
            ' Raised before the item is in the queue, so handlers that enumerate the collection do
            ' not see it yet.
            OnCollectionChanging(e)

            Dim result As Boolean
            If Not e.Cancelled Then
                Try
                    ' The item is stored by itself, so duplicates are allowed and each copy is
                    ' enqueued separately.
                    m_ConcurrentQueue.Enqueue(item)
                    result = True
                Catch ex As Exception
                    result = False
                End Try
                ' The item is already in the queue when ItemAdded is raised, so a handler that
                ' enumerates the collection sees it.
                If m_RaiseCollectionChangedEvents Then
                    OnCollectionChanged(System.ComponentModel.ListChangedType.ItemAdded, item, originatingData)
                End If
                ' Hooking follows the switches as they are at this moment. An item added while a
                ' switch is off is never hooked for that kind, even after the switch is turned on.
                If m_RaiseItemChangedEvents Then
                    HookPropertyChanged(item)
                End If
                If m_RaiseItemChangingEvents Then
                    HookPropertyChanging(item)
                End If
            End If
            ' True only when the addition was not cancelled and Enqueue completed without
            ' throwing.
            Return result
        End Function

#Region "Add / Enqueue"
        'new item to the collection
        Public Sub Add(ByVal item As Object) Implements IConcurrentBindingCollection.Add
            TryAdd(item)
        End Sub

        'new item to the collection
        Public Sub Enqueue(ByVal item As T)
            TryEnqueue(item)
        End Sub
#End Region 'Add / Enqueue

#End Region 'Enqueue

#Region "Get / Peek"

        ''' <summary>
        ''' Tests membership by equality over a snapshot of the queue. On success, value receives
        ''' the converted key rather than the stored element, and on failure value is left
        ''' untouched.
        ''' </summary>
        Public Overridable Function TryGetItem(ByVal key As Object,
                                               ByRef value As T) As Boolean Implements IConcurrentCollection(Of T).TryGetItem
            Dim converted As T
            Dim result As Boolean = False
            If IsCompatibleObject(key) Then
                converted = DirectCast(key, T)
                ' Contains uses the default equality comparer for T. For example, an Integer queue
                ' holding 3, 5 and 5 gives True for key 5 and False for key 4.
                If m_ConcurrentQueue.Contains(converted) Then
                    value = converted
                    result = True
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' The boxed form of TryGetItem. value is assigned only on success, so callers must not
        ''' read it after a False result.
        ''' </summary>
        Public Overridable Function _TryGetItem(ByVal key As Object,
                                               ByRef value As Object) As Boolean
            Dim result As Boolean = False
            If IsCompatibleObject(key) Then
                Dim converted As T = Nothing
                result = TryGetItem(key, converted)
                If result Then value = converted
            End If
            Return result
        End Function
#End Region 'Get / Peek

#Region "Remove / Dequeue"

        ''' <summary>
        ''' Forwards to TryDequeue after the same compatibility check as TryAdd, so an incompatible
        ''' item returns False and raises no event.
        ''' </summary>
        Public Function TryRemove(item As Object,
                                  Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentBindingCollection.TryRemove
            Dim result As Boolean = False
            If IsCompatibleObject(item) Then
                result = TryDequeue(DirectCast(item, T), originatingData)
            End If
            Return result
        End Function

        Public Function TryDequeue(item As T,
                                   Optional ByVal originatingData As Object = Nothing) As Boolean
            Return _TryDequeue(item, originatingData)
        End Function

        ''' <summary>
        ''' The changing event is raised before the head is checked. Listeners can therefore see an
        ''' ItemDeletion that then fails because the item is not at the head, and no ItemDeleted
        ''' follows it.
        ''' </summary>
        Protected Overridable Function _TryDequeue(item As T,
                                                   Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim result As Boolean = False

            Dim e As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.ItemDeletion, item)
            ' If a listener cancels, nothing is peeked or removed, and the method returns False.
            OnCollectionChanging(e)
            If Not e.Cancelled Then

                ' A queue gives up only its head, so the item is removed only when it is the head;
                ' the unhook calls and the ItemDeleted event below then refer to it. False when the
                ' queue is empty or the item is not at its head.
                Dim head As T
                result = m_ConcurrentQueue.TryPeek(head) AndAlso Object.Equals(head, item) AndAlso m_ConcurrentQueue.TryDequeue(item)
                If result Then
                    If m_RaiseItemChangedEvents Then
                        UnhookPropertyChanged(item)
                    End If
                    If m_RaiseItemChangingEvents Then
                        UnhookPropertyChanging(item)
                    End If
                    If m_RaiseCollectionChangedEvents Then
                        OnCollectionChanged(System.ComponentModel.ListChangedType.ItemDeleted, item, originatingData)
                    End If
                End If

            End If
            Return result
        End Function

        ''' <summary>
        ''' Raises a single Reset changing event, unhooks every item found in a snapshot, drains the
        ''' queue and raises a single Reset changed event. No per-item ItemDeleted events are
        ''' raised.
        ''' </summary>
        Public Overridable Sub Clear()

            ' The second argument passes -1 where the other calls pass an item, because a reset
            ' concerns no single element.
            Dim e As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.Reset, -1)
            OnCollectionChanging(e)

            If Not e.Cancelled Then

                Dim item As T

                ' Each For Each walks its own snapshot of the queue. The loops unhook only kinds
                ' whose switch is on now, whatever the switch was when each item was hooked.
                If m_RaiseItemChangedEvents Then
                    For Each item In Me
                        UnhookPropertyChanged(item)
                    Next
                End If

                If m_RaiseItemChangingEvents Then
                    For Each item In Me
                        UnhookPropertyChanging(item)
                    Next
                End If

                ' Dequeues one item at a time until the queue reports empty. Items enqueued by
                ' other threads during the drain are removed as well.
                Do Until m_ConcurrentQueue.IsEmpty
                    m_ConcurrentQueue.TryDequeue(item)
                Loop
                ' This Reset event passes Nothing for both the item and the originating data.
                If m_RaiseCollectionChangedEvents Then
                    OnCollectionChanged(System.ComponentModel.ListChangedType.Reset, Nothing, Nothing)
                End If

            End If
        End Sub

#End Region 'Remove / Dequeue

#Region "Find / GetItem"

#Region " Find First "
        ''' <summary>
        ''' Copies the typed result of FindItems into a List(Of Object), keeping its order, for the
        ''' untyped interface.
        ''' </summary>
        Public Overridable Function _FindItems(propertyValue As Object,
                                               Optional propertyName As String = "",
                                               Optional maxCount As Integer = -1) As IList(Of Object) Implements IConcurrentBindingCollection.FindItems
            Dim result As New List(Of Object)

            Dim items As IList(Of T) =
                FindItems(propertyValue, propertyName, maxCount)
            For Each item As T In items
                result.Add(item)
            Next
            Return result

        End Function
#End Region 'Find First

#Region "Find Next?"
        ''' <summary>
        ''' Returns matches in queue order. A blank propertyName, or a T with no public properties,
        ''' means propertyValue is treated as the item itself. Otherwise each item's named property
        ''' is compared with propertyValue.
        ''' </summary>
        Public Overridable Function FindItems(propertyValue As Object,
                                              Optional propertyName As String = "",
                                              Optional maxCount As Integer = -1) As IList(Of T) Implements IConcurrentBindingCollection(Of T).FindItems
            Dim result As New List(Of T)

            Dim tempResult As T = Nothing
            ' In this branch the result holds at most one element, the value TryGetItem produces,
            ' and maxCount is ignored. A Nothing propertyName also counts as blank, because VB
            ' compares Nothing equal to "".
            If propertyName = "" OrElse sm_PropertyCount = 0 Then
                If Me.TryGetItem(propertyValue, tempResult) Then
                    result.Add(tempResult)
                End If
                Return result
            End If

            Dim pi As PropertyInfo
            For Each item As T In Me

                ' The property is looked up on each item's runtime type with a case-sensitive
                ' name, so subclass properties can match. Items without that property are skipped.
                pi = item.GetType.GetProperty(propertyName)
                If pi IsNot Nothing AndAlso Object.Equals(pi.GetValue(item, Nothing), propertyValue) Then
                    result.Add(item)
                    ' The limit is checked only after an addition, so only positive values stop
                    ' the loop early. For example, maxCount 2 with five matches returns the first
                    ' two; 0 and -1 both return every match.
                    If maxCount > -1 AndAlso maxCount = result.Count Then
                        Exit For
                    End If
                End If

            Next

            Return result

        End Function
#End Region 'Find Next?

#Region " Find First "

        ''' <summary>
        ''' The untyped form of FindFirst. A value-type result is boxed.
        ''' </summary>
        Public Overridable Function _FindFirst(propertyValue As Object, Optional propertyName As String = "") As Object Implements IConcurrentBindingCollection.FindFirst
            Return FindFirst(propertyValue, propertyName)
        End Function

        ''' <summary>
        ''' Runs FindItems with maxCount 1 and returns that item, or the default of T when nothing
        ''' matches. A matching item equal to the default therefore cannot be told apart from no
        ''' match.
        ''' </summary>
        Public Overridable Function FindFirst(ByVal propertyValue As Object,
                                              Optional propertyName As String = "") As T Implements IConcurrentBindingCollection(Of T).FindFirst

            Dim items As IList(Of T)
            Dim defaultResult As T = Nothing
            Dim result As T = defaultResult
            items = FindItems(propertyValue, propertyName, 1)
            If items.Count > 0 Then
                ' First comes from LINQ, and the guard above makes sure it never sees an empty
                ' list.
                result = items.First
            End If
            Return result
        End Function 'GetItem

#End Region 'Find First

#End Region 'Find / GetItem

#Region "Copy / Clone / ToArray"

        ''' <summary>
        ''' The array is a point-in-time copy, in head-to-tail order.
        ''' </summary>
        Public Function ToArray() As T() Implements IConcurrentCollection(Of T).ToArray
            Return m_ConcurrentQueue.ToArray
        End Function

#End Region 'Copy / Clone / ToArray

#Region "Enumerator"

        ''' <summary>
        ''' The ConcurrentQueue enumerator walks a moment-in-time snapshot. Enqueues and dequeues
        ''' during a For Each over this collection therefore neither throw nor show up in the loop.
        ''' </summary>
        Public Function _GetEnumerator() As IEnumerator(Of T)
            Return Me.m_ConcurrentQueue.GetEnumerator
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _GetEnumerator()
        End Function

#End Region 'Enumerator

#Region " RemoveFirst "

        ''' <summary>
        ''' Takes the head directly from the queue. It raises no CollectionChanging or
        ''' CollectionChanged event, does not call the unhook methods, and returns the default of T
        ''' when the queue is empty.
        ''' </summary>
        Public Function RemoveFirst() As T Implements IConcurrentCollection(Of T).RemoveFirst
            Dim result As T
            m_ConcurrentQueue.TryDequeue(result)
            Return result
        End Function

#End Region 'RemoveFirst

#Region "ToList"
        ''' <summary>
        ''' Orders items by the named public property of T, grouping equal keys and keeping queue
        ''' order inside each group. With no usable property name, it sorts the items themselves
        ''' with the default comparer.
        ''' </summary>
        Public Overridable Function ToOrderedList(ByVal propertyName As String) As IList(Of T) Implements IConcurrentCollection(Of T).ToOrderedList
            Dim list As List(Of T) = Nothing
            If propertyName IsNot Nothing Then
                Dim pi As PropertyInfo = GetType(T).GetProperty(propertyName)
                If pi IsNot Nothing Then
                    list = New List(Of T)
                    ' The key is read through each item's runtime type, and a Nothing item gets
                    ' the key Nothing. For example, items with Priority 2, 1 and 2 become groups 1
                    ' and 2, giving [the Priority 1 item, the first 2, the second 2].
                    Dim lookup As ILookup(Of Object, T) =
                        Me.ToLookup(Of Object)(Function(item As T) As Object
                                                   Return If(item Is Nothing, Nothing, item.GetType().GetProperty(propertyName).GetValue(item, Nothing))
                                               End Function)

                    ' Groups are ordered by the default comparer for Object, so the keys must be
                    ' comparable with one another.
                    For Each grouping As IGrouping(Of Object, T) In lookup.OrderBy(Function(item) As Object
                                                                                       Return item.Key
                                                                                   End Function)
                        For Each item As T In grouping
                            list.Add(item)
                        Next
                    Next
                End If
            End If
            ' Reached when propertyName is Nothing or T has no public property with that name.
            If list Is Nothing Then
                list = Me.ToList
                ' Sorting uses the default comparer of T, so T must provide an ordering for this
                ' path to succeed.
                list.Sort()
            End If
            Return list
        End Function

        ''' <summary>
        ''' Returns the typed result directly when it already implements IList, as the List(Of T)
        ''' built above does. Otherwise it copies the items into a List(Of Object).
        ''' </summary>
        Public Function _ToOrderedList(ByVal propertyName As String) As IList Implements IConcurrentCollection.ToOrderedList
            Dim result As IList(Of T) = ToOrderedList(propertyName)

            Dim list As IList = TryCast(result, IList)
            If list Is Nothing Then
                list = New List(Of Object)
                For Each item As Object In result
                    list.Add(item)
                Next
            End If

            Return list
        End Function

#End Region 'ToList

#Region " IsCompatibleObject "

        ''' <summary>
        ''' Accepts any T. Nothing is accepted only when the default of T is itself Nothing, meaning
        ''' T is a reference type or a Nullable. For example, Nothing passes for String but fails
        ''' for Integer, whose default boxes to 0.
        ''' </summary>
        Protected Shared Function IsCompatibleObject(ByVal value As Object) As Boolean
            If Not TypeOf value Is T Then
                ' For a value of the wrong type that is not Nothing, this condition is always
                ' True, so the method returns False.
                If value IsNot Nothing OrElse CObj(CType(Nothing, T)) IsNot Nothing Then
                    Return False
                End If
            End If
            Return True
        End Function

#End Region 'IsCompatibleObject

#End Region ' ConcurrentBindingQueue Methods

#Region " IConcurrentCollection(Of T) Methods"

        ''' <summary>
        ''' These private members only satisfy the interfaces. They route to the public typed
        ''' methods, so events and hooking work the same whichever interface is used.
        ''' </summary>
        Private Function ConcurrentCollection_TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryAdd
            Return Me.TryEnqueue(item, originatingData)
        End Function

#Region "Add / Enqueue"
        Private Sub ConcurrentCollection_Add(ByVal item As T) Implements IConcurrentCollection(Of T).Add
            Me.Enqueue(item)
        End Sub
#End Region 'Add / Enqueue

#Region "Remove / Dequeue"


        Private Function ConcurrentCollection_TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryRemove
            Return Me.TryDequeue(item, originatingData)
        End Function


#Region "Clear"

        ''' <summary>
        ''' Both interfaces' Clear members call the overridable Clear, so an override also covers
        ''' calls made through either interface.
        ''' </summary>
        Private Sub ConcurrentCollection_Clear() Implements IConcurrentCollection(Of T).Clear
            Call Me.Clear()
        End Sub
#End Region 'Clear

#End Region 'Remove / Dequeue

#Region "Enumerator"

        Private Function System_Collections_Generic_IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return Me._GetEnumerator()
        End Function

#End Region 'Enumerator

#End Region ' IConcurrentCollection(Of T) Methods

#Region " IConcurrentCollection Methods"

        Private Function ConcurrentCollection_TryGetItem(ByVal key As Object,
                                                         ByRef value As Object) As Boolean Implements IConcurrentCollection.TryGetItem
            Return Me._TryGetItem(key, value)
        End Function

#Region " Remove First "

        ''' <summary>
        ''' Behaves like RemoveFirst: no events, no unhooking, and the default of T, boxed, when the
        ''' queue is empty.
        ''' </summary>
        Public Function _RemoveFirst() As Object Implements IConcurrentCollection.RemoveFirst
            Dim result As T
            m_ConcurrentQueue.TryDequeue(result)
            Return result
        End Function
#End Region 'Remove First

#Region "Clear"
        Private Sub ConcurrentBindingCollection_Clear() Implements IConcurrentCollection.Clear

            Call Me.Clear()

        End Sub 'Clear
#End Region 'Clear

#End Region ' IConcurrentCollection Methods

#End Region 'Methods

    End Class ' ConcurrentBindingQueue(Of T) 

#End Region 'ConcurrentBindingQueue(Of T)

End Namespace ' SeltaVo.Collections.Concurrent.Generic
