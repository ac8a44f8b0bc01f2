' Wraps a generic Collection(Of T) so that data-binding clients get IBindingList notifications.
' Every insert, remove, replace, clear or reset first raises a cancellable ListChanging and then,
' once the change is made, raises ListChanged. Removals also raise RemovedItem. When T implements
' INotifyPropertyChanging or INotifyPropertyChanged, items are hooked on entry and unhooked on
' exit, so their property events come back as ItemChanging or ItemChanged list notifications.
' AddNew, CancelNew and EndNew share m_AddNewPos to track at most one uncommitted new item, and
' sorting, searching and indexing go to overridable Core members that are off or throw by default.
Imports SeltaVo.Extensions.StringExtensions

Namespace ComponentModel
<Serializable()> _
<System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, SharedState:=True)> _
Public Class NotifyingList(Of T)
    Inherits System.Collections.ObjectModel.Collection(Of T)
    Implements System.ComponentModel.IBindingList
    Implements System.ComponentModel.ICancelAddNew
    Implements System.ComponentModel.IRaiseItemChangedEvents
    Implements IRaiseItemChangingEvents
#Region " Field Declarations "
    ''' <summary>
    ''' Position of the item added by AddNew that is not yet committed, or -1 when there is none.
    ''' Every insert, remove and clear commits it through EndNew before doing anything else.
    ''' </summary>
    Private m_AddNewPos As Integer = -1
    ''' <summary>
    ''' When False, the matching event is dropped, not queued, so listeners that missed changes need
    ''' ResetBindings to catch up.
    ''' </summary>
    Private m_RaiseListChangedEvents As Boolean = True
    Private m_RaiseListChangingEvents As Boolean = True
    ''' <summary>
    ''' Cached position of the item that last raised PropertyChanged. Only Child_PropertyChanged
    ''' writes it, and both child handlers read it so that IndexOf can be skipped when that slot
    ''' still holds the sender.
    ''' </summary>
    Private m_LastChangeIndex As Integer = -1
    Private m_AllowNew As Boolean = True
    Private m_AllowEdit As Boolean = True
    Private m_AllowRemove As Boolean = True
    ''' <summary>
    ''' Set the first time the AllowNew setter runs. After that the getter stops falling back to
    ''' whether AddingNew has handlers.
    ''' </summary>
    Private m_UserSetAllowNew As Boolean
    ''' <summary>
    ''' Initialize sets this and the next flag from whether T implements the notification
    ''' interfaces, and they decide whether items get hooked at all.
    ''' </summary>
    Private m_RaiseItemChangedEvents As Boolean
    Private m_RaiseItemChangingEvents As Boolean
    ''' <summary>
    ''' Filled lazily from TypeDescriptor on the first child property event, then reused to map
    ''' property names to descriptors.
    ''' </summary>
    Private m_ItemTypeProperties As System.ComponentModel.PropertyDescriptorCollection
    Private m_AddingNewEvent As System.ComponentModel.AddingNewEventHandler

#End Region
#Region " Properties "

    Protected ReadOnly Property AddingNewHandled() As Boolean
        Get
            ' Delegate.Remove yields Nothing once the last handler is gone, so the null check
            ' covers the empty case.
            Return m_AddingNewEvent IsNot Nothing AndAlso m_AddingNewEvent.GetInvocationList().Length > 0
        End Get
    End Property

    Public Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
        Get
            Return m_AllowEdit
        End Get
        Set(ByVal value As Boolean)
            If m_AllowEdit = value Then Return
            m_AllowEdit = value
            ' A Reset with index -1 tells bound controls to re-read the list's capabilities.
            ' Setting the same value raises nothing.
            OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End Set
    End Property

    Public Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
        Get
            ' If AllowNew was never set and T has no usable default constructor, new items are
            ' allowed only while an AddingNew handler can supply them. For example, such a T with
            ' no handler gives False, and attaching a handler makes it True.
            Return If((Not m_UserSetAllowNew AndAlso Not m_AllowNew), Me.AddingNewHandled, m_AllowNew)
        End Get
        Set(ByVal value As Boolean)
            Dim OldValue As Boolean = m_AllowNew
            ' Marked even when the value is unchanged, so the handler-based fallback no longer
            ' applies from here on.
            m_UserSetAllowNew = True
            m_AllowNew = value
            If OldValue = value Then Return
            OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End Set
    End Property

    Public Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return m_AllowRemove
        End Get
        Set(ByVal value As Boolean)
            If m_AllowRemove = value Then Return
            m_AllowRemove = value
            OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End Set
    End Property

    ''' <summary>
    ''' The IBindingList properties below forward to these Core members. A subclass enables sorting
    ''' or searching by overriding the Core member, not the interface property.
    ''' </summary>
    Protected Overridable ReadOnly Property IsSortedCore() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Property ItemTypeHasDefaultConstructor() As Boolean
        Get
            ' Primitive types count as constructible. Any other type needs a public parameterless
            ' instance constructor.
            Dim instanceType As Type = GetType(T)

            'If this is a primitive type then it is assumes it is safe to create without a constructor.
            'Some primitive types do support default constructors but it not recomended to use them
            If instanceType.IsPrimitive = False AndAlso instanceType.GetConstructor(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.CreateInstance, Nothing, New System.Type() {}, Nothing) Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public Property RaiseListChangedEvents() As Boolean
        Get
            Return m_RaiseListChangedEvents
        End Get
        Set(ByVal value As Boolean)
            ' Only stores the flag. Turning events back on does not replay what was suppressed.
            If m_RaiseListChangedEvents = value Then Return
            m_RaiseListChangedEvents = value
        End Set
    End Property

    Public Property RaiseListChangingEvents() As Boolean
        Get
            Return m_RaiseListChangingEvents
        End Get
        Set(ByVal value As Boolean)
            If m_RaiseListChangingEvents = value Then Return
            m_RaiseListChangingEvents = value
        End Set
    End Property

    Protected Overridable ReadOnly Property SortDirectionCore() As System.ComponentModel.ListSortDirection
        Get
            Return System.ComponentModel.ListSortDirection.Ascending
        End Get
    End Property

    Protected Overridable ReadOnly Property SortPropertyCore() As System.ComponentModel.PropertyDescriptor
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property SupportsChangeNotificationCore() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overridable ReadOnly Property SupportsSearchingCore() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overridable ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            Return Me.IsSortedCore
        End Get
    End Property

    Protected ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
        Get
            Return Me.SortDirectionCore
        End Get
    End Property

    Protected ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
        Get
            Return Me.SortPropertyCore
        End Get
    End Property

    Protected ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification
        Get
            Return Me.SupportsChangeNotificationCore
        End Get
    End Property

    Protected ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching
        Get
            Return Me.SupportsSearchingCore
        End Get
    End Property

    Private ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting
        Get
            Return Me.SupportsSortingCore
        End Get
    End Property

    ''' <summary>
    ''' Reflects the flags computed in Initialize, not whether any item has actually been hooked.
    ''' </summary>
    Protected ReadOnly Property RaisesItemChangedEvents() As Boolean Implements System.ComponentModel.IRaiseItemChangedEvents.RaisesItemChangedEvents
        Get
            Return m_RaiseItemChangedEvents
        End Get
    End Property

    Protected ReadOnly Property RaisesItemChangingEvents() As Boolean Implements IRaiseItemChangingEvents.RaisesItemChangingEvents
        Get
            Return m_RaiseItemChangingEvents
        End Get
    End Property


