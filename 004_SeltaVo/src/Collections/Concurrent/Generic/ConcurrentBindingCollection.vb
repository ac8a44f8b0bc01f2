' Keeps a thread-safe set of T in a ConcurrentDictionary whose key and value are the same object,
' and wraps adds, removals and clears in binding-style notifications. Each add or remove first
' raises CollectionChanging, which a handler can veto. It then changes the dictionary, and raises
' CollectionChanged only when that change succeeded. Added items that implement the library's
' INotifyPropertyChanging or INotifyPropertyChanged get one shared handler of each kind, which
' turns an item's property change into an item-level collection event. Removal detaches those
' handlers. Non-generic interface members check arguments with IsCompatibleObject and then
' delegate to the typed members.
Imports System.Linq.Expressions
Imports SeltaVo.ComponentModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Concurrent

Namespace Collections.Concurrent.Generic
''' <summary>
''' Serializable carries the dictionary and the flags. The NonSerialized handler delegates and the
''' property cache are not carried, and the property cache is rebuilt lazily on first use.
''' HostProtection marks the type as exposing shared state.
''' </summary>
<Serializable()>
<System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, SharedState:=True)>
Public Class ConcurrentBindingCollection(Of T)
    Implements IConcurrentCollection,
            IConcurrentBindingCollection,
            Concurrent.Generic.IConcurrentCollection(Of T),
            Concurrent.Generic.IConcurrentBindingCollection(Of T)

    ''' <summary>
    ''' Each item is stored as both key and value, so membership and lookup use T's Equals and
    ''' GetHashCode.
    ''' </summary>
    Protected m_ConcurrentDictionary As New System.Collections.Concurrent.ConcurrentDictionary(Of T, T)
    ''' <summary>
    ''' The two item flags are read when an item is added or removed, not when its property changes.
    ''' They decide whether handlers are attached and whether forwarded changes raise events.
    ''' </summary>
    Protected m_RaiseItemChangedEvents As Boolean = True
    Protected m_RaiseItemChangingEvents As Boolean = True
    Protected m_RaiseCollectionChangedEvents As Boolean = True
    Protected m_RaiseCollectionChangingEvents As Boolean = True

    ''' <summary>
    ''' One delegate instance of each kind is shared by all items, so RemoveHandler gets the same
    ''' delegate that AddHandler attached.
    ''' </summary>
    <NonSerialized()>
    Protected m_PropertyChangedEvent As SeltaVo.ComponentModel.PropertyChangedEventHandler
    <NonSerialized()>
    Protected m_PropertyChangingEvent As SeltaVo.ComponentModel.PropertyChangingEventHandler
    <NonSerialized()>
    Protected m_ItemTypeProperties As PropertyDescriptorCollection


#Region "  Interface Implementations  "
    ''' <summary>
    ''' Counts the public properties of T once per closed generic type. When T has none, FindItems
    ''' ignores the property name and looks the value up as a member.
    ''' </summary>
    Private Shared sm_PropertyCount As Integer = GetType(T).GetProperties.Count
#Region "  ListChanged Event  "

    ''' <summary>
    ''' The setter only stores the flag. Both OnCollectionChanged overloads read it at raise time,
    ''' so turning it off stops later events without affecting handlers already attached.
    ''' </summary>
    Public Property RaiseCollectionChangedEvents() As Boolean Implements IConcurrentBindingCollection.RaiseCollectionChangedEvents
        Get
            Return m_RaiseCollectionChangedEvents
        End Get
        Set(ByVal value As Boolean)
            If m_RaiseCollectionChangedEvents <> value Then
                m_RaiseCollectionChangedEvents = value
            End If
        End Set
    End Property

    Public Property RaiseCollectionChangingEvents() As Boolean Implements IConcurrentBindingCollection.RaiseCollectionChangingEvents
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
    ''' No setter exists for the item flags, so they keep their initial True unless a derived class
    ''' assigns the fields directly.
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

    ''' <summary>
    ''' Always True, because every instance can raise the collection and item events.
    ''' </summary>
    Public ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingEvents.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Public Event CollectionChanged(ByVal sender As Object, ByVal e As ISACollectionChangedEventArgs) Implements ISACollectionChanged.CollectionChanged

    Public Event CollectionChanging(ByVal sender As Object, ByVal e As ISACollectionChangingEventArgs) Implements IBindingEvents.CollectionChanging

    ''' <summary>
    ''' Raises the event only while m_RaiseCollectionChangedEvents is set. The event runs
    ''' synchronously on the thread that made the change.
    ''' </summary>
    Protected Overridable Sub OnCollectionChanged(ByVal e As ISACollectionChangedEventArgs)
        If m_RaiseCollectionChangedEvents Then
            RaiseEvent CollectionChanged(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Builds the event args from the change type, the item and the caller-supplied
    ''' originatingData, which is passed through without being read.
    ''' </summary>
    Protected Overridable Sub OnCollectionChanged(ByVal type As System.ComponentModel.ListChangedType, ByVal item As T, ByVal originatingData As Object)
        If m_RaiseCollectionChangedEvents Then
            RaiseEvent CollectionChanged(Me, New SACollectionChangedEventArgs(type, item, originatingData))
        End If
    End Sub

    Protected Overridable Sub OnCollectionChanging(ByVal e As ISACollectionChangingEventArgs)
        If m_RaiseCollectionChangingEvents Then
            RaiseEvent CollectionChanging(Me, e)
        End If
    End Sub
#End Region

#End Region

    Public Sub New()
    End Sub


#Region "  Item Event Marshalling  "

    ''' <summary>
    ''' Items that do not implement the interface are skipped silently. The handler delegate is
    ''' created on first need and then reused.
    ''' </summary>
    Protected Overridable Sub HookPropertyChanging(ByVal item As T)
        ' Add event handler to anything that raises INotifyPropertyChanging
        Dim changing As SeltaVo.ComponentModel.INotifyPropertyChanging = TryCast(CObj(item), SeltaVo.ComponentModel.INotifyPropertyChanging)

        If changing IsNot Nothing Then
            If m_PropertyChangingEvent Is Nothing Then
                m_PropertyChangingEvent = New SeltaVo.ComponentModel.PropertyChangingEventHandler(AddressOf Child_PropertyChanging)
            End If
            AddHandler changing.PropertyChanging, m_PropertyChangingEvent
        End If
    End Sub

    Protected Overridable Sub HookPropertyChanged(ByVal item As T)
        ' Add event handler to anything that raises INotifyPropertyChanged
        Dim changed As SeltaVo.ComponentModel.INotifyPropertyChanged = TryCast(CObj(item), SeltaVo.ComponentModel.INotifyPropertyChanged)

        If changed IsNot Nothing Then
            If m_PropertyChangedEvent Is Nothing Then
                m_PropertyChangedEvent = New SeltaVo.ComponentModel.PropertyChangedEventHandler(AddressOf Child_PropertyChanged)
            End If
            AddHandler changed.PropertyChanged, m_PropertyChangedEvent
        End If
    End Sub

    ''' <summary>
    ''' When no delegate was ever created, nothing was attached, so there is nothing to remove.
    ''' </summary>
    Protected Overridable Sub UnhookPropertyChanging(ByVal item As T)
        Dim changing As SeltaVo.ComponentModel.INotifyPropertyChanging = TryCast(CObj(item), SeltaVo.ComponentModel.INotifyPropertyChanging)

        If changing IsNot Nothing AndAlso m_PropertyChangingEvent IsNot Nothing Then
            RemoveHandler changing.PropertyChanging, m_PropertyChangingEvent
        End If
    End Sub

    Protected Overridable Sub UnhookPropertyChanged(ByVal item As T)
        Dim changed As SeltaVo.ComponentModel.INotifyPropertyChanged = TryCast(CObj(item), SeltaVo.ComponentModel.INotifyPropertyChanged)

        If changed IsNot Nothing AndAlso m_PropertyChangedEvent IsNot Nothing Then
            RemoveHandler changed.PropertyChanged, m_PropertyChangedEvent
        End If
    End Sub

    ''' <summary>
    ''' Maps an item's PropertyChanging into a cancellable ItemChanging collection event. A null
    ''' sender, null args or an empty property name is ignored. A sender that cannot be cast to T
    ''' throws an exception that wraps the cast failure.
    ''' </summary>
    Protected Sub Child_PropertyChanging(ByVal sender As Object, ByVal e As IPropertyChangingEventArgs)
        If Not m_RaiseItemChangingEvents OrElse sender Is Nothing _
        OrElse e Is Nothing OrElse e.PropertyName.IsNullOrEmpty Then
            Return
        End If

        Dim item As T
        Try
            item = CType(sender, T)
        Catch ex As Exception
            Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
        End Try

        If item Is Nothing Then Return

        If m_ItemTypeProperties Is Nothing Then
            m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
        End If

        ' Find ignores case here, so a notification for "name" matches a descriptor named "Name".
        Dim prop As PropertyDescriptor = m_ItemTypeProperties.Find(e.PropertyName, True)
        ' Invent a property descriptor for the purposes of notification
        If prop Is Nothing Then
            prop = New FakePropertyDescriptor(e.PropertyName)
        End If
        ' The item's proposed value travels with the descriptor, so a collection listener can
        ' judge the change before it happens.
        Dim args As New SACollectionChangingEventArgs(ListChangingType.ItemChanging, item, prop, e.ProposedValue)
        OnCollectionChanging(args)
        ' A veto from any CollectionChanging handler is passed back through the item's own args,
        ' which lets the item cancel its property change.
        If args.Cancelled Then
            e.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Forwards an item's PropertyChanged as an ItemChanged collection event under the same null
    ''' and empty-name guards as the changing path. No property descriptor is attached.
    ''' </summary>
    Protected Sub Child_PropertyChanged(ByVal sender As Object, ByVal e As IPropertyChangedEventArgs)
        If Not m_RaiseItemChangedEvents OrElse sender Is Nothing OrElse e Is Nothing _
        OrElse e.PropertyName.IsNullOrEmpty Then Return

        Dim item As T
        Try
            item = CType(sender, T)
        Catch ex As Exception
            Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
        End Try

        If item Is Nothing Then Return

        If m_ItemTypeProperties Is Nothing Then
            m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
        End If

        ' Nothing is passed as originatingData, because the change comes from the item and not
        ' from a collection call.
        Dim args As New SACollectionChangedEventArgs(ListChangedType.ItemChanged, item, Nothing)
        OnCollectionChanged(args)
    End Sub

#End Region


#Region "  Item Add / Remove Methods  "

    ''' <summary>
    ''' A value that fails IsCompatibleObject returns False without raising any event.
    ''' </summary>
    Public Function TryAdd(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection.TryAdd
        If IsCompatibleObject(item) Then
            Return _TryAdd(CType(item, T), originatingData)
        End If
        Return False
    End Function

    Public Function TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryAdd
        Return _TryAdd(item, originatingData)
    End Function

    ''' <summary>
    ''' The order is: veto check, then hook, then insert, then notify. Hooking before the insert
    ''' means a property change made right after a successful insert is already forwarded.
    ''' </summary>
    Protected Overridable Function _TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
        ' A vetoed addition returns False and leaves the dictionary and the item's handlers
        ' untouched.
        Dim args As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.ItemAddition, item)
        OnCollectionChanging(args)
        If Not args.Cancelled Then
            ' Key and value are the same object, so the dictionary acts as a set whose uniqueness
            ' follows T's Equals and GetHashCode. A duplicate returns False after
            ' CollectionChanging has already fired, and no CollectionChanged follows.
            ' ConcurrentDictionary throws ArgumentNullException for a Nothing key.
            ' The hooks depend on the flags at add time, and removal unhooks only if the flags
            ' are set at removal time. Changing a flag while items are held leaves those items
            ' as they were.
            If Me.m_RaiseItemChangedEvents Then
                HookPropertyChanged(item)
            End If
            If Me.m_RaiseItemChangingEvents Then
                HookPropertyChanging(item)
            End If
            Dim result As Boolean = m_ConcurrentDictionary.TryAdd(item, item)
            If result Then
                If m_RaiseCollectionChangedEvents Then
                    ' CollectionChanged is raised after the hooks are attached, so a property
                    ' change that a CollectionChanged handler makes on the new item is forwarded.
                    OnCollectionChanged(ListChangedType.ItemAdded, item, originatingData)
                End If
            Else
                ' On a duplicate the handlers just attached are removed again. The stored equal
                ' item keeps its own handlers.
                If Me.m_RaiseItemChangedEvents Then
                    UnhookPropertyChanged(item)
                End If
                If Me.m_RaiseItemChangingEvents Then
                    UnhookPropertyChanging(item)
                End If
            End If
            Return result
        End If
        Return False
    End Function

    ''' <summary>
    ''' Add discards TryAdd's result, so a duplicate, a veto or an incompatible value is dropped
    ''' with no error.
    ''' </summary>
    Public Sub Add(ByVal item As Object) Implements IConcurrentCollection.Add
        TryAdd(item)
    End Sub

    Public Sub Add(ByVal item As T) Implements IConcurrentCollection(Of T).Add
        TryAdd(item)
    End Sub

    ''' <summary>
    ''' Sets value to the caller's key converted to T, not to the stored instance. When T overrides
    ''' Equals, the two can be equal yet different objects. value is left unchanged when the method
    ''' returns False.
    ''' </summary>
    Public Overridable Function TryGetItem(ByVal key As Object, ByRef value As T) As Boolean Implements IConcurrentCollection(Of T).TryGetItem
        TryGetItem = False
        If IsCompatibleObject(key) Then
            Dim key_ As T = CType(key, T)
            If m_ConcurrentDictionary.ContainsKey(key_) Then
                value = key_
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs the typed lookup and copies the found item into the Object reference only on success.
    ''' </summary>
    Public Overridable Function _TryGetItem(ByVal key As Object, ByRef value As Object) As Boolean Implements IConcurrentCollection.TryGetItem
        _TryGetItem = False
        If IsCompatibleObject(key) Then
            Dim value_ As T = Nothing
            Dim result As Boolean = TryGetItem(key, value_)
            If result Then
                value = value_
            End If
            Return result
        End If
    End Function

    ''' <summary>
    ''' An incompatible value returns False without raising CollectionChanging.
    ''' </summary>
    Public Function TryRemove(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection.TryRemove
        TryRemove = False
        If IsCompatibleObject(item) Then
            TryRemove = TryRemove(CType(item, T), originatingData)
        End If
    End Function

    Public Function TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryRemove
        Return _TryRemove(item, originatingData)
    End Function

    ''' <summary>
    ''' Fires CollectionChanging even when the item is absent. In that case it returns False, and no
    ''' CollectionChanged follows.
    ''' </summary>
    Protected Overridable Function _TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
        _TryRemove = False
        Dim value As T
        Dim args As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.ItemDeletion, item)
        OnCollectionChanging(args)
        If Not args.Cancelled Then
            ' Handlers are detached only after the dictionary confirms the removal. An item
            ' removed concurrently by another thread is therefore not unhooked twice.
            _TryRemove = m_ConcurrentDictionary.TryRemove(item, value)
            If _TryRemove Then
                If Me.m_RaiseItemChangedEvents Then
                    UnhookPropertyChanged(item)
                End If
                If Me.m_RaiseItemChangingEvents Then
                    UnhookPropertyChanging(item)
                End If
                If m_RaiseCollectionChangedEvents Then
                    OnCollectionChanged(ListChangedType.ItemDeleted, item, originatingData)
                End If
            End If
        End If
    End Function

#End Region

#Region "  Clone / Clear Methods  "

    ''' <summary>
    ''' Raises one cancellable Reset changing event and then one Reset changed event, with no
    ''' per-item ItemDeleted events.
    ''' </summary>
    Public Overridable Sub Clear() Implements IConcurrentCollection(Of T).Clear, IConcurrentCollection.Clear
        ' The args carry -1 as their second argument.
        Dim args As ISACollectionChangingEventArgs = New SACollectionChangingEventArgs(ListChangingType.Reset, -1)
        OnCollectionChanging(args)
        If Not args.Cancelled Then
            ' Each item is removed on its own and its handlers are detached, so an item added
            ' meanwhile stays both held and hooked.
            For Each key As T In m_ConcurrentDictionary.Keys
                Dim removed As T = Nothing
                If m_ConcurrentDictionary.TryRemove(key, removed) Then
                    If m_RaiseItemChangedEvents Then
                        UnhookPropertyChanged(removed)
                    End If
                    If m_RaiseItemChangingEvents Then
                        UnhookPropertyChanging(removed)
                    End If
                End If
            Next
            ' Reset is raised once the loop ends, even when another thread removed some of the
            ' keys first.
            If m_RaiseCollectionChangedEvents Then
                OnCollectionChanged(ListChangedType.Reset, Nothing, Nothing)
            End If
        End If
    End Sub

#End Region

#Region "  Find Methods  "

    ''' <summary>
    ''' Copies the typed results into a List(Of Object) for the non-generic interface.
    ''' </summary>
    Public Overridable Function _FindItems(ByVal propertyValue As Object, Optional ByVal propertyName As String = "", Optional ByVal maxCount As Integer = -1) As IList(Of Object) Implements IConcurrentBindingCollection.FindItems
        Dim result As New List(Of Object)
        Dim list As IList(Of T) = FindItems(propertyValue, propertyName, maxCount)
        Dim item As T
        For Each item In list
            result.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' With a property name, scans the set and returns items whose property equals propertyValue
    ''' under Object.Equals. A maxCount of -1 or 0 means no limit, because the count check runs only
    ''' after a match is added. For example, with maxCount 2 the scan stops after the second match.
    ''' </summary>
    Public Overridable Function FindItems(ByVal propertyValue As Object, Optional ByVal propertyName As String = "", Optional ByVal maxCount As Integer = -1) As IList(Of T) Implements IConcurrentBindingCollection(Of T).FindItems
        Dim result As IList(Of T) = New List(Of T)
        Dim ptype As PropertyInfo
        Dim obj_ As T = Nothing
        ' Without a property name, propertyValue is treated as the item itself. The result then
        ' holds at most one element, and maxCount is not used.
        If propertyName = "" OrElse sm_PropertyCount = 0 Then
            If Me.TryGetItem(propertyValue, obj_) Then
                result.Add(obj_)
            End If
        Else
            For Each obj_ In Me
                ' The property is looked up on each item's runtime type, so properties of a
                ' derived type also match. Items that lack the property are skipped.
                ptype = obj_.GetType.GetProperty(propertyName)
                If Not ptype Is Nothing AndAlso Object.Equals(ptype.GetValue(obj_, Nothing), propertyValue) Then
                    result.Add(obj_)
                    If maxCount > -1 AndAlso maxCount = result.Count Then
                        Exit For
                    End If
                End If
            Next
        End If
        Return result
    End Function

    Public Overridable Function _FindFirst(ByVal propertyValue As Object, Optional ByVal propertyName As String = "") As Object Implements IConcurrentBindingCollection.FindFirst
        Return FindFirst(propertyValue, propertyName)
    End Function

    ''' <summary>
    ''' Asks FindItems for at most one match and returns the default of T when there is none. An
    ''' empty result and a stored default value therefore look the same to the caller.
    ''' </summary>
    Public Overridable Function FindFirst(ByVal propertyValue As Object, Optional ByVal propertyName As String = "") As T Implements IConcurrentBindingCollection(Of T).FindFirst
        Dim result As T = Nothing
        Dim list As IList(Of T) = FindItems(propertyValue, propertyName, 1)
        If list.Count > 0 Then
            result = list.First
        End If
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Builds the array from a snapshot of the dictionary's values. Its order is whatever order the
    ''' dictionary holds.
    ''' </summary>
    Public Function ToArray() As T() Implements IConcurrentCollection(Of T).ToArray
        Return m_ConcurrentDictionary.Values.ToArray()
    End Function

#Region "  IEnumerable  "


    ''' <summary>
    ''' Adapts the dictionary's key/value enumerator so callers see plain T values. Because key and
    ''' value are the same object, using Value loses nothing.
    ''' </summary>
    Private Class ReducingEnumerator
        Implements IEnumerator(Of T)
        Private m_Enumerator As IEnumerator(Of KeyValuePair(Of T, T))

        Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
            Get
                Return m_Enumerator.Current.Value
            End Get
        End Property

        Private ReadOnly Property ICurrent As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Sub New(ByRef enumerator As IEnumerator(Of KeyValuePair(Of T, T)))
            m_Enumerator = enumerator
        End Sub

        ''' <summary>
        ''' Moves through the live ConcurrentDictionary enumerator. That enumerator tolerates
        ''' concurrent changes but is not a fixed snapshot.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return m_Enumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            m_Enumerator.Reset()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only the reference is cleared. The wrapped enumerator itself is not disposed.
            If Not Me.disposedValue Then
                If disposing Then
                    m_Enumerator = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Each call gets a new enumerator, so separate For Each loops do not interfere with each
    ''' other.
    ''' </summary>
    Public Function _GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Dim e As IEnumerator(Of KeyValuePair(Of T, T))
        e = m_ConcurrentDictionary.GetEnumerator
        Dim result As System.Collections.Generic.IEnumerator(Of T)
        result = New ReducingEnumerator(e)
        Return result
    End Function


    ''' <summary>
    ''' The non-generic form returns the same adapter.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _GetEnumerator()
    End Function

#End Region

    ''' <summary>
    ''' Removes whatever item the dictionary yields first, not the earliest-added item, and raises
    ''' the usual deletion events.
    ''' </summary>
    Public Function RemoveFirst() As T Implements IConcurrentCollection(Of T).RemoveFirst
        Dim result As T
        ' Keys.First throws InvalidOperationException when the collection is empty. A vetoed
        ' removal leaves the item in place and returns the default of T.
        Do
            result = m_ConcurrentDictionary.Keys.First
            ' If another thread removed this item first, ContainsKey is False and the loop retries
            ' with the next first key. A veto leaves the key present and ends the loop.
            If _TryRemove(result) Then
                Return result
            End If
        Loop While Not m_ConcurrentDictionary.ContainsKey(result)
        Return Nothing
    End Function

    Public Function _RemoveFirst() As Object Implements IConcurrentCollection.RemoveFirst
        Return RemoveFirst()
    End Function


#Region "  Sorting Methods  "

    ''' <summary>
    ''' Sorts by the named property when T declares it. Otherwise it sorts with List.Sort's default
    ''' comparer for T, which needs T to be comparable.
    ''' </summary>
    Public Overridable Function ToOrderedList(ByVal propertyName As String) As IList(Of T) Implements IConcurrentCollection(Of T).ToOrderedList

        Dim result As List(Of T) = Nothing
        If Not propertyName Is Nothing Then
            Dim propertyInf As PropertyInfo = GetType(T).GetProperty(propertyName)
            If Not propertyInf Is Nothing Then
                result = New List(Of T)
                ' Groups items by property value. Equal values stay together, so ages 30, 20 and
                ' 30 yield 20 first and then both 30s, in lookup order.
                Dim lookup As ILookup(Of Object, T) = Me.ToLookup(Function(item) item.GetType().GetProperty(propertyName).GetValue(item, Nothing),
                                                             Function(item) item)
                ' Keys are ordered by the default comparer for Object, so the property values must
                ' be mutually comparable.
                For Each grouping In (From item In lookup Order By item.Key)
                    For Each item As T In grouping
                        result.Add(item)
                    Next
                Next
            End If
        End If
        ' Covers a Nothing name or a name T does not declare.
        If result Is Nothing Then
            result = New List(Of T)(Me)
            result.Sort()
        End If

        Return result

    End Function


    ''' <summary>
    ''' Returns the typed result as a non-generic IList.
    ''' </summary>
    Public Shadows Function _ToOrderedList(ByVal propertyName As String) As System.Collections.IList Implements IConcurrentCollection.ToOrderedList
        Dim result As IList(Of T) = ToOrderedList(propertyName)
        ' List(Of T) implements the non-generic IList, so the cast succeeds for the base
        ' implementation. The copy into List(Of Object) is needed only when an override returns
        ' some other IList(Of T).
        Dim result_ As System.Collections.IList = TryCast(CObj(result), System.Collections.IList)
        If result_ Is Nothing Then
            result_ = New List(Of Object)
            For Each item In result
                result_.Add(item)
            Next
        End If
        Return result_
    End Function

#End Region


    ''' <summary>
    ''' Accepts any instance of T. Nothing is accepted only for reference types and Nullable types.
    ''' For example, with T = Integer, Nothing and the string "5" are both rejected. With T =
    ''' Integer?, Nothing is accepted.
    ''' </summary>
    Protected Shared Function IsCompatibleObject(ByVal value As Object) As Boolean
        ' Non-null values are fine.  Only accept nulls if T is a class or Nullable.
        Return ((TypeOf value Is T) OrElse (value Is Nothing AndAlso (Not GetType(T).IsValueType OrElse _
                                               (GetType(T).IsGenericType AndAlso GetType(T).GetGenericTypeDefinition Is GetType(Nullable(Of )))))
                )
    End Function

End Class
End Namespace
