' Wraps an IList(Of T) and raises ContentChanged after each change made through the wrapper, with
' ProcessAddition and ProcessRemoval as overridable hooks that run for items added or removed.
' Reads and enumeration pass straight through to the wrapped list. When built from an existing
' list, the wrapper shares that list rather than copying it, so changes made directly on that list
' raise no event.
Namespace Collections.Generic

    Public Class ListThatRaisesChangeEvent(Of T)
        Implements IList(Of T)

        Private m_BaseList As IList(Of T)

        Public Shared sm_Logger As NLog.Logger = _
            NLog.LogManager.GetLogger(GetType(ListThatRaisesChangeEvent(Of T)).FullName)

        Public Event ContentChanged As EventHandler(Of ListDataChangedEventArgs)
        Private Sub OnContentChanged()
            ' Raised synchronously on the calling thread after the change, so handlers already see
            ' the new contents.
            RaiseEvent ContentChanged(Me, New ListDataChangedEventArgs())
        End Sub

        Public Sub New()
            m_BaseList = New List(Of T)
        End Sub

        Public Sub New(listData As IList(Of T))
            ' Keeps the reference; no copy is made.
            m_BaseList = listData
        End Sub

        ''' <summary>
        ''' Empty hook for subclasses; for additions it runs after the item is in the list.
        ''' </summary>
        Protected Overridable Sub ProcessAddition(ByVal item As T)
        End Sub

        ''' <summary>
        ''' Empty hook; for Remove and the indexer it runs while the old item is still in the list.
        ''' </summary>
        Protected Overridable Sub ProcessRemoval(ByVal item As T)
        End Sub

        Public Overridable Sub Add(item As T) Implements System.Collections.Generic.ICollection(Of T).Add
            Me.m_BaseList.Add(item)
            ProcessAddition(item)
            OnContentChanged()
        End Sub

        Public Overridable Function Remove(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
            ' The hook runs even when the item isn't present and Remove returns False; the event
            ' is raised only when something was actually removed.
            ProcessRemoval(item)
            Dim Removed As Boolean = Me.m_BaseList.Remove(item)
            If Removed Then
                OnContentChanged()
            End If
            Return Removed
        End Function

        Public Overridable Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
            ' No ProcessRemoval runs for the cleared items, and the event fires even when the list
            ' was already empty.
            Me.m_BaseList.Clear()
            OnContentChanged()
        End Sub

        Public Function Contains(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
            Return Me.m_BaseList.Contains(item)
        End Function

        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
            Me.m_BaseList.CopyTo(array, arrayIndex)
        End Sub

        Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of T).Count
            Get
                Return Me.m_BaseList.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return Me.m_BaseList.GetEnumerator
        End Function

        Public Function IndexOf(item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
            Return Me.m_BaseList.IndexOf(item)
        End Function

        Public Sub Insert(index As Integer, item As T) Implements System.Collections.Generic.IList(Of T).Insert
            Me.m_BaseList.Insert(index, item)
            ProcessAddition(item)
            OnContentChanged()
        End Sub

        Default Public Property Item(index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
            Get
                Return Me.m_BaseList(index)
            End Get
            Set(value As T)
                ' The old value gets the removal hook and the new value the addition hook, in that
                ' order, followed by one event; an out-of-range index throws here before any hook
                ' runs.
                ProcessRemoval(Me.m_BaseList(index))
                Me.m_BaseList(index) = value
                ProcessAddition(value)
                OnContentChanged()
            End Set
        End Property


        Public Sub RemoveAt(index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
            ' An out-of-range index throws here, before any hook or event.
            Dim RemovedItem As T = Me.m_BaseList(index)
            ' A Nothing element skips the removal hook, but it is still removed and the event is
            ' still raised.
            If RemovedItem IsNot Nothing Then
                ProcessRemoval(RemovedItem)
            End If

            Me.m_BaseList.RemoveAt(index)
            OnContentChanged()
        End Sub

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.m_BaseList.GetEnumerator
        End Function
    End Class


End Namespace
