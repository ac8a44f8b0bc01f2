' Keeps one block of text in a named file under the default database directory, writing it on a
' background loop and reading it back on request. WriteStoreData stores the text under the
' reader/writer lock and signals an auto-reset event. The loop in _WriteData then wakes, copies
' the latest text under a read lock and rewrites the whole file. The constructor's thread starts
' that loop, either directly or, with a positive write delay, when the one-shot timer first
' elapses. Dispose raises the abort flag and signals the event so the loop exits, and
' LoadDataFromStore replays the stored lines into a local client's interpreter.
Imports NLog

Namespace Sap2

    Public Class SapMessageDataStore
        Implements IDisposable

        ''' <summary>
        ''' Guards m_StoreFile and m_ToWrite between callers and the write loop; the constructor
        ''' also holds it as a writer while the fields are set up.
        ''' </summary>
        Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim

        ''' <summary>
        ''' Auto-reset: each Set releases one wait, so several WriteStoreData calls before the loop
        ''' wakes collapse into one write of the latest m_ToWrite.
        ''' </summary>
        Private m_ManualReset As System.Threading.AutoResetEvent
        Private m_WriteThread As System.Threading.Thread
        ''' <summary>
        ''' Set only by Dispose and checked by the loop before and after every wait.
        ''' </summary>
        Private m_Abort As Boolean
        ''' <summary>
        ''' The full pending file content; each WriteStoreData call replaces it rather than
        ''' appending.
        ''' </summary>
        Private m_ToWrite As String
        Private m_StoreFile As String

        ''' <summary>
        ''' Zero or less makes the thread run the write loop at once; a positive value defers the
        ''' loop's start through m_DelayedWriteTimer.
        ''' </summary>
        Private m_WriteDelay As Integer
        Private WithEvents m_DelayedWriteTimer As Timers.Timer


        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(SapMessageDataStore).FullName)


#Region "Accessible Properties"

        Public ReadOnly Property StoreFile As String
            Get
                Dim store_file As String = String.Empty
                ' With an infinite timeout the read lock is awaited, so the empty default is
                ' returned only if the lock is not entered.
                If Me.m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                    store_file = Me.m_StoreFile
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return store_file

            End Get
        End Property

#End Region


        Public Sub New(ByVal storeFileName As String)
            Me.New(storeFileName, 0)
        End Sub
        Public Sub New(ByVal storeFileName As String, ByVal writeDelay As Integer)
            ' Every field is assigned under the write lock, and the thread is started only after
            ' the lock is released, so it begins on a fully set-up object.
            If Me.m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                Me.m_StoreFile = storeFileName

                Me.m_ManualReset = New System.Threading.AutoResetEvent(False)
                Me.m_WriteThread = New System.Threading.Thread(AddressOf WriteData)
                Me.m_WriteThread.Name = "SapMessageDataStore_WriteData"
                Me.m_Abort = False

                Me.m_ToWrite = String.Empty

                Me.m_WriteDelay = writeDelay
                Me.m_DelayedWriteTimer = New System.Timers.Timer()

                ' The interval has a 25 ms floor: writeDelay 10 gives 25 and writeDelay 200 gives
                ' 200. With writeDelay 0 the timer is configured, but WriteData never enables it.
                If writeDelay < 25 Then
                    Me.m_DelayedWriteTimer.Interval = 25
                Else
                    Me.m_DelayedWriteTimer.Interval = writeDelay
                End If

                ' One-shot: after elapsing once it stays disabled unless WriteData enables it
                ' again.
                Me.m_DelayedWriteTimer.AutoReset = False
                Me.m_DelayedWriteTimer.Enabled = False

                Me.m_ThreadLocker.ExitWriteLock()
            End If
            Me.m_WriteThread.Start()
        End Sub


#Region "Thread Handling"
        ''' <summary>
        ''' Runs on a timer thread, which then enters the blocking write loop and stays there until
        ''' abort.
        ''' </summary>
        Private Sub m_DelayedWriteTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_DelayedWriteTimer.Elapsed
            'This will execute when we need to trigger the write
            _WriteData()
        End Sub

        Private Sub _WriteData()
            SapMessageDataStore.sm_Logger.Trace("SapMessageDataStore:" & Me.m_StoreFile & " WriteThread Starting")
            ' Each pass blocks on the event, so no file I/O happens until WriteStoreData or
            ' Dispose signals it.
            Do While Not Me.m_Abort

                'Wait for signal that we need to write to the file
                Me.m_ManualReset.WaitOne(System.Threading.Timeout.Infinite)

                ' Dispose signals the event to wake this wait, so the flag is checked again before
                ' any write.
                If Me.m_Abort Then
                    Exit Do
                End If

                ' The directory is read from MasterSettings at each write, so the path follows
                ' later changes to that shared value.
                Dim sap_data_file_path As String = System.IO.Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, Me.m_StoreFile)
                Dim load_text_data As String = String.Empty
                ' Copies the text under the read lock so a concurrent WriteStoreData cannot change
                ' it mid-read; the file I/O itself runs outside the lock.
                If Me.m_ThreadLocker.TryEnterReadLock(System.Threading.Timeout.Infinite) Then
                    load_text_data = Me.m_ToWrite
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                'Write the data
                Try
                    ' Overwrites the whole file. On failure the error is logged and the loop waits
                    ' again, so the text is written again only after a new signal.
                    System.IO.File.WriteAllText(sap_data_file_path, load_text_data)
                Catch ex As Exception
                    SapMessageDataStore.sm_Logger.Error("Could not write the " & Me.m_StoreFile & " file: " & ex.Message)
                End Try

            Loop
            SapMessageDataStore.sm_Logger.Trace("SapMessageDataStore:" & Me.m_StoreFile & " WriteThread Ending")
        End Sub
        ''' <summary>
        ''' Thread entry point: with no delay it runs the write loop on this thread. With a delay it
        ''' enables the timer and returns, ending this thread, and the loop starts on the timer's
        ''' thread once the interval passes.
        ''' </summary>
        Private Sub WriteData()
            If Me.m_WriteDelay > 0 Then
                If Not Me.m_DelayedWriteTimer.Enabled Then
                    Me.m_DelayedWriteTimer.Enabled = True
                Else
                    'Just let the timer run
                End If

            Else
                _WriteData()

            End If

        End Sub
