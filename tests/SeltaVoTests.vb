Imports System.Threading
Imports SeltaVo
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Collections.Concurrent.Indexed.Generic
Imports SeltaVo.Threading

''' <summary>
''' xUnit facts for the SeltaVo library: indexed and binding collections, notifiers whose properties
''' go through SetProperty, and the string, lock and notifying-list helpers.
''' </summary>
Public Class SeltaVoTests

    ''' <summary>
    ''' Item with one string property, used as the indexed value in the collection tests; its Name
    ''' may stay Nothing.
    ''' </summary>
    Public Class Station
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A notifier as 005/006 write them: events and a lock, properties set through SetProperty.
    ''' </summary>
    Public Class Gauge
        Implements IThreadsafeBubblingNotifier
        ''' <summary>
        ''' ThreadLocker hands out this same instance every time, so each Gauge has exactly one
        ''' lock.
        ''' </summary>
        Private m_Lock As New ReaderWriterLockSlim
        ''' <summary>
        ''' Backing field that SetProperty receives as an expression; Level's getter reads it
        ''' directly.
        ''' </summary>
        Private m_Level As Integer
        Public Event PropertyChanging As PropertyChangingEventHandler Implements IThreadsafeBubblingNotifier.PropertyChanging
        Public Event PropertyChanged As PropertyChangedEventHandler Implements IThreadsafeBubblingNotifier.PropertyChanged
        Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements IThreadsafeBubblingNotifier.BubblePropertyChanging
        Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements IThreadsafeBubblingNotifier.BubblePropertyChanged
        Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements IThreadsafeBubblingNotifier.ThreadLocker
            Get
                Return m_Lock
            End Get
        End Property
        Public Property Level As Integer
            Get
                Return m_Level
            End Get
            Set(value As Integer)
                ' SetProperty gets the property and its backing field as expressions; the tests
                ' below show it raises changing, writes the field, then raises changed, and leaves
                ' the field untouched when a handler cancels.
                Me.SetProperty(Function() Me.Level, Function() Me.m_Level, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Its events have other names, so no PropertyChangingEvent field exists to raise.
    ''' </summary>
    Public Class QuietGauge
        Implements IThreadsafeNotifier
        Private m_Level As Integer
        Public Event Changing As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
        Public Event Changed As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' An auto-property with an initializer, so each QuietGauge creates its lock once at
        ''' construction.
        ''' </summary>
        Public ReadOnly Property ThreadLocker As New ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
        Public Property Level As Integer
            Get
                Return m_Level
            End Get
            Set(value As Integer)
                ' Same call as in Gauge; SetPropertySetsTheValueWhenNoEventFieldIsFound checks
                ' that the value is still written for this class.
                Me.SetProperty(Function() Me.Level, Function() Me.m_Level, value)
            End Set
        End Property
    End Class

    <Fact>
    Public Sub IndexedCollectionFindsByIndexAndDropsRemovedItems()
        ' The first item goes in before the index exists, so the index must take in items already
        ' present as well as later ones.
        Dim list As New ConcurrentIndexedCollection(Of Station)
        Dim a As New Station With {.Name = "Studio A"}
        list.TryAdd(a)
        ' True makes the index ignore case, which is why the lookups below use other casings of
        ' the stored names.
        list.AddIndex("Name", True)
        Dim b As New Station With {.Name = "Studio B"}
        Assert.True(list.TryAdd(b))
        Assert.Same(a, list.FindItemByIndex("Name", "studio a"))
        Assert.Same(b, list.FindItemByIndex("Name", "STUDIO B"))
        ' A renamed item is taken out and put back, so the index follows the new name.
        Assert.True(list.TryRemove(b))
        ' After removal, a lookup by the old name gives an empty result, not the stale item.
        Assert.Empty(list.FindItemsByIndex("Name", "Studio B"))
        ' Renamed while outside the collection, so no index entry holds the item under its old key
        ' during the change.
        b.Name = "Studio C"
        list.TryAdd(b)
        Assert.Same(b, list.FindItemByIndex("Name", "Studio C"))
        ' The old key must not come back once the item is re-added under its new name.
        Assert.Empty(list.FindItemsByIndex("Name", "Studio B"))
    End Sub

    <Fact>
    Public Sub IndexedCollectionKeepsItemsWhoseIndexedValueIsNothing()
        ' Runs the same steps for both case modes of the index.
        For Each insensitive In {False, True}
            Dim list As New ConcurrentIndexedCollection(Of Station)
            list.AddIndex("Name", insensitive)
            ' Name is Nothing here, so the index has to accept, and later remove, an entry with no
            ' key.
            Dim unnamed As New Station
            Assert.True(list.TryAdd(unnamed))
            Assert.True(list.TryAdd(New Station With {.Name = "Studio A"}))
            ' Removing the keyless item must leave the named item's entry intact, as the next line
            ' checks.
            Assert.True(list.TryRemove(unnamed))
            Assert.Equal("Studio A", DirectCast(list.FindItemByIndex("Name", "Studio A"), Station).Name)
        Next
    End Sub

    ''' <summary>
    ''' Vetoes only additions of the string "dup"; every other change passes uncancelled.
    ''' </summary>
    Private Sub RefuseDuplicate(sender As Object, e As IConcurrentCollectionChangingEventArgs)
        ' Typed as 005/006 type their handlers, so the args must implement this interface too.
        If e.ListChangingType = ListChangingType.ItemAdded AndAlso CStr(e.ChangingItem) = "dup" Then e.Cancel()
    End Sub

    <Fact>
    Public Sub BindingCollectionChangingCanCancelAndChangedFollows()
        Dim list As New ConcurrentBindingCollection(Of String)
        Dim changed As New List(Of ISACollectionChangedEventArgs)
        AddHandler list.CollectionChanging, AddressOf RefuseDuplicate
        AddHandler list.CollectionChanged, Sub(s, e) changed.Add(e)
        ' The cancelled add returns False and raises no changed event, which the count of 2 below
        ' confirms.
        Assert.False(list.TryAdd("dup"))
        ' The second argument reaches the changed event as OriginatingData.
        Assert.True(list.TryAdd("a", "origin"))
        Assert.True(list.TryRemove("a"))
        Assert.Empty(list)
        ' One event for adding "a" and one for removing it; none for the refused "dup".
        Assert.Equal(2, changed.Count)
        Assert.Equal(System.ComponentModel.ListChangedType.ItemAdded, changed(0).ListChangedType)
        Assert.Equal("a", changed(0).ChangedItem)
        Assert.Equal("origin", changed(0).OriginatingData)
        Assert.Equal(System.ComponentModel.ListChangedType.ItemDeleted, changed(1).ListChangedType)
    End Sub

    <Fact>
    Public Sub BindingQueueRemovesTheItemAskedForOnlyFromItsHead()
        Dim queue As New ConcurrentBindingQueue(Of String)
        Dim deleted As New List(Of Object)
        ' Only deletions are recorded, so the list shows exactly which items left the queue.
        AddHandler queue.CollectionChanged, Sub(s, e) If e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then deleted.Add(e.ChangedItem)
        queue.Enqueue("a")
        queue.Enqueue("b")
        ' "b" is queued but not at the head, so TryRemove refuses it and raises nothing.
        Assert.False(queue.TryRemove("b"))
        ' "a" is at the head, so it is dequeued and its deletion is reported.
        Assert.True(queue.TryRemove("a"))
        Assert.Equal({"b"}, queue.ToArray())
        Assert.Equal({"a"}, deleted)
    End Sub

    <Fact>
    Public Sub BindingCollectionCancelVetoesAnItemsPropertyChange()
        Dim list As New ConcurrentBindingCollection(Of Gauge)
        Dim g As New Gauge
        ' Add must hook the item's property notices so the collection can forward and veto them.
        list.Add(g)
        Dim changed As ISACollectionChangedEventArgs = Nothing
        ' Cancels item changes whose proposed value is above 10: 11 below is refused and 5 is not.
        AddHandler list.CollectionChanging, Sub(s, e) If e.ListChangingType = ListChangingType.ItemChanging AndAlso CInt(e.ProposedValue) > 10 Then e.Cancel()
        AddHandler list.CollectionChanged, Sub(s, e) changed = e
        g.Level = 11
        ' The veto reached the Gauge's own SetProperty, so its field keeps the initial 0.
        Assert.Equal(0, g.Level)
        ' A vetoed change produces no changed notice.
        Assert.Null(changed)
        g.Level = 5
        Assert.Equal(5, g.Level)
        Assert.Equal(System.ComponentModel.ListChangedType.ItemChanged, changed.ListChangedType)
        Assert.Same(g, changed.ChangedItem)
    End Sub

    <Fact>
    Public Sub BubblingCollectionForwardsWithItselfInThePath()
        Dim list As New BubblingNotifyingCollection(Of Gauge)(True)
        Dim g As New Gauge
        list.TryAdd(g)
        Dim seen As IBubblePropertyChangedEventArgs = Nothing
        AddHandler list.BubblePropertyChanged, Sub(s, e) seen = e
        ' A negative proposed value is cancelled through the collection's bubbling changing event.
        AddHandler list.BubblePropertyChanging, Sub(s, e) If CInt(e.ProposedValue) < 0 Then e.Cancel()
        g.Level = 3
        Assert.Equal("Level", seen.PropertyName)
        Assert.Equal(3, seen.CurrentValue)
        ' The path starts with the collection and ends with the item that changed, so one level of
        ' nesting gives a length of 2.
        Assert.Equal(2, seen.ObjectPath.Count)
        Assert.Same(list, seen.ObjectPath(0))
        Assert.Same(g, seen.ObjectPath(1))
        ' Cancelled by the handler above, so Level keeps 3.
        g.Level = -1
        Assert.Equal(3, g.Level)
        ' After removal the collection no longer listens to g, so a later change reaches no
        ' handler.
        list.TryRemove(g)
        seen = Nothing
        g.Level = 4
        Assert.Null(seen)
    End Sub

    <Fact>
    Public Sub SetPropertyRaisesChangingAndChangedAndHonoursCancel()
        Dim g As New Gauge
        Dim log As New List(Of String)
        ' Logs each changing notice with its current and proposed values, and cancels whenever 99
        ' is proposed.
        AddHandler g.PropertyChanging, Sub(s, e)
                                           log.Add(String.Format("changing {0} {1}->{2}", e.PropertyName, e.CurrentValue, e.ProposedValue))
                                           If CInt(e.ProposedValue) = 99 Then e.Cancel()
                                       End Sub
        AddHandler g.PropertyChanged, Sub(s, e) log.Add(String.Format("changed {0} {1}->{2}", e.PropertyName, e.ReplacedValue, e.CurrentValue))
        g.Level = 7
        g.Level = 99
        Assert.Equal(7, g.Level)
        ' The attempt to set 99 logs only its changing line: after a cancel no changed notice
        ' follows and the field keeps 7.
        Assert.Equal({"changing Level 0->7", "changed Level 0->7", "changing Level 7->99"}, log.ToArray())
    End Sub

    <Fact>
    Public Sub SetPropertySetsTheValueWhenNoEventFieldIsFound()
        ' The events here are named Changing and Changed, yet the new value must still be written.
        Dim g As New QuietGauge
        g.Level = 5
        Assert.Equal(5, g.Level)
    End Sub

    <Fact>
    Public Sub StringExtensionsWorkAsExtensions()
        ' Extension methods can be called on a Nothing reference, so this call does not throw.
        Dim nothingText As String = Nothing
        Assert.True(nothingText.IsNullOrEmpty)
        Assert.False("x".IsNullOrEmpty)
        Assert.Equal("'x'", "x".Surround("'"))
        ' In "a.b\.c" the dots sit at 1 and 4; the one at 4 follows a backslash and is skipped,
        ' leaving only 1.
        Assert.Equal({1}, "a.b\.c".GetInstancePositions(".", blockIfPrecededBy:="\").ToArray())
        Dim text As String = "a,b;c"
        ' Each listed character counts as a separator: ',' at 1 and ';' at 3 in "a,b;c".
        Dim positions As List(Of Integer) = text.GetInstancePositions({","c, ";"c})
        Assert.Equal({1, 3}, positions.ToArray())
        ' Splitting at those positions drops the separators, giving three parts.
        Assert.Equal({"a", "b", "c"}, text.SplitOnIndexes(positions).ToArray())
    End Sub

    <Fact>
    Public Sub LockHelpersRunTheActionOnlyWhenTheLockIsHad()
        Dim locker As New ReaderWriterLockSlim
        Dim value As Integer
        ' With no other holder the write lock is taken at once, the action runs, and True reports
        ' it.
        Assert.True(locker.TryDuringWriteLock(Sub() value = 1))
        Dim read As Integer
        ' The function's result comes back through the second argument: 1 + 1 gives 2.
        Assert.True(locker.TryDuringReadLock(Function() value + 1, read))
        Assert.Equal(2, read)
        ' held tells the test that the other thread owns the write lock; release lets that thread
        ' give it up.
        Dim held As New ManualResetEventSlim, release As New ManualResetEventSlim
        Dim holder As New Thread(Sub()
                                     locker.EnterWriteLock()
                                     held.Set()
                                     release.Wait()
                                     locker.ExitWriteLock()
                                 End Sub)
        holder.Start()
        ' Waits until the write lock is really held before the read attempt.
        held.Wait()
        ' With the write lock held elsewhere and 0 as the last argument, the read attempt returns
        ' False and the action does not run.
        Assert.False(locker.TryDuringReadLock(Sub() value = 3, 0))
        Assert.Equal(1, value)
        ' Lets the holder release the lock and finish, so no thread outlives the test while
        ' holding it.
        release.Set()
        holder.Join()
    End Sub

    <Fact>
    Public Sub NotifyingListAddNewUsesTheDefaultConstructor()
        Dim list As New NotifyingList(Of Station)
        ' AddNew builds the item with Station's parameterless constructor and appends it.
        Dim added As Station = list.AddNew()
        Assert.NotNull(added)
        Assert.Same(added, list(0))
    End Sub

    <Fact>
    Public Sub BubblingListUnhooksAnItemThatLeftWithoutRemoval()
        Dim list As New BubblingNotifyingList(Of Gauge)
        Dim g As New Gauge
        list.Add(g)
        ' After Clear the list still listens to g; its handlers come off only when g next reports
        ' a change.
        list.Clear()
        Dim resets As Integer
        ' Counts only Reset notices, the kind raised for an item the list no longer holds.
        AddHandler list.ListChanged, Sub(s, e) If e.ListChangedType = System.ComponentModel.ListChangedType.Reset Then resets += 1
        ' The first change finds the item gone: one reset for its changing and one for its
        ' changed notice, and both handlers are let go. The second change reaches the list no more.
        g.Level = 1
        g.Level = 2
        ' Both resets come from the first change; a third would mean the handlers were still
        ' attached.
        Assert.Equal(2, resets)
    End Sub

End Class
