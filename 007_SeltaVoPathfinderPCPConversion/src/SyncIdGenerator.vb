' Hands out transaction ids that cycle within a fixed range under a write lock, so concurrent
' callers never receive the same step.
Imports System.Threading

Public Class SyncIdGenerator

    Public Sub New(baseId As Integer,
                   maxIncrement As Integer)
        ' A timeout of -1 waits without limit, so the lock is always taken.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_BaseId = baseId
            m_CurrentId = baseId
            m_MaxIncrement = maxIncrement
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    Private m_BaseId As Integer

    Private m_CurrentId As Integer

    Private m_ThreadLocker As ReaderWriterLockSlim = New ReaderWriterLockSlim

    Private m_MaxIncrement As Integer

    Public Function GetNewSyncTxid() As Integer
        Dim returnValue As Integer = 0
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_CurrentId = m_CurrentId + 1
            ' Ids rise from base plus one, and after the maximum they wrap to the base itself.
            ' With base 100 and increment 3, the sequence is 101, 102, 103, 100, 101.
            If m_CurrentId > (m_BaseId + m_MaxIncrement) Then
                m_CurrentId = m_BaseId
            End If
            returnValue = m_CurrentId
            m_ThreadLocker.ExitWriteLock()
        End If
        Return returnValue
    End Function

End Class
