' Wraps one SQLite database file and runs every statement on a single background worker thread
' that owns the shared connection and one reusable command. Callers wrap a statement in a
' DataTransaction, put it on a priority or normal queue, and signal an AutoResetEvent; the worker
' drains priority items first, groups consecutive normal writes into one SQLite transaction,
' stores each outcome as a DataReturn keyed by Guid, and sets the caller's ManualResetEvent. Sync
' methods block on that event and then remove their own result, while async inserts leave results
' that a one-minute timer purges after five minutes. A ReaderWriterLockSlim guards the flags and
' connection, SetDatabasePath (directly or through the path constructor) must succeed before any
' query method will run, and Dispose stops the worker. The shared CreateDatabase overloads create
' and optionally seed a file on their own short-lived connection, independent of any instance.
Imports System.IO
Imports Mono.Data.Sqlite

Public Class DatabaseAccess
    Implements IDisposable

    ''' <summary>
    ''' Minutes a result may wait in m_DataReturnList before the cleanup timer drops it; the test is
    ''' strictly greater, so an entry 5.01 minutes old is removed and one exactly 5 minutes old
    ''' survives until the next sweep.
    ''' </summary>
    Private Const DATA_RETURN_CLEANUP_TIME As Integer = 5

    ''' <summary>
    ''' Enabled by SetDatabasePath with a 60000 ms interval and disabled in TearDownDataAccess, so
    ''' sweeps only happen while the engine runs.
    ''' </summary>
    Private WithEvents m_CleanupTimer As Timers.Timer
    ''' <summary>
    ''' Every TryEnter call passes -1, which waits without limit, so each guarded block runs once
    ''' the lock is acquired rather than being skipped on a timeout.
    ''' </summary>
    Private m_ThreadLocker As System.Threading.ReaderWriterLockSlim
    Private m_AsyncDataThread As System.Threading.Thread
    ''' <summary>
    ''' Wakes the worker; because a Set that arrives before WaitOne leaves the event signalled, an
    ''' enqueue that lands after the worker's last queue check still wakes it on its next WaitOne.
    ''' </summary>
    Private m_AsyncDataReset As System.Threading.AutoResetEvent
    Private m_AsyncTransactionQueue As ConcurrentBoxedQueue(Of DataTransaction)
    ''' <summary>
    ''' Items here are drained completely before each single item from m_AsyncTransactionQueue, and
    ''' each one runs after any open write batch has been committed.
    ''' </summary>
    Private m_AsyncTransactionQueuePriority As ConcurrentBoxedQueue(Of DataTransaction)
    Private m_AsyncDataThreadCancel As Boolean
    ''' <summary>
    ''' Written only by the worker, emptied by GetReturnedData (one fetch per UID) and by the
    ''' cleanup timer, so results nobody collects eventually disappear.
    ''' </summary>
    Private m_DataReturnList As Concurrent.ConcurrentDictionary(Of Guid, DataReturn)
    ''' <summary>
    ''' Set True by the worker as its last act; TearDownDataAccess polls it to know the worker has
    ''' stopped using the connection and command.
    ''' </summary>
    Private m_CanClose As Boolean
    ''' <summary>
    ''' True only between a successful SetDatabasePath and a teardown or failed path change; the
    ''' sync query methods throw and InsertAsync returns False while it is False.
    ''' </summary>
    Private m_DataEngineRunning As Boolean

    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(DatabaseAccess).FullName)

    ''' <summary>
    ''' One queued unit of work; being a Structure, the queue holds its own copy, but Parameters and
    ''' FinishedSignal are references still shared with the caller.
    ''' </summary>
    Private Structure DataTransaction
        Public SQLStatement As String
        Public FinishedSignal As System.Threading.ManualResetEvent
        Public IsPriority As Boolean
        Public UID As Guid
        Public IsRead As Boolean
        Public IsScalar As Boolean
        Public Parameters As List(Of KeyValuePair(Of String, Object))
        ''' <summary>
        ''' Leaves every field but UID at its default (no statement, no signal, not priority, not
        ''' read), so callers must fill SQLStatement and IsRead before enqueueing.
        ''' </summary>
        Public Sub New(id As Guid)
            UID = id
        End Sub
        Public Sub New(sqlNonReadStatement As String)
            SQLStatement = sqlNonReadStatement
            UID = Guid.NewGuid
            FinishedSignal = Nothing
            IsPriority = False
            IsRead = False
            IsScalar = False
        End Sub
    End Structure
    ''' <summary>
    ''' Outcome of one transaction: Succeeded defaults to False and ReturnedData stays Nothing for
    ''' writes, so a missing or failed result reads as a failure.
    ''' </summary>
    Public Structure DataReturn
        Public UID As Guid
        Public ReturnedData As Data.DataSet
        Public Executed As DateTimeOffset
        Public Succeeded As Boolean
    End Structure

#Region "Constructors"
    Private m_DatabasePath As FileInfo

    Private m_Connection As SqliteConnection
    ''' <summary>
    ''' Builds the queues, lock, timer and an unstarted worker, but opens no connection; the engine
    ''' counts as not running until SetDatabasePath starts the worker.
    ''' </summary>
    Public Sub New()
        m_ThreadLocker = New System.Threading.ReaderWriterLockSlim
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Connection = New SqliteConnection
            m_AsyncDataThread = New System.Threading.Thread(AddressOf Me.ProcessAsyncDataTransactions)
            m_AsyncDataThread.Name = "ProcessAsyncDataTransactions"
            m_AsyncDataReset = New System.Threading.AutoResetEvent(False)
            m_AsyncTransactionQueue = New ConcurrentBoxedQueue(Of DataTransaction)
            m_AsyncTransactionQueuePriority = New ConcurrentBoxedQueue(Of DataTransaction)
            m_AsyncDataThreadCancel = False
            m_DataReturnList = New Concurrent.ConcurrentDictionary(Of Guid, DataReturn)
            m_CanClose = False
            m_CleanupTimer = New Timers.Timer
            m_DataEngineRunning = False
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    ''' <summary>
    ''' Any exception from SetDatabasePath, including its own missing-file exception, is replaced by
    ''' an Exception with a fixed message; only a Nothing path yields the ArgumentNullException
    ''' below.
    ''' </summary>
    Public Sub New(dataPath As FileInfo)
        Me.New()
        If dataPath IsNot Nothing Then
            Try
                SetDatabasePath(dataPath)
            Catch ex As Exception
                Throw New Exception("Invalid or non-existant database path")
            End Try
        Else
            Throw New ArgumentNullException("dataPath cannot be null")
        End If
    End Sub