#End Region
#Region "Events"


    Public Custom Event AddingNew As System.ComponentModel.AddingNewEventHandler
        AddHandler(ByVal value As System.ComponentModel.AddingNewEventHandler)
            ' AllowNew can depend on whether a handler exists, so it is compared before and after
            ' the change. Adding the first handler or removing the last can flip it and trigger a
            ' Reset.
            Dim allowNewWas As Boolean = Me.AllowNew
            m_AddingNewEvent = DirectCast(System.Delegate.Combine(m_AddingNewEvent, value), System.ComponentModel.AddingNewEventHandler)
            If allowNewWas <> Me.AllowNew Then
                OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
            End If
        End AddHandler
        RemoveHandler(ByVal value As System.ComponentModel.AddingNewEventHandler)
            Dim allowNewWas As Boolean = Me.AllowNew
            m_AddingNewEvent = DirectCast(System.Delegate.Remove(m_AddingNewEvent, value), System.ComponentModel.AddingNewEventHandler)
            If allowNewWas <> Me.AllowNew Then
                OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
            End If
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs)
            If m_AddingNewEvent IsNot Nothing Then
                m_AddingNewEvent.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event
    Public Event ListChanged As System.ComponentModel.ListChangedEventHandler Implements System.ComponentModel.IBindingList.ListChanged
    Public Event ListChanging As ListChangingEventHandler
    Public Event RemovedItem As EventHandler(Of RemovedItemEventArgs(Of T))

