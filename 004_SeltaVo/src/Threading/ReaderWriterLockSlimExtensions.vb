Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Threading
    ''' <summary>
    ''' Each helper returns False and skips the action when the lock is not obtained within the
    ''' timeout. The timeout is in milliseconds, and Timeout.Infinite (-1) waits without limit.
    ''' </summary>
    Public Module ReaderWriterLockSlimExtensions

        ''' <summary>
        ''' Performs the action returning whether or not the lock was acquired in the given time
        ''' If it was not acquired, the action is not performed
        ''' </summary>
        ''' <param name="threadLocker">The threadLocker to attempt to aquire a ReadLock</param>
        ''' <param name="action">The action to perform if ReadLock can be acquired</param>
        ''' <param name="timeout">The interval to wait for 1) the entry of a lock and 2) the corresponding exit of a lock</param>
        <Diagnostics.DebuggerStepThrough()>
        <Extension()>
        Public Function TryDuringReadLock(ByRef threadLocker As ReaderWriterLockSlim, ByVal action As Action, Optional ByVal timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
            ' TryEnterReadLock throws if this thread already holds the lock and the lock was not
            ' created with recursion allowed.
            If threadLocker.TryEnterReadLock(timeout) Then
                Try
                    action.Invoke()
                Finally
                    threadLocker.ExitReadLock()
                    ' The function result stays at its default of False unless this line runs.
                    TryDuringReadLock = True
                End Try
            End If
        End Function

        ''' <summary>
        ''' Performs the action returning whether or not the lock was acquired in the given time
        ''' If it was not acquired, the action is not performed
        ''' </summary>
        ''' <param name="threadLocker">The threadLocker to attempt to aquire a WriteLock</param>
        ''' <param name="action">The action to perform if WriteLock can be acquired</param>
        ''' <param name="timeout">The interval to wait for 1) the entry of a lock and 2) the corresponding exit of a lock</param>
        <Diagnostics.DebuggerStepThrough()>
        <Extension()>
        Public Function TryDuringWriteLock(ByRef threadLocker As ReaderWriterLockSlim, ByVal action As Action, Optional ByVal timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
            If threadLocker.TryEnterWriteLock(timeout) Then
                Try
                    action.Invoke()
                Finally
                    threadLocker.ExitWriteLock()
                    TryDuringWriteLock = True
                End Try
            End If
        End Function

        ''' <summary>
        ''' Performs the action returning whether or not the lock was acquired in the given time
        ''' If it was not acquired, the action is not performed
        ''' </summary>
        ''' <param name="threadLocker">The threadLocker to attempt to aquire a ReadLock</param>
        ''' <param name="action">The action to perform if ReadLock can be acquired</param>
        ''' <param name="timeout">The interval to wait for 1) the entry of a lock and 2) the corresponding exit of a lock</param>
        <Diagnostics.DebuggerStepThrough()>
        <Extension()>
        Public Function TryDuringReadLock(Of T)(ByRef threadLocker As ReaderWriterLockSlim, ByVal action As Func(Of T), ByRef actionResult As T, Optional ByVal timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
            ' If the lock is not obtained, actionResult is left exactly as the caller passed it.
            If threadLocker.TryEnterReadLock(timeout) Then
                Try
                    actionResult = action.Invoke()
                Finally
                    threadLocker.ExitReadLock()
                    TryDuringReadLock = True
                End Try
            End If
        End Function

        ''' <summary>
        ''' Performs the action returning whether or not the lock was acquired in the given time
        ''' If it was not acquired, the action is not performed
        ''' </summary>
        ''' <param name="threadLocker">The threadLocker to attempt to aquire a WriteLock</param>
        ''' <param name="action">The action to perform if WriteLock can be acquired</param>
        ''' <param name="timeout">The interval to wait for 1) the entry of a lock and 2) the corresponding exit of a lock</param>
        <Diagnostics.DebuggerStepThrough()>
        <Extension()>
        Public Function TryDuringWriteLock(Of T)(ByRef threadLocker As ReaderWriterLockSlim, ByVal action As Func(Of T), ByRef actionResult As T, Optional ByVal timeout As Integer = System.Threading.Timeout.Infinite) As Boolean
            ' If the lock is not obtained, actionResult keeps its incoming value and the function
            ' returns False.
            If threadLocker.TryEnterWriteLock(timeout) Then
                Try
                    actionResult = action.Invoke()
                Finally
                    ' Exits the write lock before True is recorded. If the action throws, it still
                    ' exits and the exception propagates.
                    threadLocker.ExitWriteLock()
                    TryDuringWriteLock = True
                End Try
            End If
        End Function

    End Module
End Namespace
