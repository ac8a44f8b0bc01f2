' Keeps a set of poll items and one threading timer whose period follows the fastest item's rate.
' Collection change handlers recompute that period: adds and edits can only shorten it, deletes
' and resets rescan every item, and an empty set leaves a single tick and no repeats. On each tick
' the callback gathers every item whose rate has elapsed since its last poll and raises
' PollCommand for each. The callback does not call Polled itself, so an item stays due until its
' LastPolled moves.
Imports SeltaVo.Extensions.SeltaVo
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Threading
Public Class PollCommandTimer

    Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
    Private WithEvents m_PollItems As ConcurrentBindingCollection(Of PollCommandItem)
    Private m_PollTimer As System.Threading.Timer
    Private m_PollRate As TimeSpan

    ''' <summary>
    ''' Stands in for changed items that are not PollCommandItems; its zero rate would otherwise
    ''' look fastest, so the add and edit path skips it by value equality.
    ''' </summary>
    Public Shared ReadOnly EmptyPollCommand As New PollCommandItem("", TimeSpan.FromSeconds(0))
    Public ReadOnly Property PollItems As IConcurrentCollection(Of PollCommandItem)
        Get
            Return m_PollItems
        End Get
    End Property

    Public Event PollCommand As EventHandler(Of PollCommandEventArgs)

    Private Overloads Sub OnPollCommand(ByVal e As PollCommandEventArgs)
        RaiseEvent PollCommand(Me, e)
    End Sub


    Public Sub New()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then

            m_PollItems = New ConcurrentBindingCollection(Of PollCommandItem)
            ' The timer is created without a due time or period and fires only once a change
            ' handler calls Change.
            m_PollTimer = New System.Threading.Timer(AddressOf m_PollTimer_Callback)
            ' MaxValue means no period has been chosen yet, so the first added item's rate always
            ' becomes the period.
            m_PollRate = TimeSpan.MaxValue
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Private Sub m_PollItems_CollectionChangedd(sender As Object, e As IConcurrentCollectionChangedEventArgs) _
        Handles m_PollItems.CollectionChanged
        If e.ChangedItem Is Nothing Then Exit Sub
        Dim changedItem = TryCast(e.ChangedItem, PollCommandItem)
        changedItem = If(changedItem IsNot Nothing, changedItem, EmptyPollCommand)
        Dim changed As Boolean = False
        Select Case e.ListChangedType
            Case System.ComponentModel.ListChangedType.ItemAdded
                GoTo Answer
            Case System.ComponentModel.ListChangedType.ItemChanged
                GoTo Answer
            Case System.ComponentModel.ListChangedType.Reset
                GoTo Reset
            Case System.ComponentModel.ListChangedType.ItemDeleted
                GoTo Reset
            Case Else
                GoTo Done
        End Select

Answer:
        ' Adds and edits only lower the period: a slower item, or an edit that raises a rate,
        ' leaves the period unchanged until a delete or reset rescans the set.
        Dim current As TimeSpan
        m_ThreadLocker.TryDuringReadLock(Function() m_PollRate, current, _
                                         System.Threading.Timeout.Infinite)
        If changedItem <> EmptyPollCommand AndAlso _
           changedItem.PollRate < current Then
            current = changedItem.PollRate
            changed = True
        End If

        GoTo Done
Reset:
        changed = True
        current = TimeSpan.MaxValue
        If m_PollItems.Count > 0 Then
            Dim item As PollCommandItem
            For Each item In m_PollItems
                If item.PollRate < current Then current = item.PollRate
            Next
        Else
            ' A period of -1 ms is the timer's infinite period, so the empty set gets one
            ' immediate tick and then stops, and the stored rate goes back to MaxValue.
            current = TimeSpan.FromMilliseconds(-1)
        End If
Done:

        If changed Then
            ' A due time of zero makes every period change fire a tick at once.
            m_PollTimer.Change(TimeSpan.FromSeconds(0), current)
            m_ThreadLocker.TryDuringWriteLock(New Action(Sub() m_PollRate = If(current < TimeSpan.Zero, TimeSpan.MaxValue, current)), _
                                              System.Threading.Timeout.Infinite)
        End If

    End Sub

    Private Sub m_PollItems_CollectionChanging(sender As Object, e As IConcurrentCollectionChangingEventArgs) _
        Handles m_PollItems.CollectionChanging

        If e.ListChangingType = ComponentModel.ListChangingType.ItemAdded Then
            If e.ChangingItem Is Nothing Then Exit Sub

            Dim changingItem = TryCast(e.ChangingItem, PollCommandItem)
            Dim valueChanged As Boolean = False
            If changingItem IsNot Nothing Then
                ' Cancels the add when the collection already reports containing the item.
                If m_PollItems.Contains(changingItem) Then valueChanged = True
            End If
            If valueChanged Then e.Cancel()
        End If
    End Sub


    Private Sub m_PollTimer_Callback(state As Object)
        Dim commands = New List(Of String)
        Dim item As PollCommandItem
        For Each item In m_PollItems
            ' Commands are gathered during the enumeration and raised afterwards, so handlers run
            ' outside the loop over the items.
            If item.LastPolled + item.PollRate < DateTimeOffset.Now Then commands.Add(item.PollCommand)
        Next
        If commands.Count > 0 Then
            Dim singleCommand As String
            For Each singleCommand In commands
                OnPollCommand(New PollCommandEventArgs(singleCommand))
            Next
        End If

    End Sub

End Class
