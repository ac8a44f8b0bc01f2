' Keeps a thread-safe set of T with no duplicates, held in a ConcurrentDictionary whose key and
' value are the same item. Each successful add or remove raises CollectionChanged, carrying the
' change type, the item and optional caller data. Generic and non-generic interface members both
' funnel into the overridable _TryAdd and _TryRemove, so subclasses can intercept adds and removes
' in one place. Non-generic entry points reject Nothing and filter arguments through
' IsCompatibleObject before casting. Enumeration unwraps key/value pairs into plain items, and
' ToOrderedList sorts either by a named property or by T's default comparer.
Namespace Collections.Concurrent.Generic

    <Serializable(), _
    Security.Permissions.HostProtection(Security.Permissions.SecurityAction.LinkDemand, _
            SharedState:=True)> _
    Public Class SAConcurrentCollection(Of T)
        Implements Concurrent.IConcurrentCollection, IConcurrentCollection(Of T)

#Region " Inner Classes "

        ''' <summary>
        ''' Adapts the dictionary's pair enumerator to IEnumerator(Of T) by yielding each pair's
        ''' Value. Because _TryAdd stores every item as both key and value, that Value is the item
        ''' itself.
        ''' </summary>
        Private Class ReducingEnumerator
            Implements IEnumerator(Of T), IDisposable

            Private m_Enumerator As IEnumerator(Of KeyValuePair(Of T, T))
            Private disposedValue As Boolean

            Public ReadOnly Property Current As T _
                Implements IEnumerator(Of T).Current
                Get
                    Return m_Enumerator.Current.Value
                End Get
            End Property

            Private ReadOnly Property Current1 As Object _
                Implements System.Collections.IEnumerator.Current
                Get
                    Return Me.Current
                End Get
            End Property

            Public Sub New(ByRef enumerator As IEnumerator(Of KeyValuePair(Of T, T)))
                m_Enumerator = enumerator
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Return m_Enumerator.MoveNext
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_Enumerator.Reset()
            End Sub

            '' <summary>
            '' Dispose implementation helper method
            '' </summary>
            '' <param name="disposing">True to release the managed resources.</param>
            '' <remarks>If this object contains unmanaged resources, override this method,
            '' release the resources, and pass True before exiting the derived method.</remarks>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' Disposal only drops the reference to the wrapped enumerator. Current, MoveNext
                ' and Reset must not be called afterwards, because they dereference that field.
                If Not Me.disposedValue Then
                    If disposing Then
                        ' Dispose managed resources here.
                        m_Enumerator = Nothing
                    End If
                End If
                Me.disposedValue = True
            End Sub

            '' <summary>
            '' Releases all allocated resources.
            '' </summary>
            '' <remarks>Implements the IDisposable.Dispose() interface allowing the user to call
            '' Dispose to release object resources.</remarks>
            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class

#End Region

#Region " Members "

        ''' <summary>
        ''' _TryAdd stores each item as its own key and value, so this behaves as a hash set.
        ''' Uniqueness follows T's Equals and GetHashCode.
        ''' </summary>
        Protected m_ConcurrentDictionary As Global.System.Collections.Concurrent.ConcurrentDictionary(Of T, T)

#End Region

#Region " Events "

        Public Event CollectionChanged(ByVal sender As Object, ByVal e As ISACollectionChangedEventArgs) _
            Implements ISACollectionChanged.CollectionChanged

        ''' <summary>
        ''' Handlers run on the mutating thread after the dictionary operation has finished, so
        ''' other threads may already have changed the collection again.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanged(ByVal e As ISACollectionChangedEventArgs)

            RaiseEvent CollectionChanged(Me, e)

        End Sub

        Protected Overridable Sub OnCollectionChanged(ByVal type As Global.System.ComponentModel.ListChangedType, _
               ByVal item As T, ByVal originatingData As Object)

            RaiseEvent CollectionChanged(Me, New SACollectionChangedEventArgs(type, item, originatingData))

        End Sub

#End Region

#Region " Constructors "

        Public Sub New()
            m_ConcurrentDictionary = New Global.System.Collections.Concurrent.ConcurrentDictionary(Of T, T)
        End Sub

#End Region

