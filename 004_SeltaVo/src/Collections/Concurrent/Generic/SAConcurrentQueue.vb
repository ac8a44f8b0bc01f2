' Puts a ConcurrentQueue(Of T) behind the same interfaces as the set-based collection. Adds become
' enqueues and removals become dequeues from the head, and each successful one raises
' CollectionChanged with the change type, item and optional caller data. Generic and non-generic
' members funnel into the overridable _TryEnqueue and _TryDequeue. Unlike the set, the queue keeps
' duplicates and, when T accepts Nothing, Nothing items. Lookups scan for an equal item, and
' ToOrderedList sorts by a named property or by T's default comparer.
Namespace Collections.Concurrent.Generic

    ''' <summary>
    ''' Represents a thread-safe first-in, first-out collection of objects.
    ''' </summary>
    ''' <typeparam name="T">Specifies the type of elements in the queue.</typeparam>
    <Serializable(), _
     System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, _
             SharedState:=True)> _
    Public Class SAConcurrentQueue(Of T)
        Implements Concurrent.IConcurrentCollection, IConcurrentCollection(Of T)

#Region " Members "

        Protected m_ConcurrentQueue As Global.System.Collections.Concurrent.ConcurrentQueue(Of T)
        Protected m_ItemTypeProperties As Global.System.ComponentModel.PropertyDescriptorCollection

#End Region

#Region " Events "

        Public Event CollectionChanged(ByVal sender As Object, ByVal e As ISACollectionChangedEventArgs) _
            Implements ISACollectionChanged.CollectionChanged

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
            m_ConcurrentQueue = New Global.System.Collections.Concurrent.ConcurrentQueue(Of T)
        End Sub

#End Region

