' Fixed IAsyncResult whose four values are supplied once to the constructor and exposed read-only;
' nothing in the class updates them, so a result created with isCompleted False keeps reporting
' False. The wait handle is whatever the caller passes, and this class neither signals nor
' disposes it.
Imports System.Threading
Public Class SimpleAsyncResult
    Implements IAsyncResult

    Private m_AsyncState As Object
    Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
        Get
            Return Me.m_AsyncState
        End Get
    End Property

    ''' <summary>
    ''' Holds Nothing if the caller passed Nothing; the property returns it unchanged.
    ''' </summary>
    Private m_AsyncWaitHandle As WaitHandle
    Public ReadOnly Property AsyncWaitHandle() As WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            Return Me.m_AsyncWaitHandle
        End Get
    End Property

    Private m_CompletedSynchronously As Boolean
    Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            Return Me.m_CompletedSynchronously
        End Get
    End Property

    Private m_IsCompleted As Boolean
    Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
        Get
            Return Me.m_IsCompleted
        End Get
    End Property


    Public Sub New(asyncState As Object, asyncWaitHandle As WaitHandle, completedSynchronously As Boolean, isCompleted As Boolean)
        Me.m_AsyncState = asyncState
        Me.m_AsyncWaitHandle = asyncWaitHandle
        Me.m_CompletedSynchronously = completedSynchronously
        Me.m_IsCompleted = isCompleted
    End Sub

End Class
