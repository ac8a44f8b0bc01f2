Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Linq

Imports System.Reflection

Imports SeltaVo.Serialization
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections.Concurrent

Namespace Collections.Concurrent.Generic


    ''' <summary>
    ''' Represents a thread-safe collection that raises notifications when the collection or its items change.
    ''' </summary>
    <Serializable()> _
    <System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, SharedState:=True)> _
    Public Class ConcurrentBlockingBindingCollection(Of T)

        Inherits BlockingCollection(Of T)
        Implements IConcurrentCollection, IConcurrentBindingCollection, IConcurrentCollection(Of T), IConcurrentBindingCollection(Of T)

        ''' <summary>
        ''' The item flags also decide whether items get property handlers attached when they are
        ''' added.
        ''' </summary>
        Protected m_RaiseItemChangedEvents As Boolean = True
        Protected m_RaiseItemChangingEvents As Boolean = True

        Protected m_RaiseCollectionChangedEvents As Boolean = True
        Protected m_RaiseCollectionChangingEvents As Boolean = True

        ''' <summary>
        ''' These handlers and the property cache are not serialized. After deserialization they are
        ''' Nothing and get rebuilt on the next hook or notification.
        ''' </summary>
        <NonSerialized()> _
        Protected m_PropertyChangedEvent As SeltaVo.ComponentModel.PropertyChangedEventHandler
        <NonSerialized()> _
        Protected m_PropertyChangingEvent As SeltaVo.ComponentModel.PropertyChangingEventHandler

        'This is used to store a cache of all the PropertyDescriptors in the T, used to raise ItemChanged events
        <NonSerialized()> _
        Protected m_ItemTypeProperties As System.ComponentModel.PropertyDescriptorCollection

        ''' <summary>
        ''' Shared per closed generic type, so every collection of the same T reads one value.
        ''' </summary>
        Private Shared sm_PropertyCount As Integer

        ''' <summary>
        ''' Occurs when the Collection has been modified.
        ''' </summary>
        Public Event CollectionChanged As ISACollectionChanged.CollectionChangedEventHandler Implements ISACollectionChanged.CollectionChanged

        ''' <summary>
        ''' Occurs when the Collection is about to be modified.
        ''' </summary>
        Public Event CollectionChanging As IBindingEvents.CollectionChangingEventHandler Implements IBindingEvents.CollectionChanging


#Region " IBindingEvents "
        Public Property RaiseCollectionChangedEvents As Boolean Implements IBindingEvents.RaiseCollectionChangedEvents

            Get
                Return m_RaiseCollectionChangedEvents
            End Get

            Set(ByVal value As Boolean)
                If m_RaiseCollectionChangedEvents <> value Then
                    m_RaiseCollectionChangedEvents = value
                End If
            End Set

        End Property


        Public Property RaiseCollectionChangingEvents As Boolean Implements IBindingEvents.RaiseCollectionChangingEvents

            Get
                Return m_RaiseCollectionChangingEvents
            End Get

            Set(ByVal value As Boolean)
                If m_RaiseCollectionChangingEvents <> value Then
                    m_RaiseCollectionChangingEvents = value
                End If

            End Set

        End Property
#End Region