#End Region

#Region "WorkerCalls"
    ''' <summary>
    ''' Read by the worker at the top of each outer loop pass; set True only by TearDownDataAccess
    ''' and reset by SetDatabasePath when a fresh worker is created.
    ''' </summary>
    Private Property AsyncDataThreadCancel As Boolean
        Get
            Dim l_Output As Boolean = False
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                l_Output = m_AsyncDataThreadCancel
                m_ThreadLocker.ExitReadLock()
            End If
            Return l_Output
        End Get
        Set(value As Boolean)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_AsyncDataThreadCancel = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Public ReadOnly Property DataEngineRunning As Boolean
        Get
            Dim l_Out As Boolean = False
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                l_Out = m_DataEngineRunning
                m_ThreadLocker.ExitReadLock()
            End If
            Return l_Out
        End Get
    End Property

    ''' <summary>
    ''' Stops the engine in a fixed order: mark not running so new sync calls throw, stop the timer,
    ''' cancel and wake the worker, wait until it reports it has finished, drop stored results, then
    ''' close the connection.
    ''' </summary>
    Private Sub TearDownDataAccess()
        Dim l_WasRunning As Boolean = False
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            l_WasRunning = m_DataEngineRunning
            m_DataEngineRunning = False
            m_CleanupTimer.Enabled = False
            m_ThreadLocker.ExitWriteLock()
        End If
        ' Only a running engine has a live worker that will ever set m_CanClose, so waiting is
        ' skipped otherwise to avoid looping forever.
        If l_WasRunning Then
            ' Set before waking the worker, so the worker, which finishes draining both queues
            ' before it reaches WaitOne, sees the flag as soon as WaitOne returns and leaves its
            ' loop.
            AsyncDataThreadCancel = True

            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    m_AsyncDataReset.Set()
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_TearDownDataAccess Error:" & ex.Message)
                End Try
                m_ThreadLocker.ExitWriteLock()
            End If

            Dim l_CanClose As Boolean
            Do
                System.Threading.Thread.Sleep(10) 'life saver here, otherwise the read lock is held constantly and the wait will wait forever.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    l_CanClose = m_CanClose
                    m_ThreadLocker.ExitReadLock()
                End If
            Loop Until l_CanClose
        End If

        ' A fresh dictionary replaces the cleared one, so results stored by the stopped worker are
        ' not visible to the next engine started on this instance.
        m_DataReturnList.Clear()
        m_DataReturnList = New Concurrent.ConcurrentDictionary(Of Guid, DataReturn)

        ' Closing only after m_CanClose is True means the worker has already disposed its command
        ' and no statement is running on the connection.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                If m_Connection.State <> ConnectionState.Closed Then m_Connection.Close()
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_TearDownDataAccessB Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

    End Sub
#End Region

#Region "Async"
    ''' <summary>
    ''' Queues first and signals afterwards, so when the worker wakes the item is already countable
    ''' and its loop condition picks it up.
    ''' </summary>
    Private Sub EnqueueAsyncDataTransaction(asyncTransaction As DataTransaction)
        If asyncTransaction.IsPriority Then
            m_AsyncTransactionQueuePriority.Enqueue(asyncTransaction)
        Else
            m_AsyncTransactionQueue.Enqueue(asyncTransaction)
        End If

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                m_AsyncDataReset.Set()
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_EnqueueAsyncDataTransaction Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    Private Function AsyncTransactionCount(isPriority As Boolean) As Integer
        Dim l_Output As Integer = -1
        If isPriority Then
            l_Output = m_AsyncTransactionQueuePriority.Count
        Else
            l_Output = m_AsyncTransactionQueue.Count
        End If
        Return l_Output
    End Function
    ''' <summary>
    ''' Worker body: opens the connection on this thread if closed, reuses one SqliteCommand for
    ''' every statement, and loops until AsyncDataThreadCancel is True, sleeping on m_AsyncDataReset
    ''' whenever both queues are empty.
    ''' </summary>
    Private Sub ProcessAsyncDataTransactions()

        sm_Logger.Trace("DatabaseAccess ProcessAsyncDataTransactions Thread Starting")

        Dim l_CurrentTrans As New DataTransaction
        ' Reset to the default value; TryDequeue overwrites it with each dequeued item.
        l_CurrentTrans = Nothing

        Dim l_Command As SqliteCommand = Nothing
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                ' The path comes from m_DatabasePath, which SetDatabasePath assigned under the
                ' same write lock before starting this thread.
                If m_Connection.State = ConnectionState.Closed Then
                    m_Connection.ConnectionString = "Data Source=" & m_DatabasePath.ToString & ";"
                    m_Connection.Open()
                End If
                ' If opening fails, l_Command stays Nothing: writes are then skipped with
                ' Succeeded False, and reads fail inside the outer Try below and also return
                ' Succeeded False.
                l_Command = m_Connection.CreateCommand
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_ProcessAsyncDataTransactions Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        Dim l_MyTransaction As SqliteTransaction = Nothing
        Dim l_TransactionOngoing As Boolean
        ' Runs one transaction and always stores its DataReturn before setting FinishedSignal, so
        ' a caller woken by the signal finds its result already in m_DataReturnList.
        Dim InternalProcessAsyncDataTransaction As Action(Of DataTransaction) =
            Sub(l_Trans As DataTransaction)
                Dim l_DS As New DataSet

                Dim l_Return As New DataReturn
                l_Return.UID = l_Trans.UID

                ' Write path: no DataSet is attached, so ReturnedData stays Nothing and only
                ' Succeeded reports the outcome.
                If Not l_Trans.IsRead Then
                    If l_Command IsNot Nothing Then
                        If l_Trans.SQLStatement IsNot Nothing Then
                            ' The command is shared by every transaction, so parameters from the
                            ' previous statement must be cleared before the new ones are bound by
                            ' name.
                            l_Command.Parameters.Clear()
                            l_Command.CommandText = l_Trans.SQLStatement
                            If l_Trans.Parameters IsNot Nothing AndAlso l_Trans.Parameters.Count > 0 Then
                                For Each KVP In l_Trans.Parameters
                                    l_Command.Parameters.AddWithValue(KVP.Key, KVP.Value)
                                Next
                            End If
                            Try
                                l_Command.ExecuteNonQuery()
                                l_Return.Succeeded = True
                            Catch ex As Exception
                                l_Return.Succeeded = False
                                sm_Logger.Error("Sqlite error - " & l_Trans.SQLStatement)
                                sm_Logger.Error(ex.Message)
                            End Try
                        Else
                            sm_Logger.Log(NLog.LogLevel.Error, "Empty Transaction statement")
                        End If
                    End If
                Else
                    ' Read path: the command is prepared under a read lock, but Fill runs after
                    ' the lock is released so a long query does not hold it.
                    Try
                        Dim l_Adapter As SqliteDataAdapter = Nothing
                        If m_ThreadLocker.TryEnterReadLock(-1) Then
                            Try
                                l_Command.Parameters.Clear()
                                l_Command.CommandText = l_Trans.SQLStatement
                                If l_Trans.Parameters IsNot Nothing AndAlso l_Trans.Parameters.Count > 0 Then
                                    For Each KVP In l_Trans.Parameters
                                        l_Command.Parameters.AddWithValue(KVP.Key, KVP.Value)
                                    Next
                                End If
                                ' The adapter wraps the shared command, so Fill executes the text
                                ' and parameters just assigned.
                                l_Adapter = New SqliteDataAdapter(l_Command)
                            Catch ex As Exception
                                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_ProcessAsyncDataTransactionsB Error:" & ex.Message)
                            End Try
                            m_ThreadLocker.ExitReadLock()
                        End If

                        If l_Adapter IsNot Nothing Then
                            Try
                                ' Fill adds one table per result set; InsertSyncReturnRow relies
                                ' on its appended SELECT landing in table 0 with a RecordID
                                ' column.
                                l_Adapter.Fill(l_DS)
                                l_Return.Succeeded = True
                            Catch ex As Exception
                                sm_Logger.Error("Could not get Data - " & l_Trans.SQLStatement)
                                sm_Logger.Error(ex.Message)
                                l_Return.Succeeded = False
                                ' On failure, an empty DataSet is returned, so ReturnedData is
                                ' non-null with zero tables and the callers' Tables.Count > 0
                                ' checks reject it.
                                l_DS = New Data.DataSet
                            End Try

                            l_Return.ReturnedData = l_DS
                            l_Adapter.Dispose()
                        End If
                    Catch ex As Exception
                        l_Return.Succeeded = False
                        sm_Logger.Error("Sqlite error - " & l_Trans.SQLStatement)
                        sm_Logger.Error(ex.Message)
                    End Try
                End If

                l_Return.Executed = DateTimeOffset.Now()
                ' Keys are fresh Guids from the callers, so TryAdd is not expected to meet an
                ' existing key.
                m_DataReturnList.TryAdd(l_Return.UID, l_Return)

                If l_Trans.FinishedSignal IsNot Nothing Then
                    l_Trans.FinishedSignal.Set()
                End If
            End Sub

        ' Ordering rule: all priority items run before each single normal item, and the priority
        ' queue is rechecked after every normal item. With P1 queued, N1 and N2 queued, and P2
        ' arriving while N1 runs, the order is P1, N1, P2, N2.
        Do While Not AsyncDataThreadCancel
            Do While AsyncTransactionCount(True) <> 0 OrElse AsyncTransactionCount(False) <> 0
                Do While AsyncTransactionCount(True) <> 0
                    If l_TransactionOngoing Then
                        ' Any batched normal writes are committed before a priority item runs, so
                        ' a priority read sees them and a priority write is not inside the batch.
                        l_MyTransaction.Commit()
                        l_TransactionOngoing = False
                    End If

                    If m_AsyncTransactionQueuePriority.TryDequeue(l_CurrentTrans) Then
                        InternalProcessAsyncDataTransaction(l_CurrentTrans)
                    End If
                Loop

                ' Takes just one normal item per pass so newly arrived priority items get in
                ' before the next one.
                If AsyncTransactionCount(False) > 0 AndAlso m_AsyncTransactionQueue.TryDequeue(l_CurrentTrans) Then
                    'We need a transaction for every non-read statement, otherwise
                    'every command takes 100x longer to save to disk.
                    If Not l_TransactionOngoing AndAlso Not l_CurrentTrans.IsRead Then
                        ' Consecutive writes share one SQLite transaction; a read commits the
                        ' batch first so it sees earlier writes. For W1, W2, R1, W3 the worker
                        ' begins, runs W1 and W2, commits, runs R1, begins, runs W3, and commits
                        ' below once the queues are empty.
                        l_MyTransaction = m_Connection.BeginTransaction()
                        l_TransactionOngoing = True
                    ElseIf l_TransactionOngoing AndAlso l_CurrentTrans.IsRead Then
                        l_MyTransaction.Commit()
                        l_TransactionOngoing = False
                    End If
                    InternalProcessAsyncDataTransaction(l_CurrentTrans)
                End If
            Loop
            ' A batch never stays open across WaitOne, so queued writes are committed as soon as
            ' both queues run dry; a failed statement inside a batch is only logged and the others
            ' still commit.
            If l_TransactionOngoing Then
                l_MyTransaction.Commit()
                l_TransactionOngoing = False
            End If
            m_AsyncDataReset.WaitOne()
        Loop

        ' Reached only after cancellation; the connection itself is closed later by
        ' TearDownDataAccess under the write lock.
        l_Command.Dispose()

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_CanClose = True
            m_ThreadLocker.ExitWriteLock()
        End If

        sm_Logger.Trace("DatabaseAccess ProcessAsyncDataTransactions Thread Ending")

    End Sub
    ''' <summary>
    ''' TryRemove makes each result retrievable once; an unknown or already-removed UID yields a
    ''' default DataReturn with Succeeded False and ReturnedData Nothing.
    ''' </summary>
    Private Function GetReturnedData(UID As Guid) As DataReturn
        Dim l_Output As DataReturn = Nothing
        If Not m_DataReturnList.TryRemove(UID, l_Output) Then
            l_Output = Nothing
        End If
        Return l_Output
    End Function
    ''' <summary>
    ''' Collects expired entries first and removes them in a second loop, so the dictionary is not
    ''' modified by this method while it is being enumerated.
    ''' </summary>
    Private Sub m_CleanupTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_CleanupTimer.Elapsed

        sm_Logger.Trace("DatabaseAccess Cleanup Timer Elapsed")

        Dim l_ExpiredTransactions As New List(Of DataReturn)

        For Each l_Data As DataReturn In m_DataReturnList.Values
            ' An Executed value equal to the default DateTimeOffset counts as expired at once;
            ' otherwise a result stored 6 minutes before the sweep gives 6 > 5 and is removed,
            ' which is where unread InsertAsync results end up.
            If l_Data.Executed = Nothing OrElse (DateTimeOffset.Now - l_Data.Executed).TotalMinutes > DATA_RETURN_CLEANUP_TIME Then
                l_ExpiredTransactions.Add(l_Data)
            End If
        Next

        For Each l_Data As DataReturn In l_ExpiredTransactions
            m_DataReturnList.TryRemove(l_Data.UID, l_Data)
        Next

    End Sub
