' Keeps a set of cluster item removals keyed by object path in a concurrent dictionary that
' mirrors a flat file of SAP messages, one message per line. The constructor stores the path and
' then calls GetRemovals, which loads the file into the cache on first use, so the cache exists
' before any add or remove. AddRemovalItem and RemoveRemovalItem each change the cache first and
' then rewrite the whole file from it under one write lock. Callers read through GetRemovals,
' which hands back a separate Dictionary copy of the cache.
Namespace Clustering
    Public Class RemovalSapMessageFlatFile
        Implements IStoreClusterRemovals, IDisposable
        ''' <summary>
        ''' Guards the file path; the constructor's write and every read wait with no timeout (-1).
        ''' </summary>
        Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
        Private ReadOnly m_FileWriteLock As New Object
        Private m_RemovalFilePath As String


        Public ReadOnly Property RemovalFilePath As String
            Get
                Dim returnVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnVal = m_RemovalFilePath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnVal
            End Get
        End Property

        ''' <summary>
        ''' Nothing until GetRemovals first runs; the constructor's call fills it from the file.
        ''' </summary>
        Private m_Cache As System.Collections.Concurrent.ConcurrentDictionary(Of String, ClusterItemRemoval)
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(RemovalSapMessageFlatFile).FullName)

        Public Sub New(filePath As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_RemovalFilePath = filePath
                m_ThreadLocker.ExitWriteLock()
            End If
            ' Loads the file into m_Cache now, so later adds and removes start from the saved
            ' entries.
            GetRemovals()
        End Sub

        Private Function LoadFromFile() As System.Collections.Concurrent.ConcurrentDictionary(Of String, ClusterItemRemoval)
            Dim returnVal As New System.Collections.Concurrent.ConcurrentDictionary(Of String, ClusterItemRemoval)
            Dim iCount As Integer = 0
            Dim arrLines As String() = Nothing
            Try
                ' A missing file leaves arrLines Nothing and yields an empty cache; a read error
                ' is logged and gives the same empty result.
                If System.IO.File.Exists(RemovalFilePath) Then
                    arrLines = System.IO.File.ReadAllLines(RemovalFilePath)
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Error loading from removal flat file:" + ex.Message)
            End Try

            If arrLines IsNot Nothing Then
                For Each line As String In arrLines
                    iCount += 1
                    Dim trimmedLine As String = line.Trim()

                    ' ReadAllLines strips line endings, so CR LF is put back before each raw line
                    ' is parsed; lines that parse to Nothing, or that FromSapMessage turns into
                    ' Nothing, are skipped.
                    Dim sapMessage As Sap2.SapMessage = Sap2.SapMessage.Parse(line + Chr(13) + Chr(10))

                    If sapMessage IsNot Nothing Then
                        Dim newClusterItemRemoval As ClusterItemRemoval = ClusterItemRemoval.FromSapMessage(sapMessage)
                        If newClusterItemRemoval IsNot Nothing Then
                            ' TryAdd keeps the first entry for a path, so when two lines share an
                            ' object path the later line is dropped.
                            returnVal.TryAdd(sapMessage.ObjectPath, newClusterItemRemoval)
                        End If
                    End If
                Next
            End If

            Return returnVal
        End Function

        Private Sub WriteFile()
            ' Serialises rewrites so two callers cannot interleave their WriteAllLines calls on
            ' the same file.
            SyncLock m_FileWriteLock
            Dim lstLines As New List(Of String)
            For Each kvp As KeyValuePair(Of String, ClusterItemRemoval) In m_Cache
                ' Each entry becomes an Init message on its object path carrying the type-and-id
                ' and removal time plus the ShowCluster system item, the form LoadFromFile reads
                ' back through FromSapMessage.
                Dim sapMessage As New Sap2.SapMessage(Sap2.SapMessage.Operations.Init, kvp.Key)

                sapMessage.PropertyList.Add(New Sap2.SapMessageProperty(ClusterItemRemoval.sm_ObjectTypeAndId_PropertyName, kvp.Value.ObjectTypeAndId).ToString())
                sapMessage.PropertyList.Add(New Sap2.SapMessageProperty(ClusterItemRemoval.sm_RemovedDateTime_PropertyName, kvp.Value.LastUpdate.ToSapDateTimeString()).ToString())
                sapMessage.SystemItemList.Add(Sap2.SapMessageSystemItemTemplates.ShowCluster)
                lstLines.Add(sapMessage.ToMessageString())
            Next


            Try
                ' Overwrites the whole file; on failure the error is logged and the cache keeps
                ' the change, so memory and disk differ until the next successful write.
                System.IO.File.WriteAllLines(RemovalFilePath, lstLines)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Error writing to removal flat file:" + ex.Message)
            End Try
            End SyncLock
        End Sub

        Public Sub AddRemovalItem(objectPath As String, item As ClusterItemRemoval) Implements Clustering.IStoreClusterRemovals.AddRemovalItem
            ' If the path is already present the existing item stays, and the file is still
            ' rewritten.
            Me.m_Cache.TryAdd(objectPath, item)
            WriteFile()
        End Sub

        ''' <summary>
        ''' Has no body, so calling it has no effect for this store.
        ''' </summary>
        Public Sub CheckForRemovalTable() Implements Clustering.IStoreClusterRemovals.CheckForRemovalTable
        End Sub

        Public Function GetRemovals() As System.Collections.Generic.Dictionary(Of String, ClusterItemRemoval) Implements Clustering.IStoreClusterRemovals.GetRemovals
            Dim returnVal As New Dictionary(Of String, ClusterItemRemoval)

            If Me.m_Cache Is Nothing Then
                Me.m_Cache = LoadFromFile()
            End If

            ' Copies into a new Dictionary so callers can change the result without touching the
            ' cache.
            For Each kvp As KeyValuePair(Of String, ClusterItemRemoval) In Me.m_Cache
                returnVal.Add(kvp.Key, kvp.Value)
            Next

            Return returnVal
        End Function

        Public Sub RemoveRemovalItem(objectPath As String, item As ClusterItemRemoval) Implements Clustering.IStoreClusterRemovals.RemoveRemovalItem
            Dim removedItem As ClusterItemRemoval = Nothing
            ' A path that is not present leaves the cache unchanged, but the file is still
            ' rewritten below.
            Me.m_Cache.TryRemove(objectPath, removedItem)

            WriteFile()
        End Sub


#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Only the in-memory cache is cleared; the file on disk is left as it is.
                    m_Cache.Clear()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