#End Region
#Region "Event triggers"

    ''' <summary>
    ''' Handlers may fill NewObject. The result is Nothing when no handler supplies an object.
    ''' </summary>
    Protected Function OnAddingNew() As Object
        Dim e As New System.ComponentModel.AddingNewEventArgs(Nothing)
        OnAddingNew(e)
        Return e.NewObject
    End Function

    Protected Overridable Sub OnAddingNew(e As System.ComponentModel.AddingNewEventArgs)
        RaiseEvent AddingNew(Me, e)
    End Sub

    ''' <summary>
    ''' Both overloads honour m_RaiseListChangedEvents, so no ListChanged reaches subscribers while
    ''' it is False.
    ''' </summary>
    Protected Overridable Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
        If m_RaiseListChangedEvents Then
            RaiseEvent ListChanged(Me, e)
        End If
    End Sub

    Protected Overridable Sub OnListChanged(type As System.ComponentModel.ListChangedType, index As Integer)
        If m_RaiseListChangedEvents Then
            RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(type, index))
        End If
    End Sub

    Protected Overridable Sub OnListChanging(e As IListChangingEventArgs)
        If m_RaiseListChangingEvents Then
            RaiseEvent ListChanging(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' RemovedItem is not gated by any flag, and it fires after ListChanged for the same removal.
    ''' </summary>
    Protected Overloads Sub OnRemovedItem(item As T)
        Me.OnRemovedItem(New RemovedItemEventArgs(Of T)(item))
    End Sub

    Protected Overloads Sub OnRemovedItem(e As RemovedItemEventArgs(Of T))
        RaiseEvent RemovedItem(Me, e)
    End Sub
#End Region


#Region "Constructors"

    Public Sub New()
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Collection(Of T) wraps the given list rather than copying it. Initialize then hooks the
    ''' items already in it.
    ''' </summary>
    Public Sub New(list As IList(Of T))
        MyBase.New(list)

        Me.Initialize()
    End Sub

#End Region

#Region "Initializers"

    Protected Overridable Sub Initialize()
        Dim itemType As Type = GetType(T)
        Dim inotifyChangingType As Type = GetType(INotifyPropertyChanging)
        Dim inotifyChangedType As Type = GetType(INotifyPropertyChanged)
        ' Used only when T raises both events. This lambda calls through Me, so subclass overrides
        ' run, whereas the AddressOf MyClass branches below bind to this class's own
        ' implementations.
        Dim hookSubChangingChanged As Action(Of T) = Sub(item As T)
                                                         Me.HookPropertyChanging(item)
                                                         Me.HookPropertyChanged(item)
                                                     End Sub
        Dim childHooker As Action(Of T)

        ' Seeds the AllowNew fallback. It stays in effect until the AllowNew setter is used.
        m_AllowNew = MyClass.ItemTypeHasDefaultConstructor
        m_RaiseItemChangingEvents = inotifyChangingType.IsAssignableFrom(itemType)
        m_RaiseItemChangedEvents = inotifyChangedType.IsAssignableFrom(itemType)

        If m_RaiseItemChangingEvents OrElse m_RaiseItemChangedEvents Then
            If m_RaiseItemChangingEvents And m_RaiseItemChangedEvents Then
                childHooker = hookSubChangingChanged
            ElseIf m_RaiseItemChangingEvents Then
                childHooker = AddressOf MyClass.HookPropertyChanging
            Else
                childHooker = AddressOf MyClass.HookPropertyChanged
            End If

            ' Hooks only the items present at construction. Later items are hooked by InsertItem
            ' and SetItem.
            For Each item As T In Me.Items
                childHooker.Invoke(item)
            Next
        End If
    End Sub

