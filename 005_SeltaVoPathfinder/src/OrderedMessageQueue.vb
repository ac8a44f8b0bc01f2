Imports System.Threading

''' <summary>
''' Hands items to ProcessMessage one at a time, in the order they were added, on a worker thread.
''' A failing handler is logged through GenerateErrorLog and the next item goes on.
''' </summary>
Public MustInherit Class OrderedMessageQueue(Of T)

    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(OrderedMessageQueue(Of T)).FullName)

    Private ReadOnly m_Queue As New Queue(Of T)
    Private m_Processing As Boolean

    Public Event ProcessMessage As EventHandler(Of OrderedMessageQueueProcessMessageEventArgs(Of T))

    Public Sub Add(item As T)
        Dim startWorker As Boolean = False
        SyncLock m_Queue
            m_Queue.Enqueue(item)
            If Not m_Processing Then
                m_Processing = True
                startWorker = True
            End If
        End SyncLock
        If startWorker Then ThreadPool.QueueUserWorkItem(AddressOf ProcessQueue)
    End Sub

    Private Sub ProcessQueue(state As Object)
        Do
            Dim item As T
            SyncLock m_Queue
                If m_Queue.Count = 0 Then
                    m_Processing = False
                    Exit Do
                End If
                item = m_Queue.Dequeue()
            End SyncLock
            Try
                RaiseEvent ProcessMessage(Me, New OrderedMessageQueueProcessMessageEventArgs(Of T)(item))
            Catch ex As Exception
                GenerateErrorLog(item, ex)
            End Try
        Loop
    End Sub

    Protected MustOverride Sub GenerateErrorLog(toProcess As T, ex As Exception)

End Class
