Imports System.Collections.Concurrent

''' <summary>
''' Stores each item inside its own BoxValue; callers only ever see unwrapped values of T.
''' </summary>
Public Class ConcurrentBoxedQueue(Of T)
    Dim m_Queue As New ConcurrentQueue(Of BoxValue(Of T))()

    ''' <summary>
    ''' Returns the number of items in the queue
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            ' A point-in-time value; other threads may change the queue right after it is read.
            Return m_Queue.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the queue is empty
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return m_Queue.IsEmpty
        End Get
    End Property

    Public Sub Enqueue(value As T)
        m_Queue.Enqueue(New BoxValue(Of T)(value))
    End Sub

    Public Function TryDequeue(ByRef value As T) As Boolean
        Dim result As Boolean
        Dim MsgBox As BoxValue(Of T) = Nothing
        'Dequeue message if able
        result = m_Queue.TryDequeue(MsgBox)
        'If we dequeue one, unbox it
        If result AndAlso MsgBox IsNot Nothing Then
            value = MsgBox.Value
            ' The box is emptied once its value is taken, so it no longer references the item.
            MsgBox.Clear()
        Else
            ' On failure value becomes the default of T, so callers must check the result.
            value = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Unlike TryDequeue, the item stays queued and its box is not cleared.
    ''' </summary>
    Public Function TryPeek(ByRef value As T) As Boolean
        Dim result As Boolean
        Dim MsgBox As BoxValue(Of T) = Nothing
        result = m_Queue.TryPeek(MsgBox)
        If result AndAlso MsgBox IsNot Nothing Then
            value = MsgBox.Value
        Else
            value = Nothing
        End If
        Return result
    End Function

End Class