#Region " Methods "

        Public Function TryAdd(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean _
             Implements IConcurrentCollection.TryAdd
            ' Nothing passes IsCompatibleObject when T can hold Nothing, so it can be enqueued
            ' here; only values of another type are refused.
            If IsCompatibleObject(item) Then
                Return _TryEnqueue(CType(item, T), originatingData)
            Else
                Return False
            End If
        End Function

        Public Function TryEnqueue(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection(Of T).TryAdd
            Return _TryEnqueue(item, originatingData)
        End Function

        ''' <summary>
        ''' Any exception from Enqueue becomes False and suppresses the ItemAdded event.
        ''' </summary>
        Protected Overridable Function _TryEnqueue(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim bRV As Boolean
            Try
                m_ConcurrentQueue.Enqueue(item)
                bRV = True
            Catch ex As Exception
                bRV = False
            End Try
            If bRV Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemAdded, _
                            item, originatingData)
            End If
            Return bRV
        End Function

        Public Sub Add(ByVal item As Object) Implements IConcurrentCollection.Add
            TryAdd(item)
        End Sub

        ''' <summary>
        ''' The result is discarded, so a failed enqueue goes unreported.
        ''' </summary>
        Public Sub Enqueue(ByVal item As T) Implements IConcurrentCollection(Of T).Add
            TryEnqueue(item)
        End Sub

        ''' <summary>
        ''' Contains walks the queue with T's default equality, which is a linear search. On a hit,
        ''' value becomes the key argument itself rather than the queued instance.
        ''' </summary>
        Public Overridable Function TryGetItem(ByVal key As Object, ByRef value As T) As Boolean _
            Implements IConcurrentCollection(Of T).TryGetItem
            Dim bRV As Boolean = False
            Dim actual As T
            If IsCompatibleObject(key) Then
                actual = CType(key, T)
                If (m_ConcurrentQueue.Contains(actual)) Then
                    value = actual
                    bRV = True
                End If
            End If
            Return bRV
        End Function

        ''' <summary>
        ''' Unlike the set's version, value is left unchanged on a miss.
        ''' </summary>
        Public Overridable Function _TryGetItem(ByVal key As Object, ByRef value As Object) As Boolean Implements IConcurrentCollection.TryGetItem
            Dim bRV As Boolean = False
            If IsCompatibleObject(key) Then
                Dim actual As T
                bRV = TryGetItem(key, actual)
                If bRV Then value = actual
            End If
            Return bRV
        End Function

        Public Function TryRemove(ByVal item As Object, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection.TryRemove
            Dim bRV As Boolean = False
            If IsCompatibleObject(item) Then
                bRV = TryDequeue(CType(item, T), originatingData)
            End If
            Return bRV
        End Function

        Public Function TryDequeue(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean _
            Implements IConcurrentCollection(Of T).TryRemove
            Return _TryDequeue(item, originatingData)
        End Function

        ''' <summary>
        ''' TryDequeue overwrites item with the head element, so which element is removed depends on
        ''' queue order, not on the argument, and the event reports that head element. Returns
        ''' False, with no event, only when the queue is empty.
        ''' </summary>
        Protected Overridable Function _TryDequeue(ByVal item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim bRV As Boolean
            bRV = m_ConcurrentQueue.TryDequeue(item)
            If bRV Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, _
                        item, originatingData)
            End If
            Return bRV
        End Function

        ''' <summary>
        ''' Drains the queue without raising any CollectionChanged event. Because IsEmpty is
        ''' rechecked on each pass, items that other threads enqueue meanwhile are drained too.
        ''' </summary>
        Public Overridable Sub Clear() Implements IConcurrentCollection.Clear, IConcurrentCollection(Of T).Clear
            Dim item As T
            Do Until m_ConcurrentQueue.IsEmpty
                m_ConcurrentQueue.TryDequeue(item)
            Loop
        End Sub

        ''' <summary>
        ''' The copy is in FIFO order, head first.
        ''' </summary>
        Public Function ToArray() As T() Implements IConcurrentCollection(Of T).ToArray
            Return m_ConcurrentQueue.ToArray
        End Function

        ''' <summary>
        ''' The queue's enumerator works on a moment-in-time snapshot, so later enqueues and
        ''' dequeues do not affect an enumeration already in progress.
        ''' </summary>
        Public Shadows Function _GetEnumerator() As Global.System.Collections.Generic.IEnumerator(Of T) Implements Global.System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return m_ConcurrentQueue.GetEnumerator
        End Function

        Public Function GetEnumerator() As Global.System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
            Return _GetEnumerator()
        End Function

        ''' <summary>
        ''' On an empty queue this returns the default of T and raises no event. For a value type T,
        ''' that result cannot be told apart from a queued default value.
        ''' </summary>
        Public Function RemoveFirst() As T _
            Implements IConcurrentCollection(Of T).RemoveFirst
            Dim item As T
            If m_ConcurrentQueue.TryDequeue(item) Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, item, Nothing)
            Else
                item = Nothing
            End If
            Return item
        End Function

        ''' <summary>
        ''' Same as RemoveFirst, boxing the result for the non-generic interface.
        ''' </summary>
        Public Function _RemoveFirst() As Object Implements IConcurrentCollection.RemoveFirst
            Dim item As T
            If m_ConcurrentQueue.TryDequeue(item) Then
                OnCollectionChanged(Global.System.ComponentModel.ListChangedType.ItemDeleted, item, Nothing)
            Else
                item = Nothing
            End If
            Return item
        End Function

        ''' <summary>
        ''' Follows the set's ordering rules, except that Nothing items get a Nothing key, which the
        ''' default comparer sorts before all others. Within a group, items keep queue order; the
        ''' fallback sort discards FIFO order.
        ''' </summary>
        Public Overridable Function ToOrderedList(ByVal propertyName As String) As IList(Of T) _
            Implements IConcurrentCollection(Of T).ToOrderedList
            Dim orderedList As List(Of T) = Nothing
            If propertyName IsNot Nothing Then
                Dim targetProp As System.Reflection.PropertyInfo = _
                        GetType(T).GetProperty(propertyName)
                If targetProp IsNot Nothing Then
                    orderedList = New List(Of T)
                    Dim lkp As ILookup(Of Object, T) = Me.ToLookup( _
                            Function(item) If(item Is Nothing, Nothing, item.GetType().GetProperty(propertyName).GetValue(item, Nothing)), _
                            Function(item) item)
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
        ''' The List(Of T) from ToOrderedList already implements IList, so the copy runs only for
        ''' overrides that return another IList(Of T).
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
        ''' For T = Integer, a Nothing argument is refused.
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
