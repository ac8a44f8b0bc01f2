' Runs every SQL statement for one SQLite file on a single background worker thread that owns the
' open connection. Callers wrap SQL in a DataTransaction and put it on a priority or a normal
' queue. The worker empties the priority queue before taking each normal item, runs the SQL, and
' stores a DataReturn tagged with the transaction's Guid in a shared list. Synchronous callers
' block on a ManualResetEvent that the worker sets, then pull their result out of the list by
' Guid, and a timer prunes results nobody collected. One ReaderWriterLockSlim guards the queues,
' flags, result list and connection, and SetDatabasePath must succeed before any insert or query,
' since those throw while the engine is stopped.
Imports System.Data
Imports Mono.Data.Sqlite
Imports System.IO
Imports System.Threading
Imports NLog
Imports SeltaVo.Threading

Namespace Database.Sqlite
    Public Class DatabaseAccess
        ''' <summary>
        ''' Shared by every instance, and also used by the Shared CreateDatabase overloads.
        ''' </summary>
        Private Shared m_Logger As Logger = NLog.LogManager.GetLogger(GetType(DatabaseAccess).FullName)

        ''' <summary>
        ''' Age in minutes after which the cleanup timer discards an uncollected DataReturn.
        ''' </summary>
        Private Const DATA_RETURN_CLEANUP_TIME As Integer = 5

#Region "Class level vars"
        ''' <summary>
        ''' WithEvents is what wires m_CleanupTimer_Elapsed to this timer; the timer is enabled only
        ''' while the engine runs.
        ''' </summary>
        Private WithEvents m_CleanupTimer As Timers.Timer
        ''' <summary>
        ''' Guards every mutable field below, including the connection and both queues; the worker
        ''' thread and callers share it.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim
        ''' <summary>
        ''' Created unstarted here; SetDatabasePath starts it, and replaces it with a fresh Thread
        ''' when the old one has already run.
        ''' </summary>
        Private m_AsyncDataThread As Thread
        ''' <summary>
        ''' Auto-reset, so each Set wakes the worker from WaitOne once; several Sets before a wait
        ''' collapse into one wake, which is harmless because the worker drains the queues by their
        ''' counts.
        ''' </summary>
        Private m_AsyncDataReset As AutoResetEvent
        ''' <summary>
        ''' Normal-priority work; the worker takes one item from here, then goes back to check the
        ''' priority queue.
        ''' </summary>
        Private m_AsyncTransactionQueue As Queue(Of DataTransaction)
        ''' <summary>
        ''' Drained completely before any normal item is taken; QuerySync always lands here.
        ''' </summary>
        Private m_AsyncTransactionQueuePriority As Queue(Of DataTransaction)
        ''' <summary>
        ''' Set by TearDownDataAccess and read by the worker only between waits, so the worker
        ''' finishes the queues it is draining before it stops.
        ''' </summary>
        Private m_AsyncDataThreadCancel As Boolean
        ''' <summary>
        ''' Holds results until a caller collects them by Guid or the cleanup timer drops them.
        ''' </summary>
        Private m_DataReturnList As List(Of DataReturn)
        ''' <summary>
        ''' Set to True by the worker as its last step; TearDownDataAccess polls it to know when the
        ''' connection can be closed.
        ''' </summary>
        Private m_CanClose As Boolean
        ''' <summary>
        ''' Gate checked by every public insert and query method; true only between a successful
        ''' SetDatabasePath and the next teardown.
        ''' </summary>
        Private m_DataEngineRunning As Boolean

        ''' <summary>
        ''' Used by the worker to build the connection string when it opens the connection.
        ''' </summary>
        Private m_DatabasePath As FileInfo

        ''' <summary>
        ''' A single connection, opened by the worker thread and closed by TearDownDataAccess.
        ''' </summary>
        Private m_Connection As SqliteConnection
#End Region