#Region " IBindingList2 "
        ''' <summary>
        ''' Always True, whatever the Raise flags are set to.
        ''' </summary>
        ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingEvents.SupportsChangeNotification
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets whether ItemChanged events should also trigger CollectionChanged events
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property RaisesItemChangedEvents() As Boolean
            Get
                Return m_RaiseItemChangedEvents
            End Get
        End Property

        ''' <summary>
        ''' Gets whether ItemChanging events should also trigger CollectionChanging events
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property RaisesItemChangingEvents() As Boolean
            Get
                Return m_RaiseItemChangingEvents
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Allows any CollectionChanged event to be raised
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnCollectionChanged(ByVal e As ISACollectionChangedEventArgs)
            If m_RaiseCollectionChangedEvents Then
                RaiseEvent CollectionChanged(Me, e)
            End If
        End Sub

        ''' <summary>
        ''' Allows a listing of CollectionChanged events to be raised
        ''' </summary>
        ''' <param name="type"></param>
        ''' <param name="item"></param>
        ''' <param name="originatingData"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnCollectionChanged(ByVal type As ListChangedType, ByVal item As T, ByVal originatingData As Object)
            If m_RaiseCollectionChangedEvents Then
                RaiseEvent CollectionChanged(Me, New SACollectionChangedEventArgs(type, item, originatingData))
            End If
        End Sub

        ''' <summary>
        ''' Allows any CollectionChanging event to be raised
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnCollectionChanging(ByVal e As ISACollectionChangingEventArgs)
            ' With changing events off, no listener can cancel anything, so every add, remove and
            ' clear goes ahead.
            If m_RaiseCollectionChangingEvents Then
                RaiseEvent CollectionChanging(Me, e)
            End If
        End Sub


        Shared Sub New()
            ' Runs once per closed type T. A count of zero sends every FindItems call down the
            ' whole-item path.
            sm_PropertyCount = GetType(T).GetProperties().Count
        End Sub

        Public Sub New()
            MyBase.New()

        End Sub

#Region " TryAdd "

        ''' <summary>
        ''' Hooks any propertychanging event handler
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub HookPropertyChanging(ByVal item As T)
            ' Items that do not implement the interface are skipped without error.
            Dim oINotifyPropertyChanging As SeltaVo.ComponentModel.INotifyPropertyChanging = TryCast(CType(item, Object), SeltaVo.ComponentModel.INotifyPropertyChanging)
            If oINotifyPropertyChanging IsNot Nothing Then
                ' One delegate instance is created lazily and shared by all items, so
                ' RemoveHandler gets the same handler that AddHandler attached.
                If m_PropertyChangingEvent Is Nothing Then
                    m_PropertyChangingEvent = New SeltaVo.ComponentModel.PropertyChangingEventHandler(AddressOf Child_PropertyChanging)
                End If
                AddHandler oINotifyPropertyChanging.PropertyChanging, m_PropertyChangingEvent
            End If
        End Sub

        ''' <summary>
        ''' Hooks any propertychanged event handler
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub HookPropertyChanged(ByVal item As T)
            Dim oINotifyPropertyChanged As SeltaVo.ComponentModel.INotifyPropertyChanged = TryCast(CType(item, Object), SeltaVo.ComponentModel.INotifyPropertyChanged)
            If oINotifyPropertyChanged IsNot Nothing Then
                If m_PropertyChangedEvent Is Nothing Then
                    m_PropertyChangedEvent = New SeltaVo.ComponentModel.PropertyChangedEventHandler(AddressOf Child_PropertyChanged)
                End If
                AddHandler oINotifyPropertyChanged.PropertyChanged, m_PropertyChangedEvent
            End If
        End Sub

        ''' <summary>
        ''' Unhooks any propertychanging event handler
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub UnhookPropertyChanging(ByVal item As T)
            Dim oINotifyPropertyChanging As SeltaVo.ComponentModel.INotifyPropertyChanging = TryCast(CType(item, Object), SeltaVo.ComponentModel.INotifyPropertyChanging)
            If oINotifyPropertyChanging IsNot Nothing Then
                If m_PropertyChangingEvent IsNot Nothing Then
                    RemoveHandler oINotifyPropertyChanging.PropertyChanging, m_PropertyChangingEvent
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unhooks any propertychanged event handler
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub UnhookPropertyChanged(ByVal item As T)
            Dim oINotifyPropertyChanged As SeltaVo.ComponentModel.INotifyPropertyChanged = TryCast(CType(item, Object), SeltaVo.ComponentModel.INotifyPropertyChanged)
            If oINotifyPropertyChanged IsNot Nothing Then
                If m_PropertyChangedEvent IsNot Nothing Then
                    RemoveHandler oINotifyPropertyChanged.PropertyChanged, m_PropertyChangedEvent
                End If
            End If
        End Sub

        ''' <summary>
        ''' This is routed to the ItemChanging Event for the overall collection. 
        ''' </summary>
        ''' <param name="sender">The item that is sening the notification</param>
        ''' <param name="e">The PropertyChanging EventArgs specific to the PropertyChanging event</param>
        ''' <remarks></remarks>
        Protected Sub Child_PropertyChanging(ByVal sender As Object, ByVal e As SeltaVo.ComponentModel.IPropertyChangingEventArgs)
            If m_RaiseItemChangingEvents Then
                ' Notifications with an empty property name are ignored, as is everything when
                ' item-changing events are turned off.
                If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not e.PropertyName.IsNullOrEmpty() Then
                    Dim _item As T
                    Try
                        _item = CType(sender, T)
                    Catch ex As Exception
                        ' A sender that is not a T raises an exception back into the item that
                        ' raised the event.
                        Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
                    End Try
                    If _item IsNot Nothing Then
                        ' Built once and reused for all later notifications from any item.
                        If m_ItemTypeProperties Is Nothing Then 'Create a cache of all the typeproperties if not already created
                            m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
                        End If
                        ' The name is matched ignoring case. Unknown names get a
                        ' FakePropertyDescriptor, so listeners always receive a descriptor.
                        Dim oPropertyDescriptor As PropertyDescriptor = m_ItemTypeProperties.Find(e.PropertyName, True)
                        If oPropertyDescriptor Is Nothing Then
                            oPropertyDescriptor = New FakePropertyDescriptor(e.PropertyName)
                        End If

                        Dim oSACollectionChangingEventArgs As New SACollectionChangingEventArgs(ListChangingType.ItemChanging, _item, oPropertyDescriptor, e.ProposedValue)
                        OnCollectionChanging(oSACollectionChangingEventArgs)
                        ' A cancel from any collection listener is passed back to the item's own
                        ' event args, letting the collection veto a property change on one of its
                        ' items.
                        If oSACollectionChangingEventArgs.Cancelled Then
                            e.Cancel()
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' This is routed to the ItemChanged Event for the overall collection. 
        ''' </summary>
        ''' <param name="sender">The item that is sening the notification</param>
        ''' <param name="e">The PropertyChanged EventArgs specific to the PropertyChanged event</param>
        ''' <remarks></remarks>
        Protected Sub Child_PropertyChanged(ByVal sender As Object, ByVal e As SeltaVo.ComponentModel.IPropertyChangedEventArgs)
            If m_RaiseItemChangedEvents Then
                If sender IsNot Nothing AndAlso e IsNot Nothing AndAlso Not e.PropertyName.IsNullOrEmpty() Then
                    Dim _item As T
                    Try
                        _item = CType(sender, T)
                    Catch ex As Exception
                        Throw New Exception("sender is unable to be cast to type " & GetType(T).FullName, ex)
                    End Try
                    If _item IsNot Nothing Then
                        If m_ItemTypeProperties Is Nothing Then 'Create a cache of all the typeproperties if not already created
                            m_ItemTypeProperties = TypeDescriptor.GetProperties(GetType(T))
                        End If


                        ' ItemChanged carries only the item; which property changed is not passed
                        ' on.
                        Dim oSACollectionChangedEventArgs As New SACollectionChangedEventArgs(ListChangedType.ItemChanged, _item, Nothing)
                        OnCollectionChanged(oSACollectionChangedEventArgs)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Determines whether the specified vlue if of type T.
        ''' 
        ''' This will properly catch nulls as well. 
        ''' </summary>
        ''' <param name="value">The value to check for compatibility with T.</param>
        ''' <returns>true if value is null(Nothing in Visual Basic) or is of type
        ''' T; otherwise, false.</returns>
        Protected Shared Function IsCompatibleObject(ByVal value As Object) As Boolean
            ' Non-null values are fine.  Only accept nulls if T is a class or Nullable.
            ' Note that default(T) is not equal to null for value types except when
            ' T is Nullable(Of U).
            If Not (TypeOf value Is T) AndAlso (value IsNot Nothing OrElse CType(Nothing, T) IsNot Nothing) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Adds an item to the collection, but only if successful. To find if and why the adding was not successful the CollectionChanging event can be used.
        ''' </summary>
        ''' <param name="item">The item to add to the collection</param>
        ''' <returns>True, if the collection was successfully. False otherwise. Collection will not change ever to return FALSE.</returns>
        ''' <remarks></remarks>
        Overloads Function TryAdd(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection.TryAdd
            ' Items of the wrong type are rejected with False before any CollectionChanging event
            ' is raised.
            If IsCompatibleObject(item) Then
                Return _TryAdd(CType(item, T), originatingData)
            End If
            Return False
        End Function

        Overloads Function TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryAdd
            Return _TryAdd(item, originatingData)
        End Function

        ''' <summary>
        ''' Adds an item to the collection, but only if successful. To find if and why the adding was not successful the CollectionChanging event can be used.
        ''' </summary>
        ''' <param name="item">The item to add to the collection</param>
        ''' <returns>True, if the collection was successfully. False otherwise. Collection will not change ever to return FALSE.</returns>
        ''' <remarks></remarks>
        Protected Overridable Function _TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            ' Listeners are asked first; if they cancel, the collection is left untouched.
            Dim oSACollectionChangingEventArgs As New SACollectionChangingEventArgs(ListChangingType.ItemAddition, item)
            OnCollectionChanging(oSACollectionChangingEventArgs)
            If Not oSACollectionChangingEventArgs.Cancelled Then
                ' With the parameterless constructor there is no capacity bound, so a full
                ' collection cannot make this return False.
                ' Hooking follows the item flags at the moment of adding. Changing those flags
                ' later neither hooks nor unhooks items already in the collection.
                If m_RaiseItemChangedEvents Then
                    HookPropertyChanged(item)
                End If
                If m_RaiseItemChangingEvents Then
                    HookPropertyChanging(item)
                End If
                Dim result = MyBase.TryAdd(item)
                If result Then

                    If m_RaiseCollectionChangedEvents Then
                        OnCollectionChanged(ListChangedType.ItemAdded, item, originatingData)

                    End If
                Else
                    If m_RaiseItemChangedEvents Then
                        UnhookPropertyChanged(item)
                    End If
                    If m_RaiseItemChangingEvents Then
                        UnhookPropertyChanging(item)
                    End If
                End If
                Return result
            Else
                ' Nothing converts to False for a Boolean result, so a cancelled add returns
                ' False.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' This is used to add an item to the collection
        ''' </summary>
        ''' <param name="item">The item to be added. It must be of the type that the collection represents</param>
        ''' <remarks></remarks>
        Overloads Sub Add(item As Object) Implements IConcurrentCollection.Add
            TryAdd(item)
        End Sub

        ''' <summary>
        ''' This is used to add an item to the collection
        ''' </summary>
        ''' <param name="item">The item to be added. It must be of the type that the collection represents</param>
        ''' <remarks></remarks>
        Overloads Sub Add(item As T) Implements IConcurrentCollection(Of T).Add
            ' The result is discarded, so a cancelled or failed add is silent. A call through a
            ' BlockingCollection(Of T) reference reaches the base Add instead, which raises no
            ' events and hooks nothing.
            TryAdd(item)
        End Sub

#End Region

#Region " TryGetItem "

        ''' <summary>
        ''' Gets an item from the collection given its key 
        ''' </summary>
        ''' <param name="key">The key of the item that is to be obtained</param>
        ''' <param name="value">The parameter to return the item in. No casting is necessary as the object is accepted in the native type of the collection</param>
        ''' <returns>True, if the item was found successfully, False otherwise</returns>
        ''' <remarks></remarks>
        Public Overridable Function TryGetItem(ByVal key As Object, ByRef value As T) As Boolean Implements IConcurrentCollection(Of T).TryGetItem
            Dim result As Boolean = False
            If IsCompatibleObject(key) Then
                ' The key is treated as the item itself. On a match, value receives the key
                ' object, not the stored instance.
                Dim testitem = CType(key, T)
                If Me.Contains(testitem) Then
                    result = True
                    value = testitem
                End If
            End If

            Return result


        End Function

        Public Overridable Function _TryGetItem(ByVal key As Object, ByRef value As Object) As Boolean Implements IConcurrentCollection.TryGetItem
            Dim result As Boolean = False
            ' On a miss, value keeps what the caller passed in.
            If IsCompatibleObject(key) Then
                Dim nativeValue As T = Nothing
                result = TryGetItem(key, nativeValue)
                If result Then value = nativeValue
            End If


            Return result
        End Function