#End Region

    Public Function AddNew() As T
        ' Goes through the interface method so that m_AddNewPos gets recorded for the new item.
        Return DirectCast(DirectCast(Me, System.ComponentModel.IBindingList).AddNew(), T)
    End Function

    Protected Function IBindingList_AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim obj As Object = Me.AddNewCore()
        ' The add runs through InsertItem, so a ListChanging handler can cancel it. In that case
        ' IndexOf returns -1 and no item is left pending.
        Me.m_AddNewPos = If(obj IsNot Nothing, MyBase.IndexOf(DirectCast(obj, T)), -1)
        Return obj
    End Function

    ''' <summary>
    ''' Uses the object supplied by AddingNew, or else Activator.CreateInstance, which throws for a
    ''' type without a parameterless constructor. DirectCast throws if a handler supplies something
    ''' that is not a T.
    ''' </summary>
    Protected Overridable Function AddNewCore() As Object
        Dim newObject As Object = Me.OnAddingNew()
        Dim objectToAdd As Object
        If newObject Is Nothing Then
            objectToAdd = Activator.CreateInstance(GetType(T))
        Else
            objectToAdd = newObject
        End If
        ' MyBase.Add still routes through the overridden InsertItem, so ListChanging, hooking and
        ' ItemAdded all happen.
        MyBase.Add(DirectCast(objectToAdd, T))
        Return objectToAdd

    End Function

    ''' <summary>
    ''' Acts only when itemIndex is the pending position. RemoveItem lets this removal through even
    ''' when AllowRemove is False.
    ''' </summary>
    Public Overridable Sub CancelNew(itemIndex As Integer) Implements System.ComponentModel.ICancelAddNew.CancelNew
        If Me.m_AddNewPos >= 0 AndAlso Me.m_AddNewPos = itemIndex Then
            RemoveItem(Me.m_AddNewPos)
            Me.m_AddNewPos = -1
        End If
    End Sub

    ''' <summary>
    ''' Commits the pending item by forgetting its position. The item stays in the list.
    ''' </summary>
    Public Overridable Sub EndNew(itemIndex As Integer) Implements System.ComponentModel.ICancelAddNew.EndNew
        If Me.m_AddNewPos >= 0 AndAlso Me.m_AddNewPos = itemIndex Then
            Me.m_AddNewPos = -1
        End If
    End Sub

    Protected Sub Child_PropertyChanging(sender As Object, e As IPropertyChangingEventArgs)
        Dim isSane As Boolean = True
        ' Returns early when T was not found to implement INotifyPropertyChanging.
        If Not m_RaiseItemChangingEvents Then Return

        ' A Nothing sender or Nothing args, or a property name caught by IsNullOrEmpty, cannot be
        ' mapped to one row, so the whole list is reset instead.
        If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not IsNullOrEmpty(e.PropertyName) Then
            Dim typedSender As T
            Try
                typedSender = DirectCast(sender, T)
            Catch ex As Exception
                Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName,
                                    ex)
            End Try

            If typedSender IsNot Nothing Then
                ' If the cached slot still holds the sender, isSane becomes False and IndexOf is
                ' skipped. This handler reads the cache but does not update it.
                Dim i As Integer = m_LastChangeIndex
                If i >= 0 AndAlso i < Me.Count Then
                    Dim test As T = MyBase.Item(i)
                    If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(test, typedSender) Then
                        isSane = False
                    End If
                End If
                If isSane Then
                    i = MyBase.IndexOf(typedSender)
                End If
                ' A sender that is no longer in the list is detached so that it stops reporting,
                ' and listeners get a full reset.
                If i = -1 Then
                    MyClass.UnhookPropertyChanging(typedSender)
                    MyClass.ResetBindings()
                Else
                    If m_ItemTypeProperties Is Nothing Then m_ItemTypeProperties = System.ComponentModel.TypeDescriptor.GetProperties(GetType(T))
                    Dim propDesc As System.ComponentModel.PropertyDescriptor
                    ' Find is asked to ignore case. A name with no matching descriptor gets a
                    ' FakePropertyDescriptor, so listeners always receive a descriptor.
                    propDesc = m_ItemTypeProperties.Find(e.PropertyName, True)
                    If propDesc Is Nothing Then
                        propDesc = New FakePropertyDescriptor(e.PropertyName)
                    End If
                    Dim args As New ListChangingEventArgs(ListChangingType.ItemChanging, i, propDesc, e.ProposedValue)
                    MyClass.OnListChanging(args)
                    ' A cancelling list listener is passed back to the item through e.Cancel.
                    If args.Cancelled Then
                        e.Cancel()
                    End If
                End If
            Else
                MyClass.ResetBindings()
            End If
        Else
            MyClass.ResetBindings()
        End If
    End Sub

    Protected Sub Child_PropertyChanged(sender As Object, e As IPropertyChangedEventArgs)
        Dim isSane As Boolean = True
        If Not m_RaiseItemChangedEvents Then Return
        If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not IsNullOrEmpty(e.PropertyName) Then
            Dim typedSender As T
            Try
                typedSender = DirectCast(sender, T)
            Catch ex As Exception
                Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName,
                                    ex)
            End Try
            If typedSender IsNot Nothing Then
                Dim i As Integer = m_LastChangeIndex
                ' For example, when the item at index 3 raises its first change, the cache is -1,
                ' so IndexOf returns 3 and 3 is cached. Its next change finds Item(3) equal to the
                ' sender and reuses 3.
                If i >= 0 AndAlso i < Me.Count Then
                    Dim test As T = MyBase.Item(i)
                    If System.Collections.Generic.EqualityComparer(Of T).Default.Equals(test, typedSender) Then
                        isSane = False
                    End If
                End If
                If isSane Then
                    i = MyBase.IndexOf(typedSender)
                    m_LastChangeIndex = i
                End If
                If i = -1 Then
                    MyClass.UnhookPropertyChanged(typedSender)
                    MyClass.ResetBindings()
                Else
                    If m_ItemTypeProperties Is Nothing Then m_ItemTypeProperties = System.ComponentModel.TypeDescriptor.GetProperties(GetType(T))
                    Dim propDesc As System.ComponentModel.PropertyDescriptor
                    propDesc = m_ItemTypeProperties.Find(e.PropertyName, True)
                    If propDesc Is Nothing Then
                        propDesc = New FakePropertyDescriptor(e.PropertyName)
                    End If
                    ' Reports the changed row and its descriptor, so bound controls can refresh
                    ' just that cell.
                    Dim args As New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, i, propDesc)
                    MyClass.OnListChanged(args)
                End If
            Else
                MyClass.ResetBindings()
            End If
        Else
            MyClass.ResetBindings()
        End If
    End Sub

    ''' <summary>
    ''' A single delegate instance per event type, created on the first hook, so that RemoveHandler
    ''' detaches exactly the delegate that was added. The Unhook methods do nothing if it was never
    ''' created.
    ''' </summary>
    Private m_PropertyChangingEvent As PropertyChangingEventHandler

    Private m_PropertyChangedEvent As PropertyChangedEventHandler

    ''' <summary>
    ''' Commits any pending new item, then asks listeners whether the whole list may be reset.
    ''' Cancelling leaves the items and their hooks untouched.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        Dim e As New ListChangingEventArgs(ListChangingType.Reset, -1)
        EndNew(Me.m_AddNewPos)
        Me.OnListChanging(e)
        If e.Cancelled Then Return

        Dim i As T

        If m_RaiseItemChangingEvents Then
            For Each i In Me.Items
                UnhookPropertyChanging(i)
            Next
        End If

        If m_RaiseItemChangedEvents Then
            For Each i In Me.Items
                UnhookPropertyChanged(i)
            Next
        End If

        ' Items are unhooked before the base clear, while they can still be enumerated. No
        ' RemovedItem is raised for cleared items.
        MyBase.ClearItems()
        OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
    End Sub

    Protected Overridable Sub HookPropertyChanging(item As T)
        Dim t As INotifyPropertyChanging = TryCast(item, INotifyPropertyChanging)
        If t IsNot Nothing Then
            If m_PropertyChangingEvent Is Nothing Then m_PropertyChangingEvent = AddressOf Child_PropertyChanging
            AddHandler t.PropertyChanging, m_PropertyChangingEvent
        End If
    End Sub

    Protected Overridable Sub HookPropertyChanged(item As T)
        Dim t As INotifyPropertyChanged = TryCast(item, INotifyPropertyChanged)
        If t IsNot Nothing Then
            If m_PropertyChangedEvent Is Nothing Then m_PropertyChangedEvent = AddressOf Child_PropertyChanged
            AddHandler t.PropertyChanged, m_PropertyChangedEvent
        End If
    End Sub

    Protected Overridable Sub UnhookPropertyChanging(item As T)
        Dim t As INotifyPropertyChanging = TryCast(item, INotifyPropertyChanging)
        If t IsNot Nothing AndAlso m_PropertyChangingEvent IsNot Nothing Then
            RemoveHandler t.PropertyChanging, m_PropertyChangingEvent
        End If
    End Sub

    Protected Overridable Sub UnhookPropertyChanged(item As T)
        Dim t As INotifyPropertyChanged = TryCast(item, INotifyPropertyChanged)
        If t IsNot Nothing AndAlso m_PropertyChangedEvent IsNot Nothing Then
            RemoveHandler t.PropertyChanged, m_PropertyChangedEvent
        End If
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        Me.InsertItem(index, item, Nothing)
    End Sub
    ''' <summary>
    ''' Order: commit the pending new item, raise a cancellable ListChanging, insert, hook, run
    ''' duringInsert, then raise ItemAdded. A cancel returns silently without an exception.
    ''' </summary>
    Protected Overloads Sub InsertItem(index As Integer, item As T, duringInsert As Func(Of T, Boolean))
        Dim cancel As Boolean
        Dim lc As New ListChangingEventArgs(ListChangingType.ItemAddition, index)
        cancel = False
        EndNew(Me.m_AddNewPos)

        OnListChanging(lc)
        cancel = cancel OrElse lc.Cancelled
        If cancel Then Return

        MyBase.InsertItem(index, item)
        If m_RaiseItemChangingEvents Then
            HookPropertyChanging(item)
        End If
        If m_RaiseItemChangedEvents Then
            HookPropertyChanged(item)
        End If
        ' Runs after the item is in the list and hooked, but before ListChanged. Its Boolean
        ' result is ignored.
        If duringInsert IsNot Nothing Then
            duringInsert.Invoke(item)
        End If
        OnListChanged(System.ComponentModel.ListChangedType.ItemAdded, index)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Me.RemoveItem(index, Nothing)
    End Sub
    Protected Overloads Sub RemoveItem(index As Integer, duringRemove As Func(Of T, Boolean))
        ' With AllowRemove False, only the pending AddNew item may be removed. Any other index
        ' throws NotSupportedException.
        If Not m_AllowRemove Then
            If Me.m_AddNewPos < 0 OrElse Me.m_AddNewPos <> index Then
                Throw New System.NotSupportedException()
            End If
        End If
        Dim e As New ListChangingEventArgs(ListChangingType.ItemDeletion, index)
        EndNew(Me.m_AddNewPos)
        Me.OnListChanging(e)
        If e.Cancelled Then Return
        ' Repeated after the ListChanging handlers have run, so m_AddNewPos is always -1 by the
        ' time the removal proceeds.
        EndNew(Me.m_AddNewPos)
        If m_RaiseItemChangingEvents Then
            UnhookPropertyChanging(MyBase.Item(index))
        End If
        If m_RaiseItemChangedEvents Then
            UnhookPropertyChanged(MyBase.Item(index))
        End If
        If duringRemove IsNot Nothing Then
            duringRemove.Invoke(MyBase.Item(index))
        End If
        ' Captured before the base removal so that RemovedItem can still hand the removed item to
        ' subscribers.
        Dim removedItem As T = MyBase.Item(index)
        MyBase.RemoveItem(index)

        OnListChanged(System.ComponentModel.ListChangedType.ItemDeleted, index)
        OnRemovedItem(removedItem)
    End Sub

    ''' <summary>
    ''' A cancellable full reset. Child handlers also fall back to it when a change cannot be tied
    ''' to a row.
    ''' </summary>
    Public Sub ResetBindings()
        Dim e As New ListChangingEventArgs(ListChangingType.Reset, -1)
        Me.OnListChanging(e)
        If e.Cancelled Then Return
        OnListChanged(System.ComponentModel.ListChangedType.Reset, -1)
    End Sub


    ''' <summary>
    ''' The ListChanging args carry no descriptor or proposed value, only the position.
    ''' </summary>
    Public Sub ResetItem(position As Integer)
        Dim e As New ListChangingEventArgs(ListChangingType.ItemChanging, position)
        Me.OnListChanging(e)
        If e.Cancelled Then Return
        OnListChanged(System.ComponentModel.ListChangedType.ItemChanged, position)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
        ' The incoming item is passed as the proposed value so listeners can inspect it before the
        ' replacement.
        Dim e As New ListChangingEventArgs(ListChangingType.ItemChanging, index, Nothing, item)
        Me.OnListChanging(e)
        If e.Cancelled Then Return
        ' Detaches the outgoing item before it leaves the slot, then hooks the incoming one, so
        ' only the current occupant reports changes.
        If m_RaiseItemChangedEvents Then
            UnhookPropertyChanged(MyBase.Item(index))
        End If
        If m_RaiseItemChangingEvents Then
            UnhookPropertyChanging(MyBase.Item(index))
        End If
        MyBase.SetItem(index, item)
        If m_RaiseItemChangingEvents Then
            HookPropertyChanging(item)
        End If
        If m_RaiseItemChangedEvents Then
            HookPropertyChanged(item)
        End If
        OnListChanged(System.ComponentModel.ListChangedType.ItemChanged, index)
    End Sub


    ''' <summary>
    ''' Indexing is accepted but does nothing, and the same holds for RemoveIndex below.
    ''' </summary>
    Protected Sub AddIndex(prop As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub


    ''' <summary>
    ''' The search, remove-sort and apply-sort entry points all forward to Core members, which throw
    ''' NotSupportedException unless a subclass overrides them.
    ''' </summary>
    Protected Function Find(prop As System.ComponentModel.PropertyDescriptor, key As Object) As Integer Implements System.ComponentModel.IBindingList.Find
        Return Me.FindCore(prop, key)
    End Function


    Protected Overridable Function FindCore(prop As System.ComponentModel.PropertyDescriptor, key As Object) As Integer
        Throw New System.NotSupportedException()
    End Function


    Protected Sub RemoveIndex(prop As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

    End Sub

    Protected Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort
        Me.RemoveSortCore()
    End Sub


    Protected Overridable Sub RemoveSortCore()
        Throw New System.NotSupportedException()
    End Sub


    Protected Sub ApplySort(prop As System.ComponentModel.PropertyDescriptor, direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort
        Me.ApplySortCore(prop, direction)
    End Sub

    Protected Overridable Sub ApplySortCore(prop As System.ComponentModel.PropertyDescriptor, direction As System.ComponentModel.ListSortDirection)
        Throw New System.NotSupportedException()
    End Sub
End Class
End Namespace