#Region "Properties"

        ''' <summary>
        ''' Lock-guarded access to the cancel flag so the worker and the teardown path see a
        ''' consistent value.
        ''' </summary>
        Private Property AsyncDataThreadCancel As Boolean
            Get
                Dim tempReturn As Boolean = False

                ' A timeout of -1 waits without limit, so the False default is returned only if
                ' the lock cannot be entered at all.
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    tempReturn = Me.m_AsyncDataThreadCancel
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return tempReturn
            End Get
            Set(value As Boolean)
                ' If the write lock is not obtained the value is silently not stored.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_AsyncDataThreadCancel = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read under the read lock because SetDatabasePath and TearDownDataAccess change the flag
        ''' from other threads.
        ''' </summary>
        Public ReadOnly Property DataEngineRunning As Boolean
            Get
                Dim tempReturn As Boolean = False

                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    tempReturn = Me.m_DataEngineRunning
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return tempReturn
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Builds all state in its stopped form; nothing runs and no connection opens until
        ''' SetDatabasePath is called.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            ' Setup the local thread locker.
            Me.m_ThreadLocker = New ReaderWriterLockSlim()

            ' Taken although the object is not yet shared, so the fields are set under the same
            ' lock every other member uses.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Setup the database connection.
                Me.m_Connection = New SqliteConnection()

                ' Setup Async data class-level variables.
                Me.m_AsyncDataThread = New Thread(New ThreadStart(AddressOf ProcessAsyncDataTransactions))
                ' Starts unsignalled so the worker blocks in WaitOne until the first transaction
                ' is enqueued.
                Me.m_AsyncDataReset = New AutoResetEvent(False)
                Me.m_AsyncTransactionQueue = New Queue(Of DataTransaction)
                Me.m_AsyncTransactionQueuePriority = New Queue(Of DataTransaction)
                Me.m_AsyncDataThreadCancel = False
                Me.m_DataReturnList = New List(Of DataReturn)
                Me.m_CanClose = False

                ' Interval and Enabled are set later by SetDatabasePath.
                Me.m_CleanupTimer = New Timers.Timer()

                Me.m_DataEngineRunning = False

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Any failure from SetDatabasePath, such as a missing file, surfaces here as a plain
        ''' Exception with a fixed message and the original exception dropped.
        ''' </summary>
        Public Sub New(dataPath As FileInfo)
            Me.New()

            ' A null path is rejected before SetDatabasePath runs, so it raises
            ' ArgumentNullException rather than the wrapped exception.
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

        ''' <summary>
        ''' Tears down the connection to the database after waiting for all database transactions to complete.
        ''' </summary>
        Private Sub TearDownDataAccess()
            ' Captures the running flag inside the lock so the worker is signalled and waited for
            ' only when an engine was actually started.
            Dim blnDataEngineRunning As Boolean = False
            Dim blnCanClose As Boolean = False

            ' Shutdown the queues.
            Me.m_ThreadLocker.TryDuringWriteLock(Sub()
                                                     ' Signal the thread to shutdown as soon as the queues have finished.
                                                     blnDataEngineRunning = Me.m_DataEngineRunning
                                                     ' Cleared first so new public calls throw
                                                     ' InvalidOperationException while the shutdown is in
                                                     ' progress.
                                                     Me.m_DataEngineRunning = False

                                                     Me.m_CleanupTimer.Enabled = False
                                                 End Sub, -1)

            ' Without a running engine there is no worker to wait for, and waiting on m_CanClose
            ' would never end.
            If blnDataEngineRunning Then
                ' Set before the event is signalled so the worker sees the flag as soon as WaitOne
                ' returns.
                Me.AsyncDataThreadCancel = True

                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' Wakes the worker if it is blocked in WaitOne; if it is busy, the event stays
                    ' signalled and its next WaitOne returns at once.
                    Me.m_AsyncDataReset.Set()
                    Me.m_ThreadLocker.ExitWriteLock()
                End If

                ' Wait for the thread to indicate it is finished.
                Do
                    ' Polls every 10 ms until the worker reports through m_CanClose that it has
                    ' left its loop and disposed its command.
                    Thread.Sleep(10)

                    ' Copies m_CanClose out into blnCanClose, which ends the loop once the worker
                    ' has finished.
                    Me.m_ThreadLocker.TryDuringWriteLock(Of Boolean)(Function() CBool(Me.m_CanClose), blnCanClose, -1)
                Loop Until blnCanClose
            End If

            ' Teardown the class variable values.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Results nobody collected are dropped with the old list.
                Me.m_DataReturnList = New List(Of DataReturn)

                ' Closed only after the worker has stopped, so no statement is running on the
                ' connection when it closes.
                If Me.m_Connection.State <> ConnectionState.Closed Then Me.m_Connection.Close()

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Routes the transaction by its IsPriority flag and then wakes the worker.
        ''' </summary>
        Private Sub EnqueueAsyncDataTransaction(asyncTransaction As DataTransaction)

            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Routing is fixed here: priority items all run before any normal item still
                ' waiting.
                If asyncTransaction.IsPriority Then
                    Me.m_AsyncTransactionQueuePriority.Enqueue(asyncTransaction)
                Else
                    Me.m_AsyncTransactionQueue.Enqueue(asyncTransaction)
                End If

                Me.m_ThreadLocker.ExitWriteLock()

                ' Signalled after the lock is released, so the worker can take the lock as soon as
                ' it wakes.
                Me.m_AsyncDataReset.Set()
            End If
        End Sub

        ''' <summary>
        ''' Returns the count of the chosen queue, or -1 if the read lock was not obtained; the
        ''' worker loops treat any nonzero value as work pending.
        ''' </summary>
        Private Function AsyncTransactionCount(isPriority As Boolean) As Integer
            Dim tempReturn As Integer = -1

            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                If isPriority Then
                    tempReturn = Me.m_AsyncTransactionQueuePriority.Count
                Else
                    tempReturn = Me.m_AsyncTransactionQueue.Count
                End If

                Me.m_ThreadLocker.ExitReadLock()
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' Worker thread body: opens the connection, runs transactions until cancelled, then
        ''' disposes its command and sets m_CanClose.
        ''' </summary>
        Private Sub ProcessAsyncDataTransactions()
            ' Setup needed vars
            Dim tempDataAdapter As SqliteDataAdapter = Nothing
            ' Reassigned for each transaction inside the lambda below; the lambda captures this
            ' variable.
            Dim tempReturn As New DataReturn()
            Dim cmd As SqliteCommand = Nothing

            ' Connect to the database.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Opened on the worker only if closed, so a restart after teardown reopens it with
                ' the current path.
                If Me.m_Connection.State = ConnectionState.Closed Then
                    ' For a path such as C:\data\app.db this yields "Data Source=C:\data\app.db;".
                    Me.m_Connection.ConnectionString = "Data Source=" & Me.m_DatabasePath.ToString() & ";"
                    Me.m_Connection.Open()
                End If

                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' Receives each dequeued transaction through TryDuringWriteLock; it is overwritten
            ' every time.
            Dim tempTrans As New DataTransaction()

            cmd = Nothing

            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                ' One command object is reused for every non-read statement; only its CommandText
                ' changes.
                cmd = Me.m_Connection.CreateCommand()
                Me.m_ThreadLocker.ExitReadLock()
            End If

            ' Prepare a method to handle the SQL statement execution.
            Dim lmd_ExecAsyncSQL As Action(Of DataTransaction) = Sub(l_Trans As DataTransaction)
                                                                     ' Runs one transaction, records a DataReturn with
                                                                     ' the same UID, and signals the waiting caller.
                                                                     Dim tempData As New DataSet()

                                                                     ' A fresh DataReturn for each transaction; Succeeded
                                                                     ' stays False unless a branch below sets it.
                                                                     tempReturn = New DataReturn()
                                                                     tempReturn.UID = l_Trans.UID

                                                                     ' Writes go through ExecuteNonQuery on the shared
                                                                     ' command; reads go through a data adapter that
                                                                     ' fills a DataSet.
                                                                     If l_Trans.IsRead = False Then
                                                                         ' The statement is an update/insert... Execute it.
                                                                         If cmd IsNot Nothing Then
                                                                             cmd.CommandText = l_Trans.SQLStatement

                                                                             Try
                                                                                 ' Errors are caught and logged with the SQL text, so
                                                                                 ' one bad statement does not stop the worker.
                                                                                 cmd.ExecuteNonQuery()
                                                                                 tempReturn.Succeeded = True
                                                                             Catch ex As Exception
                                                                                 ' If cmd was never created this branch is skipped
                                                                                 ' entirely and the result still records failure.
                                                                                 tempReturn.Succeeded = False
                                                                                 m_Logger.Error("Sqlite error - " & l_Trans.SQLStatement)
                                                                                 m_Logger.Error(ex.Message)
                                                                             End Try
                                                                         End If
                                                                     Else
                                                                         Try
                                                                             ' The statement is a query... Execute it.
                                                                             tempDataAdapter = Nothing

                                                                             If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                                                                                 ' The adapter is built on the shared connection
                                                                                 ' inside the read lock and disposed right after use.
                                                                                 tempDataAdapter = New SqliteDataAdapter(l_Trans.SQLStatement, Me.m_Connection)
                                                                                 Me.m_ThreadLocker.ExitReadLock()
                                                                             End If

                                                                             If tempDataAdapter IsNot Nothing Then
                                                                                 Try
                                                                                     ' Fill creates one DataTable per result set the
                                                                                     ' statement returns.
                                                                                     tempDataAdapter.Fill(tempData)
                                                                                     tempReturn.Succeeded = True
                                                                                 Catch ex As Exception
                                                                                     m_Logger.Error("Could not get Data - " & l_Trans.SQLStatement)
                                                                                     m_Logger.Error(ex.Message)
                                                                                     tempReturn.Succeeded = False
                                                                                     ' On failure callers get an empty DataSet, with
                                                                                     ' Tables.Count of 0, rather than Nothing.
                                                                                     tempData = New DataSet()
                                                                                 End Try

                                                                                 ' Only reads set ReturnedData; write results keep it
                                                                                 ' as Nothing.
                                                                                 tempReturn.ReturnedData = tempData
                                                                                 tempDataAdapter.Dispose()
                                                                                 tempDataAdapter = Nothing
                                                                             End If
                                                                         Catch ex As Exception
                                                                             tempReturn.Succeeded = False
                                                                             m_Logger.Error("Sqlite error - " & l_Trans.SQLStatement)
                                                                             m_Logger.Error(ex.Message)
                                                                         End Try
                                                                     End If

                                                                     ' Stamped for every transaction, failed or not; the
                                                                     ' cleanup timer measures age from this value.
                                                                     tempReturn.Executed = DateTimeOffset.Now

                                                                     ' The result is added before the signal is set, so a
                                                                     ' caller woken below always finds it in
                                                                     ' GetReturnedData.
                                                                     Me.m_ThreadLocker.TryDuringWriteLock(Sub()
                                                                                                              Me.m_DataReturnList.Add(tempReturn)
                                                                                                          End Sub, -1)

                                                                     ' InsertAsync transactions carry no signal; their
                                                                     ' results are never collected and are left for the
                                                                     ' cleanup timer.
                                                                     If l_Trans.FinishedSignal IsNot Nothing Then l_Trans.FinishedSignal.Set()
                                                                 End Sub

            ' Loop through handling transactions until we are canceled.
            Do While Me.AsyncDataThreadCancel = False
                ' Process the priority queue first, then the normal queue.
                Do While AsyncTransactionCount(True) <> 0 OrElse AsyncTransactionCount(False) <> 0
                    ' Process the priority transactions.
                    Do While AsyncTransactionCount(True) <> 0
                        ' Drains every priority item before looking at the normal queue; for
                        ' example, with two priority and three normal items queued, the order is
                        ' P1, P2, N1, and then any priority item that arrived meanwhile runs
                        ' before N2.
                        If Me.m_ThreadLocker.TryDuringWriteLock(Of DataTransaction)(Function()
                                                                                        Return Me.m_AsyncTransactionQueuePriority.Dequeue()
                                                                                    End Function, tempTrans, -1) Then
                            lmd_ExecAsyncSQL(tempTrans)
                        End If
                    Loop

                    ' Takes only one normal item per pass, so new priority work waits for at most
                    ' one normal statement.
                    If AsyncTransactionCount(False) > 0 Then
                        ' Process the normal transactions.
                        If Me.m_ThreadLocker.TryDuringWriteLock(Of DataTransaction)(Function()
                                                                                        Return Me.m_AsyncTransactionQueue.Dequeue()
                                                                                    End Function, tempTrans, -1) Then
                            lmd_ExecAsyncSQL(tempTrans)
                        End If
                    End If

                Loop

                ' Wait for a new transaction to show up.
                Me.m_AsyncDataReset.WaitOne()

            Loop


            ' The thread is shutting down
            cmd.Dispose()

            ' Reached only after the cancel flag is seen; TearDownDataAccess is polling for this
            ' value.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_CanClose = True
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Finds the first result with this UID, removes it from the list and returns it, so each
        ''' result can be collected only once.
        ''' </summary>
        Private Function GetReturnedData(UID As Guid) As DataReturn
            Dim tempReturn As New DataReturn()
            Dim blnSuccess As Boolean = False

            ' The write lock is needed because a match is removed from the shared list.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                For Each l_DataReturn In Me.m_DataReturnList
                    If l_DataReturn.UID = UID Then
                        blnSuccess = True
                        tempReturn = l_DataReturn
                        Exit For
                    End If
                Next

                ' Removing after the loop avoids changing the list while For Each walks it.
                If blnSuccess Then Me.m_DataReturnList.Remove(tempReturn)

                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' When nothing matched, for example after the cleanup timer dropped the entry, a
            ' default DataReturn comes back with Succeeded False and ReturnedData Nothing.
            If blnSuccess = False Then
                tempReturn = New DataReturn()
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' Runs on each timer tick, once a minute, as set by SetDatabasePath.
        ''' </summary>
        Private Sub m_CleanupTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_CleanupTimer.Elapsed
            ' Cleanup a DataReturn that was never executed or is older than 5 minutes.
            Dim clnList As New List(Of DataReturn)

            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                For Each l_DataReturn As DataReturn In Me.m_DataReturnList
                    ' A default Executed value marks a result never stamped; otherwise a result
                    ' stamped 5.5 minutes ago is removed, while one stamped 4.9 minutes ago stays
                    ' until a later tick.
                    If (l_DataReturn.Executed = (New DateTimeOffset())) OrElse ((DateTimeOffset.Now - l_DataReturn.Executed).TotalMinutes > DATA_RETURN_CLEANUP_TIME) Then
                        clnList.Add(l_DataReturn)
                    End If
                Next

                Me.m_ThreadLocker.ExitReadLock()
            End If

            ' Collected under the read lock and removed under the write lock, since the list
            ' cannot change inside the For Each.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                For Each l_DataReturn As DataReturn In clnList
                    Me.m_DataReturnList.Remove(l_DataReturn)
                Next

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#Region "Connection Builder"

        ''' <summary>
        ''' Stops any running engine, then starts a worker and the cleanup timer for the given file;
        ''' a null or missing path leaves the engine stopped and throws.
        ''' </summary>
        Public Sub SetDatabasePath(dataPath As FileInfo)
            Dim blnDataEngineRunning As Boolean = False
            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                blnDataEngineRunning = Me.m_DataEngineRunning
                Me.m_ThreadLocker.ExitReadLock()
            End If

            ' A running engine is fully shut down first, so queued work on the old file finishes
            ' before the path changes.
            If blnDataEngineRunning Then TearDownDataAccess()

            ' The file must already exist; CreateDatabase is the way to make a new one.
            If (Not (dataPath Is Nothing)) AndAlso (dataPath.Exists) Then
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' 60000 ms makes the cleanup timer fire once a minute.
                    Me.m_CleanupTimer.Interval = 60000

                    Me.m_DatabasePath = dataPath

                    ' A thread that has already run cannot be started again.
                    If Me.m_AsyncDataThread.ThreadState <> Threading.ThreadState.Unstarted Then
                        ' The replacement thread starts with cleared cancel and close flags, so it
                        ' neither exits at once nor lets teardown finish early.
                        Me.m_AsyncDataThread = New Thread(New ThreadStart(AddressOf ProcessAsyncDataTransactions))
                        Me.m_AsyncDataThreadCancel = False
                        Me.m_CanClose = False
                    End If

                    ' StartUp the data thread.
                    Me.m_AsyncDataThread.Start()

                    ' Enabled together with the worker so uncollected results are pruned only
                    ' while the engine runs.
                    Me.m_CleanupTimer.Enabled = True

                    ' Set last, so the public methods accept work only once the worker has been
                    ' started.
                    Me.m_DataEngineRunning = True

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            Else
                ' Either failure clears the running flag before throwing, so a failed call after a
                ' teardown leaves the engine stopped.
                If dataPath Is Nothing Then
                    If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                        Me.m_DataEngineRunning = False
                        Me.m_ThreadLocker.ExitWriteLock()
                    End If

                    ' Reached only when the caller passes Nothing directly, since the constructor
                    ' checks for null itself.
                    Throw New ArgumentNullException("dataPath cannot be Nothing")
                ElseIf dataPath.Exists = False Then
                    If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                        Me.m_DataEngineRunning = False
                        Me.m_ThreadLocker.ExitWriteLock()
                    End If

                    Throw New Exception("dataPath does not exist")
                End If
            End If
        End Sub