#End Region

#Region " TryRemove "

        ''' <summary>
        ''' Removes the item from the collection if it exists
        ''' </summary>
        ''' <param name="item">The item to be removed</param>
        ''' <returns>True, if an item was found and removed. False otherwise</returns>
        ''' <remarks></remarks>
        Overloads Function TryRemove(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection.TryRemove
            Dim result As Boolean = False

            If IsCompatibleObject(item) Then
                result = _TryRemove(CType(item, T), originatingData)
            End If

            Return result
        End Function

        Overloads Function TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean Implements IConcurrentCollection(Of T).TryRemove

            Return _TryRemove(item, originatingData)

        End Function


        ''' <summary>
        ''' Removes the item from the collection if it exists
        ''' </summary>
        ''' <param name="item">The item to be removed</param>
        ''' <returns>True, if an item was found and removed. False otherwise</returns>
        ''' <remarks></remarks>
        Protected Overridable Function _TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim result As Boolean = False
            Dim oSACollectionChangingEventArgs As New SACollectionChangingEventArgs(ListChangingType.ItemDeletion, item)
            ' Listeners are asked before the collection is searched, so they can see deletion
            ' requests for items that are not present.
            OnCollectionChanging(oSACollectionChangingEventArgs)
            If Not oSACollectionChangingEventArgs.Cancelled Then

                ' The loop below ends at the first item equal to item, or once every item present
                ' at the start has been looked at. Equality is whatever Equals on T decides.
                If Me.Contains(item) Then
                    'need to remove items until we find the correct one because BlockingCollection does a FIFO on the stack
                    Dim takeItem As T = Nothing
                    Dim remaining As Integer = Me.Count
                    Dim found As Boolean = False
                    ' BlockingCollection only removes from its head, so items ahead of the target
                    ' are taken and put back at the tail until the first item equal to item comes
                    ' out. Example: with A, B, C stored and B removed, A is taken and re-added, B
                    ' is taken, leaving C, A. The order of the remaining items changes, and only
                    ' the first equal item is removed when duplicates exist.
                    While remaining > 0 AndAlso Me.TryTake(takeItem)
                        remaining -= 1
                        If Object.Equals(takeItem, item) Then
                            found = True
                            Exit While
                        End If
                        ' Re-adding through MyBase bypasses _TryAdd, so no changing or changed
                        ' events are raised and no second handler is hooked. The item keeps the
                        ' single subscription it already has.
                        MyBase.Add(takeItem)
                    End While
                    If found Then
                        'takeItem will equal item at this point
                        result = True


                        If m_RaiseItemChangedEvents Then
                            UnhookPropertyChanged(takeItem)
                        End If

                        If m_RaiseItemChangingEvents Then
                            UnhookPropertyChanging(takeItem)
                        End If

                        If m_RaiseCollectionChangedEvents Then
                            OnCollectionChanged(ListChangedType.ItemDeleted, item, originatingData)
                        End If
                    End If
                End If
            End If

            Return result
        End Function
#End Region

        ''' <summary>
        ''' Clears the collection 
        ''' </summary>
        ''' <remarks></remarks>
        Overridable Shadows Sub Clear() Implements IConcurrentCollection.Clear, IConcurrentCollection(Of T).Clear
            ' Clear raises one Reset pair of events rather than a deletion per item.
            Dim oSACollectionChangingEventArgs As New SACollectionChangingEventArgs(ListChangingType.Reset, -1)
            OnCollectionChanging(oSACollectionChangingEventArgs)
            If Not oSACollectionChangingEventArgs.Cancelled Then

                ' Each TryTake removes one item and its handlers are detached, so an item added
                ' meanwhile stays both held and hooked. No per-item ItemDeleted events are raised.
                Dim oTaken As T = Nothing
                While Me.TryTake(oTaken)
                    If m_RaiseItemChangedEvents Then UnhookPropertyChanged(oTaken)
                    If m_RaiseItemChangingEvents Then UnhookPropertyChanging(oTaken)
                End While


                If m_RaiseCollectionChangedEvents Then
                    OnCollectionChanged(ListChangedType.Reset, Nothing, Nothing)
                End If

            End If
        End Sub

#Region " FindItems "

        ''' <summary>
        ''' Searches through all items in the collection and returns the item that has the ceirteria meeting the search patteen
        ''' </summary>
        ''' <param name="propertyValue">The value of the </param>
        ''' <param name="propertyName">The name of the </param>
        ''' <param name="maxCount">The maximum number of items to provided. A negative number will search the entire list. 
        ''' If maxCount is zero, Nothing will be returned; otherwise items when max is met. The ordering will be that of 
        ''' the internal sorted order of the list</param>
        ''' <returns>The item in the collection meeting the descritpion. Nothing if none is found.</returns>
        Public Overridable Function _FindItems(ByVal propertyValue As Object, Optional ByVal propertyName As String = "", Optional ByVal maxCount As Integer = -1) As IList(Of Object) Implements IConcurrentBindingCollection.FindItems
            ' Copies into List(Of Object) for the non-generic interface. The order is that
            ' returned by FindItems.
            Dim result As New List(Of Object)
            Dim olist As IList(Of T) = FindItems(propertyValue, propertyName, maxCount)

            For Each oitem As T In olist
                result.Add(oitem)

            Next

            Return result

        End Function

        Public Overridable Function FindItems(ByVal propertyValue As Object, Optional ByVal propertyName As String = "", Optional ByVal maxCount As Integer = -1) As IList(Of T) Implements IConcurrentBindingCollection(Of T).FindItems
            Dim result As IList(Of T) = New List(Of T)
            Dim item As T = Nothing
            ' In Visual Basic, Nothing = "" is True, so a Nothing name also takes this path. Here
            ' propertyValue is matched as a whole item, maxCount is ignored, and at most one item
            ' is returned.
            If propertyName = "" OrElse sm_PropertyCount = 0 Then
                If TryGetItem(propertyValue, item) Then
                    result.Add(item)
                End If

            Else
                For Each _item As T In Me
                    ' The property is looked up on each item's runtime type, so properties
                    ' declared only on derived types are found. Items without the property are
                    ' skipped.
                    Dim oPropertyInfo As PropertyInfo = _item.GetType().GetProperty(propertyName)
                    If oPropertyInfo IsNot Nothing Then
                        ' Object.Equals compares boxed values including their type. For example,
                        ' an Integer property holding 1 does not match a propertyValue of 1L. A
                        ' Nothing property value matches a Nothing propertyValue.
                        If Object.Equals(oPropertyInfo.GetValue(_item, Nothing), propertyValue) Then
                            result.Add(_item)
                            ' Example: maxCount = 1 stops at the first match; any negative value
                            ' searches every item.
                            If maxCount > -1 AndAlso maxCount = result.Count Then
                                Exit For
                            End If

                        End If
                    End If
                Next
            End If

            Return result

        End Function

        ''' <summary>
        ''' Searches through all items in the collection and returns the item that has the ceirteria meeting
        ''' the search pattern.
        ''' </summary>
        ''' <param name="propertyValue">The value of the item to find</param>
        ''' <param name="propertyName">The name of the property to find the value if it is not a unique key</param>
        ''' <returns>The first item in the collection meeting the description. Nothing if none is found.</returns>
        ''' <remarks>This call allows for any property of T to be located</remarks>
        Public Overridable Function _FindFirst(ByVal propertyValue As Object, Optional ByVal propertyName As String = "") As Object Implements IConcurrentBindingCollection.FindFirst
            Return FindFirst(propertyValue, propertyName)
        End Function

        Public Overridable Function FindFirst(ByVal propertyValue As Object, Optional ByVal propertyName As String = "") As T Implements IConcurrentBindingCollection(Of T).FindFirst
            ' A limit of one stops the scan at the first match.
            Dim oFoundItems As IList(Of T) = FindItems(propertyValue:=propertyValue, propertyName:=propertyName, maxCount:=1)
            ' When nothing matches, the result is default(T): Nothing for reference types.
            Dim result As T = Nothing
            If oFoundItems.Count > 0 Then
                result = oFoundItems.First
            End If
            Return result

        End Function

#End Region

        Function ToArray() As T() Implements IConcurrentCollection(Of T).ToArray
            Return MyBase.ToArray()
        End Function

        Function RemoveFirst() As T Implements IConcurrentCollection(Of T).RemoveFirst
            ' Removes the head item, raises no events and detaches its property handlers.
            ' Take blocks while the collection is empty.
            Dim oItem As T = Take()
            UnhookPropertyChanged(oItem)
            UnhookPropertyChanging(oItem)
            Return oItem
        End Function

        Function _RemoveFirst() As Object Implements IConcurrentCollection.RemoveFirst
            Return RemoveFirst()
        End Function

        ''' <summary>
        ''' Gives an ordered list of items sorted by the given Property,
        ''' defaulting to the standard Comparable if the Property is 
        ''' invalid
        ''' </summary>
        ''' <returns></returns>
        Overridable Function ToOrderedList(ByVal propertyName As String) As IList(Of T) Implements IConcurrentBindingCollection(Of T).ToOrderedList
            Dim result As List(Of T) = Nothing
            Dim oProperty As PropertyInfo
            If Not propertyName Is Nothing Then
                oProperty = GetType(T).GetProperty(propertyName)
                If oProperty IsNot Nothing Then
                    'First lets get a lookup organized by the property value
                    'The PropertyChanged behavior of BindingList may cause the position to change due to the value changing causign IndexOf to misbehave.
                    'For example the value is greater than the previous and less than the next. Items added, removed or changed by other threads
                    'can cause the order to chnage.
                    'Therefore, to be safe, let's create a lookup
                    result = New List(Of T)

                    ' Items are grouped by the property value. Items with equal values stay
                    ' together in the order they were enumerated.
                    Dim lookupList = Me.ToLookup(Function(item) If(item Is Nothing, Nothing, item.GetType().GetProperty(propertyName).GetValue(item, Nothing)), Function(item) item)

                    'Now that we have a list ordered by the unique propertyname, lets' add the ordered list. This will either be hit or miss if it occurs alone,
                    'but if it follows a PropertyChanged that changes the order, then it will recover (and be accurate)
                    Dim oOrderedList = lookupList.OrderBy(Function(item) item.Key)
                    Dim oOValueList As System.Linq.IGrouping(Of Object, T)
                    For Each oOValueList In oOrderedList
                        Dim oValue As T
                        For Each oValue In oOValueList
                            result.Add(oValue)
                        Next
                    Next

                End If
            End If
            If result Is Nothing Then

                ' This path is taken when propertyName is Nothing or names no property of T. The
                ' default Sort needs T to be comparable.
                result = Me.ToList
                'sort by Default methods

                result.Sort()

            End If
            Return result
        End Function

        Function _ToOrderedList(ByVal propertyName As String) As System.Collections.IList Implements IConcurrentBindingCollection.ToOrderedList
            Dim nativeResult As IList(Of T) = ToOrderedList(propertyName)

            ' List(Of T) also implements the non-generic IList, so the list is normally returned
            ' as is. The copy is made only when an override returns some other IList(Of T).
            Dim result As IList = TryCast(CType(nativeResult, Object), System.Collections.IList)
            If result Is Nothing Then
                result = New List(Of Object)
                For Each item In nativeResult
                    result.Add(item)
                Next
            End If
            Return result
        End Function


    End Class

End Namespace