#Region " Methods "


        ''' <summary>
        ''' Nothing and objects that are not a T return False without an event; anything else is
        ''' cast and passed to _TryAdd.
        ''' </summary>
        Public Function TryAdd(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection.TryAdd
            Dim bRV As Boolean = False
            If item IsNot Nothing AndAlso IsCompatibleObject(item) Then
                bRV = _TryAdd(CType(item, T), originatingData)
            End If
            Return bRV
        End Function

        Public Function TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection(Of T).TryAdd
            Return _TryAdd(item, originatingData)
        End Function

        ''' <summary>
        ''' Returns False for Nothing and for an item already present, and raises ItemAdded only
        ''' after a successful insert. Example: adding "a" twice returns True and then False, with
        ''' one event in total.
        ''' </summary>
        Protected Overridable Function _TryAdd(ByVal item As T, Optional ByVal originatingData As Object = Nothing) _
            As Boolean
            Dim bRV As Boolean = False
            If item IsNot Nothing Then
                bRV = m_ConcurrentDictionary.TryAdd(item, item)
                If bRV Then
                    OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemAdded, _
                                item, originatingData)
                End If
            End If
            Return bRV
        End Function

        ''' <summary>
        ''' The Boolean result is discarded, so a rejected or duplicate item is dropped without an
        ''' exception.
        ''' </summary>
        Public Sub Add(ByVal item As Object) Implements IConcurrentCollection.Add
            TryAdd(item)
        End Sub

        Public Sub Add(ByVal item As T) _
            Implements IConcurrentCollection(Of T).Add
            TryAdd(item)
        End Sub

        ''' <summary>
        ''' On a hit, value receives the stored instance, which may be a different object that is
        ''' merely Equal to the key. Incompatible or Nothing keys return False and leave value
        ''' untouched.
        ''' </summary>
        Public Overridable Function TryGetItem(ByVal key As Object, ByRef value As T) As Boolean _
            Implements IConcurrentCollection(Of T).TryGetItem
            Dim bRV As Boolean = False
            Dim actual As T
            If key IsNot Nothing AndAlso IsCompatibleObject(key) Then
                actual = CType(key, T)
                bRV = m_ConcurrentDictionary.TryGetValue(actual, value)
            End If
            Return bRV
        End Function

        ''' <summary>
        ''' For a compatible key, value is assigned even on a miss, receiving the boxed default of T
        ''' (Nothing for reference types, zero for numeric ones).
        ''' </summary>
        Public Overridable Function _TryGetItem(ByVal key As Object, ByRef value As Object) As Boolean _
            Implements IConcurrentCollection.TryGetItem
            Dim bRV As Boolean = False
            If key IsNot Nothing AndAlso IsCompatibleObject(key) Then
                Dim actual As T
                bRV = TryGetItem(key, actual)
                value = actual
            End If
            Return bRV
        End Function

        Public Function TryRemove(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection.TryRemove
            Dim bRV As Boolean = False
            If item IsNot Nothing AndAlso IsCompatibleObject(item) Then
                bRV = TryRemove(CType(item, T), originatingData)
            End If
            Return bRV
        End Function

        Public Function TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection(Of T).TryRemove
            Return _TryRemove(item, originatingData)
        End Function

        ''' <summary>
        ''' Removes by equality and discards the dictionary's entry, so the event reports the
        ''' argument rather than the stored instance. Returns False, with no event, for Nothing or
        ''' for an absent item, including one another thread removed first.
        ''' </summary>
        Protected Overridable Function _TryRemove(ByVal item As T, Optional ByVal originatingData As Object = Nothing) _
            As Boolean
            Dim bRV As Boolean = False
            If item IsNot Nothing Then
                Dim actual As T
                bRV = m_ConcurrentDictionary.TryRemove(item, actual)
            End If
            If bRV Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, _
                            item, originatingData)
            End If
            Return bRV
        End Function

        ''' <summary>
        ''' Empties the dictionary in one call and raises a single Reset event with no item, instead
        ''' of one ItemDeleted per element.
        ''' </summary>
        Public Overridable Sub SilentClear()
            m_ConcurrentDictionary.Clear()
            OnCollectionChanged(Global.System.ComponentModel.ListChangedType.Reset, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Removes items one at a time through TryRemove, so each removal raises its own
        ''' ItemDeleted. Values is a snapshot, so items other threads add during the loop remain
        ''' afterwards.
        ''' </summary>
        Public Overridable Shadows Sub Clear() Implements IConcurrentCollection(Of T).Clear, _
                                                                        Concurrent.IConcurrentCollection.Clear

            Dim items = m_ConcurrentDictionary.Values.ToList

            For Each item As T In m_ConcurrentDictionary.Values
                TryRemove(item)
            Next

        End Sub


        ''' <summary>
        ''' The copy follows the dictionary's internal layout, not insertion order.
        ''' </summary>
        Public Function ToArray() As T() Implements IConcurrentCollection(Of T).ToArray
            Return m_ConcurrentDictionary.Values.ToArray
        End Function

        ''' <summary>
        ''' The dictionary's enumerator does not throw when other threads change the collection, but
        ''' it may or may not reflect those changes.
        ''' </summary>
        Public Shadows Function _GetEnumerator() As Global.System.Collections.Generic.IEnumerator(Of T) Implements Global.System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Dim enumerator As IEnumerator(Of KeyValuePair(Of T, T)) = m_ConcurrentDictionary.GetEnumerator
            Return New ReducingEnumerator(enumerator)
        End Function

        Public Function GetEnumerator() As Global.System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
            Return _GetEnumerator()
        End Function

        ''' <summary>
        ''' Removes whichever key the Keys snapshot lists first, which is an arbitrary element
        ''' rather than the oldest. When the collection is empty, or another thread takes that key
        ''' first, the result is the default of T and no event is raised. For a value type T, that
        ''' default cannot be told apart from a stored default value.
        ''' </summary>
        Public Function RemoveFirst() As T _
            Implements IConcurrentCollection(Of T).RemoveFirst
            Dim item As T
            Dim bResult As Boolean = False
            Dim keys = m_ConcurrentDictionary.Keys
            If keys.Count > 0 Then
                bResult = m_ConcurrentDictionary.TryRemove(keys.First, item)
            End If
            If bResult Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, item, Nothing)
            Else
                item = Nothing
            End If
            Return item
        End Function

        ''' <summary>
        ''' Same logic as RemoveFirst, returning the item boxed for the non-generic interface.
        ''' </summary>
        Public Function _RemoveFirst() As Object Implements IConcurrentCollection.RemoveFirst
            Dim item As T
            Dim bResult As Boolean = False
            Dim keys = m_ConcurrentDictionary.Keys
            If keys.Count > 0 Then
                bResult = m_ConcurrentDictionary.TryRemove(keys.First, item)
            End If
            If bResult Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, item, Nothing)
            Else
                item = Nothing
            End If
            Return item
        End Function

        ''' <summary>
        ''' With a property name that T declares, items are grouped by that property's value and the
        ''' groups are sorted by key, each keeping its own enumeration order. Otherwise, including a
        ''' Nothing or unknown name, all items are copied and sorted by T's default comparer, which
        ''' needs T to be comparable. Example: values "b", "a", "b" yield the "a" item first, then
        ''' both "b" items.
        ''' </summary>
        Public Overridable Function ToOrderedList(ByVal propertyName As String) As IList(Of T) _
            Implements IConcurrentCollection(Of T).ToOrderedList
            Dim orderedList As List(Of T) = Nothing
            If propertyName IsNot Nothing Then
                Dim targetProp As System.Reflection.PropertyInfo = _
                        GetType(T).GetProperty(propertyName)
                If targetProp IsNot Nothing Then
                    orderedList = New List(Of T)
                    ' The value is read through each item's runtime type. There is no Nothing
                    ' check, since _TryAdd refuses Nothing.
                    Dim lkp As ILookup(Of Object, T) = Me.ToLookup( _
                            Function(item) item.GetType().GetProperty(propertyName).GetValue(item, Nothing), _
                            Function(item) item)
                    ' Keys are compared as Object, so property values must implement IComparable.
                    Dim orderedGroupings = From lk In lkp Order By lk.Key
                    Dim values As IEnumerator(Of T)
                    For Each group In orderedGroupings
                        values = group.GetEnumerator
                        Dim item As T
                        Do While (values.MoveNext())
                            item = values.Current
                            orderedList.Add(item)
                        Loop
                    Next
                End If
            End If
            If orderedList Is Nothing Then
                orderedList = New List(Of T)(Me)
                orderedList.Sort()
            End If
            Return orderedList
        End Function

        ''' <summary>
        ''' List(Of T) implements the non-generic IList, so the base result is returned as is. The
        ''' copy into List(Of Object) runs only when an override returns an IList(Of T) that lacks
        ''' it.
        ''' </summary>
        Public Function _ToOrderedList(ByVal propertyName As String) As Global.System.Collections.IList Implements Global.SeltaVo.Collections.Concurrent.IConcurrentCollection.ToOrderedList
            Dim oL As IList(Of T) = ToOrderedList(propertyName)
            Dim oLC As IList = TryCast(oL, IList)
            If oLC Is Nothing Then
                oLC = New List(Of Object)
                Dim value As Object
                For Each value In oL
                    oLC.Add(value)
                Next
            End If
            Return oLC
        End Function

        ''' <summary>
        ''' Example: for T = String, Nothing passes; for T = Integer it fails, because the converted
        ''' default is a boxed 0 and not Nothing.
        ''' </summary>
        Protected Shared Function IsCompatibleObject(ByVal value As Object) As Boolean
            If Not (TypeOf value Is T OrElse (value Is Nothing AndAlso CType(Nothing, T) Is Nothing)) Then
                Return False
            End If
            Return True
        End Function

#End Region


    End Class

End Namespace