#End Region

#Region "Insert and Update"
        ''' <summary>
        ''' Inserts data into the current database (synchronously).
        ''' </summary>
        ''' <param name="sqlQuery">Insert command</param>
        ''' <param name="isPriority">Is this a priority?</param>
        ''' <returns>True - success; False - failure</returns>
        Public Function InsertSync(sqlQuery As String, Optional isPriority As Boolean = False) As Boolean
            ' Defaults to False, the value returned if the worker reports failure.
            Dim tempReturn As Boolean = False

            If Me.DataEngineRunning Then

                Dim tempUID As Guid = Guid.NewGuid()
                Dim tempTran As New DataTransaction(tempUID)
                Dim tempSignal As New Threading.ManualResetEvent(False)
                Dim tempData As DataReturn = Nothing

                tempTran.FinishedSignal = tempSignal
                tempTran.IsPriority = isPriority
                tempTran.IsRead = False
                tempTran.IsScalar = False
                tempTran.SQLStatement = sqlQuery

                EnqueueAsyncDataTransaction(tempTran)

                ' Blocks the calling thread until the worker has run the statement; calling this
                ' on the worker thread would never return.
                tempSignal.WaitOne()

                ' Also removes the result from the shared list so it is not left for the cleanup
                ' timer.
                tempData = GetReturnedData(tempUID)

                ' Reports only success or failure; any exception text goes to the log, not the
                ' caller.
                tempReturn = tempData.Succeeded

            Else
                ' Database engine has not been started.
                Throw New InvalidOperationException("Database Engine not running")
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' Runs an insert and returns the inserted row re-read by its ROWID, or a default
        ''' DataReturn when no row id came back.
        ''' </summary>
        Public Function InsertSyncReturnRow(sqlQuery As String, tableName As String, Optional isPriority As Boolean = False) As DataReturn
            Dim tempReturn As DataReturn = Nothing

            ' Setup a new query with the last inserted row ID
            Dim returnStr As String = sqlQuery.Trim()
            ' Only statements starting with "insert", in any case, get the row-id select appended;
            ' anything else runs as given.
            If returnStr.StartsWith("insert", StringComparison.InvariantCultureIgnoreCase) Then
                ' For example "INSERT INTO t VALUES(1)" becomes "INSERT INTO t VALUES(1); SELECT
                ' last_insert_rowid() AS RecordID;", and a statement already ending in ";" gets
                ' the select with no extra separator.
                If returnStr.EndsWith(";") Then
                    returnStr += "SELECT last_insert_rowid() AS RecordID;"
                Else
                    returnStr += "; SELECT last_insert_rowid() AS RecordID;"
                End If
            End If

            ' The statement is rewritten before this check, so the engine state is tested only
            ' afterwards.
            If Me.DataEngineRunning Then
                Dim tempUID As Guid = Guid.NewGuid()
                Dim tempTran As New DataTransaction(tempUID)
                Dim tempSignal As New Threading.ManualResetEvent(False)
                Dim tempData As DataReturn = Nothing

                tempTran.FinishedSignal = tempSignal
                tempTran.IsPriority = isPriority
                ' Marked as a read so the worker uses a data adapter and the RecordID result set
                ' comes back in the DataSet.
                tempTran.IsRead = True
                tempTran.IsScalar = True
                tempTran.SQLStatement = returnStr

                EnqueueAsyncDataTransaction(tempTran)

                ' The row id is read right after this same batch runs on the worker's connection,
                ' so it belongs to this insert.
                tempSignal.WaitOne()

                tempData = GetReturnedData(tempUID)

                ' Any missing result, table or row leaves tempReturn at its default and no second
                ' query is made.
                If (tempData.ReturnedData IsNot Nothing) AndAlso (tempData.ReturnedData.Tables.Count > 0 AndAlso tempData.ReturnedData.Tables(0).Rows.Count > 0) Then
                    ' The DataTable lookup by column name ignores case here, so "RecordId" finds
                    ' the RecordID column.
                    Dim idStr = tempData.ReturnedData.Tables(0).Rows(0).Item("RecordId").ToString()
                    If Not idStr.IsNullOrEmpty() Then
                        ' The second lookup is a separate QuerySync, so it runs through the
                        ' priority queue.
                        tempReturn = QuerySync("SELECT * FROM " & QuoteIdentifier(tableName) & " WHERE ROWID=" & idStr)
                    End If
                End If
            Else
                ' Database engine has not been started.
                Throw New InvalidOperationException("Database Engine not running")
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' Inserts data into the current database (asynchronously).
        ''' </summary>
        ''' <param name="sqlQuery">Insert command</param>
        ''' <param name="Priority">Is this a priority</param>
        ''' <returns>True once the command has been queued.</returns>
        Public Function InsertAsync(sqlQuery As String, Optional Priority As Boolean = False) As Boolean
            ' Always True when it returns; success of the statement itself is never reported back.
            Dim tempReturn As Boolean = True

            If Me.DataEngineRunning Then
                Dim tempTran As New DataTransaction(Guid.NewGuid())

                tempTran.IsRead = False
                tempTran.IsScalar = False
                tempTran.IsPriority = Priority
                tempTran.SQLStatement = sqlQuery

                EnqueueAsyncDataTransaction(tempTran)
            Else
                ' Database engine has not been started.
                Throw New InvalidOperationException("Database Engine not running")
            End If

            Return tempReturn
        End Function