#End Region

        ''' <summary>
        ''' Returns as soon as the text is stored and the loop signalled, before the file is
        ''' written.
        ''' </summary>
        Public Sub WriteStoreData(ByVal storeData As String)
            If Me.m_ThreadLocker.TryEnterWriteLock(System.Threading.Timeout.Infinite) Then
                Me.m_ToWrite = storeData
                Me.m_ManualReset.Set()
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
        ''' <summary>
        ''' Converts each message from GenerateSap2InitMessages to its string form and joins them
        ''' with two CR/LF pairs, so an empty line separates messages. With noWrite True the text is
        ''' built and then discarded.
        ''' </summary>
        Public Sub WriteStoreData(ByVal storeData As IGenerateSap2InitMessages, Optional ByVal noWrite As Boolean = False, Optional ByVal includeLastUpdate As Boolean = False)
            Dim message_set As New List(Of String)
            For Each m As SapMessage In storeData.GenerateSap2InitMessages("", includeLastUpdate)

                message_set.Add(m.ToMessageString())

            Next

            Dim data_to_write As String = String.Join(New String(ControlChars.CrLf) & New String(ControlChars.CrLf), message_set)

            If noWrite = False Then
                Me.WriteStoreData(data_to_write)
            End If

        End Sub

        ''' <summary>
        ''' Returns the file's lines, or an empty list when the file is missing. It reads the file
        ''' itself, not m_ToWrite, so text the loop has not yet written is not seen.
        ''' </summary>
        Public Function ReadAllLines() As List(Of String)
            Dim lines As New List(Of String)
            Dim sap_data_file_path As String = System.IO.Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, Me.StoreFile)
            If System.IO.File.Exists(sap_data_file_path) Then
                lines = System.IO.File.ReadAllLines(sap_data_file_path).ToList()
            End If

            Return lines

        End Function
        ''' <summary>
        ''' Uses the same path as ReadAllLines but returns the raw text, empty when the file is
        ''' missing; the file name is read without taking the lock.
        ''' </summary>
        Public Function ReadStoreData() As String
            Dim storeData As String = String.Empty
            Dim sap_data_file_path As String = System.IO.Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, Me.m_StoreFile)

            If System.IO.File.Exists(sap_data_file_path) Then
                storeData = System.IO.File.ReadAllText(sap_data_file_path)
            End If

            Return storeData
        End Function


        ''' <summary>
        ''' Submits each stored line, including the blank separator lines, to the interpreter one at
        ''' a time, passing the same ParsingLeftover instance to every call.
        ''' </summary>
        Public Sub LoadDataFromStore(ByRef loadSapClient As Internal.LocalLoopClient)
            Dim data_lines As List(Of String) = Me.ReadAllLines()

            Dim backlog As New Lwcp.ParsingLeftover()
            For Each l In data_lines

                ' Strips any trailing carriage return so each line ends with exactly one CR/LF
                ' pair when submitted.
                l = l.TrimEnd(ControlChars.Cr)
                loadSapClient.Submit_Message_ToSapInterpreter(l & New String(ControlChars.CrLf), backlog)
            Next

        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Only stops the loop; the event, timer and lock are not disposed here. The
                    ' flag is set before Set so the woken loop sees it and exits.
                    Me.m_Abort = True
                    Me.m_ManualReset.Set()

                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