#End Region

#Region "Sync"
    ''' <summary>
    ''' Tears down a running engine first, then, if the file exists, stores the path and starts a
    ''' worker that opens the connection; the file must already exist, so CreateDatabase has to run
    ''' first for a new database.
    ''' </summary>
    Public Sub SetDatabasePath(dataPath As FileInfo)
        Dim l_IsRunning As Boolean = False
        If m_ThreadLocker.TryEnterReadLock(-1) Then
            l_IsRunning = m_DataEngineRunning
            m_ThreadLocker.ExitReadLock()
        End If
        If l_IsRunning Then
            TearDownDataAccess()
        End If

        If dataPath IsNot Nothing AndAlso dataPath.Exists Then
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    ' 60000 ms gives one cleanup sweep per minute.
                    m_CleanupTimer.Interval = 60000
                    m_DatabasePath = dataPath
                    ' A worker that has run cannot be started again; a new one takes its place.
                    If m_AsyncDataThread.ThreadState <> System.Threading.ThreadState.Unstarted Then
                        m_AsyncDataThread = New System.Threading.Thread(AddressOf Me.ProcessAsyncDataTransactions)
                        m_AsyncDataThread.Name = "ProcessAsyncDataTransactions"
                        m_AsyncDataThreadCancel = False
                        m_CanClose = False
                    End If
                    ' Started while the write lock is held; the worker's first step waits for that
                    ' lock, so it opens the connection only after this method has set
                    ' m_DataEngineRunning and released the lock.
                    m_AsyncDataThread.Start()
                    m_CleanupTimer.Enabled = True
                    m_DataEngineRunning = True
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_SetDatabasePath Error:" & ex.Message)
                End Try
                m_ThreadLocker.ExitWriteLock()
            End If
        Else
            ' A rejected path leaves the engine not running, and any earlier engine was already
            ' torn down above, so the instance stays unusable until a valid path is set.
            If dataPath Is Nothing Then
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_DataEngineRunning = False
                    m_ThreadLocker.ExitWriteLock()
                End If
                Throw New ArgumentNullException("dataPath cannot be Nothing")
            ElseIf Not dataPath.Exists Then
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_DataEngineRunning = False
                    m_ThreadLocker.ExitWriteLock()
                End If
                Throw New Exception("dataPath does not exist")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Blocks until the worker has executed the statement and returns its Succeeded flag;
    ''' parameterList is stored by reference in the queued transaction, so it is read by the worker
    ''' while this call waits.
    ''' </summary>
    Public Function InsertSync(sqlQuery As String,
                                parameterList As List(Of KeyValuePair(Of String, Object)),
                                Optional isPriority As Boolean = False) As Boolean
        Dim l_Output As Boolean = False
        If DataEngineRunning Then
            Dim l_UID As Guid = Guid.NewGuid

            Dim l_Reset = New System.Threading.ManualResetEvent(False)

            Dim l_Trans As New DataTransaction(l_UID)
            Dim l_Return As New DataReturn
            l_Trans.FinishedSignal = l_Reset
            l_Trans.IsPriority = isPriority
            l_Trans.IsRead = False
            l_Trans.IsScalar = False
            l_Trans.SQLStatement = sqlQuery

            l_Trans.Parameters = parameterList
            EnqueueAsyncDataTransaction(l_Trans)
            ' Waits without a timeout; the worker sets this event once it has processed the
            ' transaction.
            l_Reset.WaitOne()
            l_Return = GetReturnedData(l_UID)
            l_Output = l_Return.Succeeded
        Else
            Throw New InvalidOperationException("Database Engine not running")
        End If
        Return l_Output
    End Function
    Public Function InsertSyncReturnRow(sqlQuery As String,
                                        tableName As String,
                                        parameters As List(Of KeyValuePair(Of String, Object)),
                                        Optional isPriority As Boolean = False) As DataReturn
        Dim l_Return As New DataReturn
        'Insert into tags (NAME)values(@name);SELECT last_insert_rowid() AS RecordID;
        Dim l_Query As String = sqlQuery.Trim
        ' Only statements that start with insert, ignoring case and leading spaces, get the
        ' suffix; any other text is sent as given.
        If l_Query.StartsWith("insert", StringComparison.OrdinalIgnoreCase) Then
            If l_Query.EndsWith(";") Then
                l_Query &= "SELECT last_insert_rowid() AS RecordID;"
            Else
                l_Query &= "; SELECT last_insert_rowid() AS RecordID;"
            End If
        End If

        If DataEngineRunning Then
            Dim l_UID As Guid = Guid.NewGuid
            Dim l_Trans As New DataTransaction(l_UID)
            Dim l_Reset As New System.Threading.ManualResetEvent(False)
            l_Trans.FinishedSignal = l_Reset
            l_Trans.IsPriority = isPriority
            ' Marked as a read so the worker runs it through Fill to get the RecordID row; this
            ' also commits any open write batch first.
            l_Trans.IsRead = True
            l_Trans.IsScalar = True
            l_Trans.SQLStatement = l_Query

            l_Trans.Parameters = parameters
            EnqueueAsyncDataTransaction(l_Trans)
            l_Reset.WaitOne()
            Dim l_Return1 = GetReturnedData(l_UID)
            If l_Return1.ReturnedData IsNot Nothing Then
                If l_Return1.ReturnedData.Tables.Count > 0 AndAlso l_Return1.ReturnedData.Tables(0).Rows.Count > 0 Then
                    ' The alias is RecordID but the lookup uses "RecordId"; DataColumnCollection
                    ' falls back to a case-insensitive match, so the column is still found.
                    Dim l_RecordID As String = l_Return1.ReturnedData.Tables(0).Rows(0).Item("RecordId").ToString
                    ' With no id, l_Return stays a default DataReturn with Succeeded False and no
                    ' data.
                    If Not String.IsNullOrEmpty(l_RecordID) Then
                        l_Return = QuerySync("SELECT * FROM " & tableName & " WHERE ROWID=" & l_RecordID, New List(Of KeyValuePair(Of String, Object)))
                    End If
                End If
            End If
        Else
            Throw New InvalidOperationException("Database Engine not running")
        End If
        Return l_Return
    End Function
    ''' <summary>
    ''' Fire-and-forget: returns True once the item is queued, not when or whether it succeeds; its
    ''' result is never fetched and is left for the cleanup timer. Unlike the sync methods, a
    ''' stopped engine is logged and reported as False instead of throwing.
    ''' </summary>
    Public Function InsertAsync(sqlQuery As String, parameters As List(Of KeyValuePair(Of String, Object)), Optional Priority As Boolean = False) As Boolean

        Dim l_Output As Boolean = True
        If DataEngineRunning Then
            Dim l_Trans As New DataTransaction(Guid.NewGuid)

            l_Trans.IsRead = False
            l_Trans.IsScalar = False
            l_Trans.IsPriority = Priority
            l_Trans.SQLStatement = sqlQuery
            l_Trans.Parameters = parameters
            EnqueueAsyncDataTransaction(l_Trans)
        Else
            sm_Logger.Log(NLog.LogLevel.Error, "Failed to Insert into database: Database not running")
            l_Output = False
        End If
        Return l_Output
    End Function
    Public Function QuerySync(sqlQuery As String, parameters As List(Of KeyValuePair(Of String, Object))) As DataReturn
        Dim l_Return As New DataReturn
        If DataEngineRunning Then
            Dim l_UID As Guid = Guid.NewGuid
            Dim l_Reset As New System.Threading.ManualResetEvent(False)
            Dim l_Trans As New DataTransaction(l_UID)

            l_Trans.FinishedSignal = l_Reset
            ' Always priority, so it runs ahead of normal items still waiting in the queue; a
            ' write queued earlier through InsertAsync without priority may not be visible to it
            ' yet.
            l_Trans.IsPriority = True
            l_Trans.IsRead = True
            l_Trans.IsScalar = False
            l_Trans.SQLStatement = sqlQuery
            l_Trans.Parameters = parameters
            EnqueueAsyncDataTransaction(l_Trans)
            l_Reset.WaitOne()
            l_Return = GetReturnedData(l_UID)
        Else
            Throw New InvalidOperationException("Database Engine not running")
        End If
        Return l_Return
    End Function
    Public Function IsItemInDatabase(iD As String,
                                     dataTableName As String,
                                     dataColumnName As String) As Boolean
        Dim l_BOOLout As Boolean = False
        If DataEngineRunning Then
            Dim l_Query As String = String.Format("SELECT * FROM {0} WHERE {1}={2}", dataTableName, dataColumnName, "@" & dataColumnName)
            Dim l_ParameterList As New List(Of KeyValuePair(Of String, Object))
            l_ParameterList.Add(New KeyValuePair(Of String, Object)("@" & dataColumnName, iD))
            Dim l_ReturnedData = QuerySync(l_Query, l_ParameterList)
            l_BOOLout = If(l_ReturnedData.ReturnedData IsNot Nothing AndAlso l_ReturnedData.ReturnedData.Tables.Count > 0 AndAlso l_ReturnedData.ReturnedData.Tables(0).Rows.Count > 0, True, False)
        Else
            Throw New InvalidOperationException("Database Engine not running")
        End If
        Return l_BOOLout
    End Function
    Public Function GetTableColumns(tableName As String) As List(Of String)
        Dim l_ColumnList As New List(Of String)

        ' Opens the shared connection if it is closed, using m_DatabasePath under the write lock,
        ' before the query is queued.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                If m_Connection.State = ConnectionState.Closed Then
                    m_Connection.ConnectionString = "Data Source=" & m_DatabasePath.ToString & ";"
                    m_Connection.Open()
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_GetTableColumns Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        ' This goes through the worker queue, so it does not use the shared connection from the
        ' calling thread.
        Dim l_Data As DataReturn = QuerySync("PRAGMA table_info(""" & tableName.Replace("""", """""") & """);", New List(Of KeyValuePair(Of String, Object)))
        If l_Data.ReturnedData IsNot Nothing AndAlso l_Data.ReturnedData.Tables.Count > 0 Then
            For Each RowName As Data.DataRow In l_Data.ReturnedData.Tables(0).Rows
                l_ColumnList.Add(RowName.Item("name").ToString)
            Next
        End If

        Return l_ColumnList
    End Function
    Public Function GetTables() As List(Of String)
        Dim l_Data As DataReturn
        Dim l_TableList As New List(Of String)

        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            Try
                If m_Connection.State = ConnectionState.Closed Then
                    m_Connection.ConnectionString = "Data Source=" & m_DatabasePath.ToString & ";"
                    m_Connection.Open()
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "DatabaseAccess_GetTables Error:" & ex.Message)
            End Try
            m_ThreadLocker.ExitWriteLock()
        End If

        ' sqlite_master has one row per schema object; filtering on type 'table' leaves indexes,
        ' views and triggers out of the list.
        l_Data = QuerySync("SELECT name FROM sqlite_master WHERE type = 'table';", New List(Of KeyValuePair(Of String, Object)))
        If l_Data.ReturnedData IsNot Nothing AndAlso l_Data.ReturnedData.Tables.Count > 0 AndAlso l_Data.ReturnedData.Tables(0).Rows.Count > 0 Then
            For Each RowName As Data.DataRow In l_Data.ReturnedData.Tables(0).Rows
                l_TableList.Add(RowName.Item("name").ToString)
            Next
        End If

        Return l_TableList
    End Function

    ''' <summary>
    ''' Creates an empty database file only when none exists; an existing file is left untouched and
    ''' still reports True. Refresh is needed because FileInfo caches Exists from when it was first
    ''' read.
    ''' </summary>
    Public Shared Function CreateDatabase(databasePath As FileInfo) As Boolean
        If databasePath IsNot Nothing AndAlso Not databasePath.Exists Then
            Try
                SqliteConnection.CreateFile(databasePath.FullName)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Info, "Exception while attempting to create database. ({0}) ({1})", databasePath.FullName, ex.Message)
                Throw New Exception("Could not create the database.", ex)
            End Try
        ElseIf databasePath Is Nothing Then
            Throw New ArgumentNullException("databasePath cannot be Nothing")
        Else
            sm_Logger.Log(NLog.LogLevel.Trace, "Did not create database, it already exists. ({0})", databasePath.FullName)
        End If
        databasePath.Refresh()
        Return databasePath.Exists()
    End Function
    ''' <summary>
    ''' Runs the whole seed file as one ExecuteNonQuery on a separate connection; because
    ''' CreateDatabase returns True for an existing file, the seed also runs against a database that
    ''' already existed. A missing seed file gives False with nothing executed.
    ''' </summary>
    Public Shared Function CreateDatabase(databasePath As FileInfo, seedFilePath As FileInfo) As Boolean
        Dim l_DBConnection As SqliteConnection = New SqliteConnection
        Dim l_Output As Boolean = False

        If CreateDatabase(databasePath) AndAlso databasePath.Exists AndAlso seedFilePath.Exists Then
            l_DBConnection.ConnectionString = "Data Source=" & databasePath.FullName & ";"
            Try
                l_DBConnection.Open()
                Using l_Command As SqliteCommand = l_DBConnection.CreateCommand()
                    ' The file is read whole, so a script of several semicolon-separated
                    ' statements runs in a single call.
                    l_Command.CommandText = System.IO.File.ReadAllText(seedFilePath.FullName)
                    If Not String.IsNullOrEmpty(l_Command.CommandText.Trim) Then
                        l_Command.ExecuteNonQuery()
                    End If
                End Using
                l_DBConnection.Close()
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Exception while attempting to generate database. ({0}) ({1})", databasePath, ex.Message)
                Throw New Exception("Exception while attempting to generate database.", ex)
            End Try
            l_Output = True
        End If
        Return l_Output
    End Function
    ''' <summary>
    ''' Same flow as the seed-file overload but with the SQL passed directly; empty or
    ''' whitespace-only text is logged at Debug and still returns True.
    ''' </summary>
    Public Shared Function CreateDatabase(databasePath As FileInfo, sqlToImport As String) As Boolean
        Dim l_DBConnection As SqliteConnection = New SqliteConnection
        Dim l_Output As Boolean = False

        Dim l_DBCreated = CreateDatabase(databasePath)
        If l_DBCreated AndAlso databasePath.Exists Then
            l_DBConnection.ConnectionString = "Data Source=" & databasePath.FullName & ";"
            Try
                l_DBConnection.Open()
                Using l_Command As SqliteCommand = l_DBConnection.CreateCommand()
                    l_Command.CommandText = sqlToImport
                    l_Command.CommandText = l_Command.CommandText.Trim
                    If Not String.IsNullOrEmpty(l_Command.CommandText) Then
                        l_Command.ExecuteNonQuery()
                    Else
                        If sm_Logger.IsEnabled(NLog.LogLevel.Debug) Then
                            sm_Logger.Log(NLog.LogLevel.Debug, Function() "SQL To Import (seed data) is nothing.")
                        End If
                    End If
                End Using
                l_DBConnection.Close()
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Exception while attempting to generate database. ({0}) ({1})", databasePath, ex.Message)
                Throw New Exception("Exception while attempting to generate database.", ex)
            End Try
            l_Output = True
        ElseIf Not l_DBCreated Then
            If sm_Logger.IsEnabled(NLog.LogLevel.Debug) Then
                sm_Logger.Log(NLog.LogLevel.Debug, Function() "CreateDatabase was unabled to create the database: " & databasePath.FullName)
            End If
        ElseIf Not databasePath.Exists Then
            If sm_Logger.IsEnabled(NLog.LogLevel.Debug) Then
                sm_Logger.Log(NLog.LogLevel.Debug, Function() "After calling CreateDatabase, the database file did not exist: " & databasePath.FullName)
            End If
        End If
        Return l_Output
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                TearDownDataAccess()
                m_Connection = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