#End Region

#Region "Query Data"
        ''' <summary>
        ''' Retrieves the most recent data for this query.
        ''' </summary>
        ''' <param name="sqlQuery">Query to run.</param>
        ''' <returns>The data returned by the query.</returns>
        ''' <remarks>Uses FIFO queue.</remarks>
        Public Function QuerySync(sqlQuery As String) As DataReturn
            ' Starts as a default result, but every path either replaces it or throws.
            Dim tempReturn As New DataReturn()

            If Me.DataEngineRunning Then
                ' Setup the UID for the data return.
                Dim tempUID As Guid = Guid.NewGuid()
                Dim tempSignal As New Threading.ManualResetEvent(False)
                Dim tempTran As New DataTransaction(tempUID)

                tempTran.FinishedSignal = tempSignal
                ' Reads always use the priority queue so a blocked caller waits behind no more
                ' than one normal write.
                tempTran.IsPriority = True
                tempTran.IsRead = True
                tempTran.IsScalar = False
                tempTran.SQLStatement = sqlQuery


                ' Use the queue and find the return value based on the signal.
                EnqueueAsyncDataTransaction(tempTran)

                ' Blocks until the worker has added the result and set this event.
                tempSignal.WaitOne()

                tempReturn = GetReturnedData(tempUID)
            Else
                ' Database engine has not been started.
                Throw New InvalidOperationException("Database Engine not running")
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' One unit of work for the worker; FinishedSignal is Nothing for fire-and-forget writes.
        ''' </summary>
        Private Structure DataTransaction
            Public SQLStatement As String
            Public FinishedSignal As Threading.ManualResetEvent
            Public IsPriority As Boolean
            Public UID As Guid
            Public IsRead As Boolean
            Public IsScalar As Boolean

            Public Sub New(ID As Guid)
                Me.UID = ID
            End Sub
        End Structure

        ''' <summary>
        ''' Result of one transaction, matched to its request by UID.
        ''' </summary>
        Public Structure DataReturn
            Public UID As Guid
            Public ReturnedData As DataSet
            ''' <summary>
            ''' Left at its default value when the worker never ran the transaction; the cleanup
            ''' timer treats that as expired.
            ''' </summary>
            Public Executed As DateTimeOffset
            ''' <summary>
            ''' False for failed statements and for default results returned when no matching UID
            ''' was found.
            ''' </summary>
            Public Succeeded As Boolean
        End Structure
#End Region

        ''' <summary>
        ''' Returns True when at least one row in the table has the given value in the given column.
        ''' </summary>
        Public Function IsItemInDatabase(iD As String, dataTableName As String, dataColumnName As String) As Boolean
            Dim tempReturn As Boolean = False

            If Me.DataEngineRunning Then
                Dim strSQL As String

                Dim literalValue As String = iD

                ' A value already quoted as an SQL literal is unwrapped first; for example
                ' "'O''Brien'" becomes O'Brien, so it is not quoted twice.
                If iD.Length >= 2 AndAlso iD.StartsWith("'") AndAlso iD.EndsWith("'") Then
                    ' The value arrives as a quoted SQL literal; take its contents.
                    literalValue = iD.Substring(1, iD.Length - 2).Replace("''", "'")
                End If

                ' Quotes are doubled again for the literal, so O'Brien is sent as 'O''Brien', and
                ' the names pass through QuoteIdentifier.
                strSQL = String.Format("SELECT * FROM {0} WHERE {1}='{2}'", QuoteIdentifier(dataTableName), QuoteIdentifier(dataColumnName), literalValue.Replace("'", "''"))

                Dim returnValue As DataReturn = QuerySync(strSQL)

                ' The 1 or 0 is converted to the Boolean result.
                tempReturn = If(returnValue.ReturnedData IsNot Nothing AndAlso returnValue.ReturnedData.Tables.Count > 0 AndAlso returnValue.ReturnedData.Tables(0).Rows.Count > 0, 1, 0)
            Else
                ' Database engine has not been started.
                Throw New InvalidOperationException("Database Engine not running")
            End If

            Return tempReturn
        End Function

        ''' <summary>
        ''' Wraps a name in double quotes and doubles any embedded double quote; for example
        ''' my"table becomes "my""table".
        ''' </summary>
        Private Shared Function QuoteIdentifier(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Public Function GetTableColumns(tableName As String) As List(Of String)
            Dim tempReturn As New List(Of String)

            ' This goes through the priority queue, so it runs on the worker thread against the
            ' shared connection, and filters by table name only.
            Dim tempData As DataReturn = QuerySync("PRAGMA table_info(" & QuoteIdentifier(tableName) & ")")

            ' A failed query leaves an empty DataSet, which yields an empty list here.
            If tempData.ReturnedData IsNot Nothing AndAlso tempData.ReturnedData.Tables.Count > 0 Then
                For Each tempRow As DataRow In tempData.ReturnedData.Tables(0).Rows
                    tempReturn.Add(tempRow("name").ToString())
                Next
            End If

            Return tempReturn
        End Function

#Region "Other methods."

        ''' <summary>
        ''' Creates an empty SQLite file when none exists and returns whether the file exists
        ''' afterwards, so an existing file also yields True.
        ''' </summary>
        Public Shared Function CreateDatabase(databasePath As FileInfo) As Boolean
            Dim tempReturn As Boolean

            ' An existing file is left untouched and only logged at Trace level.
            If (databasePath IsNot Nothing) AndAlso (Not databasePath.Exists) Then
                Try
                    SqliteConnection.CreateFile(databasePath.FullName)
                Catch ex As Exception
                    m_Logger.Log(LogLevel.Info, "Exception while attempting to create database. ({0}) ({1})", databasePath.FullName, ex.Message)

                    Throw New Exception("Could not create the database.", ex)
                End Try
            Else
                If databasePath Is Nothing Then
                    Throw New ArgumentNullException("databasePath cannot be Nothing")
                ElseIf databasePath.Exists Then
                    m_Logger.Log(LogLevel.Trace, "Did not create database, it already exists. ({0})", databasePath.FullName)
                End If
            End If


            ' FileInfo caches Exists, so it must be refreshed to see the file just created.
            databasePath.Refresh()

            tempReturn = databasePath.Exists

            Return tempReturn
        End Function

        ''' <summary>
        ''' Creates the database if needed, then runs the whole seed file as one command; returns
        ''' True only when the file exists and the seed ran without error.
        ''' </summary>
        Public Shared Function CreateDatabase(databasePath As FileInfo, seedFilePath As System.IO.FileInfo) As Boolean
            Dim tempConn As New SqliteConnection()
            Dim tempReturn As Boolean = False

            ' The seed runs even when the database already existed, because the first overload
            ' returns True for an existing file.
            If (CreateDatabase(databasePath)) AndAlso (databasePath.Exists) AndAlso (seedFilePath.Exists) Then
                tempConn.ConnectionString = "Data Source=" & databasePath.FullName & ";"

                Try
                    tempConn.Open()

                    Using cmd As SqliteCommand = tempConn.CreateCommand()
                        ' The whole file is sent as one CommandText, so a seed file holding
                        ' several statements runs as one batch.
                        cmd.CommandText = File.ReadAllText(seedFilePath.FullName)

                        ' A seed file that is empty or only whitespace is skipped without error.
                        If Not cmd.CommandText.Trim().IsNullOrEmpty() Then cmd.ExecuteNonQuery()
                    End Using

                    tempConn.Close()
                Catch ex As Exception
                    m_Logger.Log(LogLevel.[Error], "Exception while attempting to generate database. ({0}) ({1})", databasePath, ex.Message)

                    tempConn.Dispose()

                    Throw New Exception("Exception while attempting to generate database.", ex)
                End Try

                ' Reached only when no exception was thrown, since the Catch rethrows.
                tempReturn = True
            End If

            Return tempReturn
        End Function
#End Region
    End Class
End Namespace
