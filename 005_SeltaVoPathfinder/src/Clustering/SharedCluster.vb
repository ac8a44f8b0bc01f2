' Keeps a shared view of the cluster's node states and uses it to pick which node should run a
' piece of work. Callers feed node states in through SetClusterConsolidatedStates or the
' ConsolidatedNodeStates setter as a comma-joined string; the setter parses that string into a
' sorted list keyed by node IP and raises ConsolidatedNodeStatesChanged when the text differs.
' GetLocalNodeIp, ShouldExecuteOn, IsRemoteClusterNode and the state queries all read that sorted
' list. A ReaderWriterLockSlim guards the state string, the sorted list and the attempted flag,
' and events are raised only after the lock is released.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports NLog
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Net

Namespace Clustering

    Public Class SharedCluster
        ''' <summary>
        ''' Guards m_ConsolidatedNodeStates, m_OrderedList and m_AllNodesAttempted;
        ''' m_BufferInternalMessages and m_LocalNodeIp are read and written outside it.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim
        Private m_ConsolidatedNodeStates As String
        ''' <summary>
        ''' Parsed form of m_ConsolidatedNodeStates, keyed by GetSortableIp, so enumeration follows
        ''' key order and "first node" means the lowest key.
        ''' </summary>
        Private m_OrderedList As SortedDictionary(Of String, NodeStates)
        ''' <summary>
        ''' Cached local address; IPAddress.Any means not yet resolved, which makes GetLocalNodeIp
        ''' try again on the next call.
        ''' </summary>
        Private m_LocalNodeIp As IPAddress
        Private m_BufferInternalMessages As Boolean
        Private m_AllNodesAttempted As Boolean


        Public Shared sm_ConsolidatedNodeStates_PropertyName As String = "ConsolidatedNodeStates"

        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(SharedCluster).FullName)


        Public Event ConsolidatedNodeStatesChanged As EventHandler(Of ConsolidatedNodeStatesChangedEventArgs)
        Private Sub OnConsolidatedNodeStatesChanged()
            RaiseEvent ConsolidatedNodeStatesChanged(Me, New ConsolidatedNodeStatesChangedEventArgs)
        End Sub

        Public Event AllNodesAttemptedChanged As EventHandler(Of EventArgs)
        Private Sub OnAllNodesAttemptedChanged()
            RaiseEvent AllNodesAttemptedChanged(Me, New EventArgs)
        End Sub


        Public Property AllNodesAttempted As Boolean
            Get
                Dim retVal As Boolean = False

                ' A timeout of -1 waits indefinitely, so the read only falls back to False if the
                ' lock cannot be entered at all.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_AllNodesAttempted
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As Boolean)
                Dim eventStateChange As Boolean = False

                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not Me.m_AllNodesAttempted = value Then
                        eventStateChange = True
                        Me.m_AllNodesAttempted = value
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' The event is raised after ExitWriteLock, so handlers can read these properties
                ' again without re-entering a lock this thread already holds.
                If eventStateChange Then
                    OnAllNodesAttemptedChanged()
                End If
            End Set
        End Property

        Public Property ConsolidatedNodeStates As String
            Get
                Dim retVal As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_ConsolidatedNodeStates
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As String)
                Dim eventConsolidateStateChange As Boolean = False

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    ' An identical string changes nothing: no reparse and no event.
                    If m_ConsolidatedNodeStates = value Then

                    ElseIf Not m_ConsolidatedNodeStates = value Then

                        m_ConsolidatedNodeStates = value

                        Try
                            ' If parsing throws, for example on an IP listed twice
                            ' (SortedDictionary.Add rejects duplicate keys), the error is only
                            ' logged. The new string is kept, m_OrderedList keeps its previous
                            ' contents, and the change event still fires.
                            m_OrderedList = GenerateOrderedList(value)
                        Catch ex As Exception
                            sm_Logger.Log(LogLevel.Error, "ShareCluster_ConsolidatedNodeStates Error:" & ex.Message)
                        End Try

                        eventConsolidateStateChange = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If

                If eventConsolidateStateChange Then
                    OnConsolidatedNodeStatesChanged()
                End If

            End Set
        End Property

        Public Property BufferInternalMessages As Boolean
            Get
                Return m_BufferInternalMessages
            End Get
            Set(value As Boolean)
                m_BufferInternalMessages = value
            End Set
        End Property

        Public Sub New()
            m_ThreadLocker = New ReaderWriterLockSlim

            ' The lock starts free, so this always succeeds.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ConsolidatedNodeStates = String.Empty
                m_OrderedList = New SortedDictionary(Of String, NodeStates)
                m_LocalNodeIp = IPAddress.Any
                m_BufferInternalMessages = False
                m_AllNodesAttempted = False

                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Generates the orderedlist from the ConsolidateNodeStates
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>ConsolidateNodeStates: 0.0.0.0.EnumAsString</remarks>
        Private Shared Function GenerateOrderedList(nodeStateData As String) As SortedDictionary(Of String, NodeStates)
            ' An empty input yields an empty list, not Nothing.
            Dim orderedList As New SortedDictionary(Of String, NodeStates)
            Dim parsedIp As IPAddress = Nothing

            If Not String.Equals(nodeStateData, String.Empty) Then

                Dim itemGroup As String() = nodeStateData.Split(New Char() {CChar(",")})


                For Each sl As String In itemGroup
                    Dim cstProp As SapMessageProperty = SapMessageProperty.FromString(sl)

                    ' Entries whose name does not parse as an IP are skipped silently.
                    If IPAddress.TryParse(cstProp.Name.CleanIpString, parsedIp) Then
                        Dim parsedNodeState As NodeStates

                        ' An unknown state name falls back to Idle instead of dropping the node.
                        If Not [Enum].TryParse(cstProp.Value, parsedNodeState) Then
                            parsedNodeState = NodeStates.Idle
                        End If

                        orderedList.Add(parsedIp.GetSortableIp(), parsedNodeState)
                    End If

                Next

            End If

            Return orderedList
        End Function

        ''' <summary>
        ''' The input goes through the ConsolidatedNodeStates setter, so change detection, reparsing
        ''' and the change event all apply. Each node becomes one property string built from its
        ''' endpoint address and its state name.
        ''' </summary>
        Public Sub SetClusterConsolidatedStates(nodes As IList(Of ClusterNode))
            Dim clusterStateProperty As SapMessageProperty
            Dim clusterStateGroups As New List(Of String)

            For Each node As ClusterNode In nodes
                clusterStateProperty = New SapMessageProperty(node.AxiaEndpoint.Address.ToString, node.NodeState.ToString)
                clusterStateGroups.Add(clusterStateProperty.ToString)
            Next

            ConsolidatedNodeStates = String.Join(",", clusterStateGroups)
        End Sub


        Public Function ShouldExecute(rotation As String) As Boolean
            Dim localExists As Boolean = False

            ' If ShouldExecuteOn chooses no node, it returns an empty string, which is then tested
            ' for locality like any other address.
            Dim getAddress As String = ShouldExecuteOn(rotation)
            localExists = getAddress.IsIpLocal

            Return localExists
        End Function

        Public Function IsRemoteClusterNode(address As String) As Boolean
            Dim localAddress As IPAddress = Me.GetLocalNodeIp
            Dim isRemote As Boolean = False

            ' Both sides are compared as exact strings, so the address must use the same text form
            ' as IPAddress.ToString. The local node is never reported as remote.
            If Not String.Equals(address, localAddress.ToString) Then

                For Each nodeIp In Me.m_OrderedList.Keys.ToList
                    If String.Equals(address, nodeIp.CleanIpString) Then
                        isRemote = True
                    End If
                Next
            End If

            Return isRemote
        End Function

        Public Function GetLocalNodeIp() As IPAddress
            Dim retval As IPAddress = IPAddress.Any

            ' The configured address is the fallback result whenever no ordered-list entry matches
            ' this host.
            If Not IPAddress.TryParse(File.MasterSettings.AxiaIP.CleanIpString, retval) Then
                retval = IPAddress.Any
            End If

            Dim parsedIp As IPAddress = IPAddress.Any

            If m_LocalNodeIp.Equals(IPAddress.Any) Then
                Dim nodeAddresses As New List(Of IPAddress)

                ' Only IPv4 addresses of this host are collected for matching.
                Dim hostEntry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)

                If hostEntry IsNot Nothing Then
                    For Each nodeAddress As IPAddress In hostEntry.AddressList
                        If nodeAddress.AddressFamily = AddressFamily.InterNetwork Then
                            nodeAddresses.Add(nodeAddress)
                        End If
                    Next
                End If

                'Parse for the first valid node in order.
                Dim isLocal As Boolean = False

                ' With no known nodes, the configured address is cached. If it was Any or
                ' unparsable, the cache stays Any and resolution is retried later.
                If m_OrderedList.Count = 0 Then
                    Me.m_LocalNodeIp = retval
                Else
                    ' m_OrderedList is read here without the lock. The first key in sort order
                    ' that equals a host address is cached, so a host with several cluster
                    ' addresses always resolves to the lowest one.
                    For Each kvp As KeyValuePair(Of String, NodeStates) In m_OrderedList
                        If IPAddress.TryParse(kvp.Key.CleanIpString, parsedIp) Then
                            'Check if local.
                            For Each testIp As IPAddress In nodeAddresses
                                If parsedIp.Equals(testIp) Then
                                    retval = parsedIp
                                    Me.m_LocalNodeIp = parsedIp
                                    isLocal = True
                                    Exit For
                                End If
                            Next
                        End If

                        If isLocal Then
                            Exit For
                        End If
                    Next
                End If

            Else
                retval = m_LocalNodeIp
            End If

            Return retval
        End Function


        Public Function ShouldExecuteOn(rotation As String) As String
            ' This reads the flag on Cluster.MasterCluster rather than on this instance, and
            ' returns an empty string until it is set.
            If Cluster.MasterCluster.AllNodesAttempted = False Then
                'Only execute once all the Nodes have been attempted for SCADEs.
                Return String.Empty
            End If
            Dim localIp As IPAddress = Me.GetLocalNodeIp
            Dim ChosenIp As IPAddress = Me.GetLocalNodeIp
            Dim ChosenAddress As String = ChosenIp.ToString

            Dim workingOrderedList As List(Of KeyValuePair(Of String, NodeStates)) = New List(Of KeyValuePair(Of String, NodeStates))

            ' The list is snapshotted under the read lock so the rest of the method works on a
            ' stable copy.
            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                workingOrderedList = m_OrderedList.ToList

                Me.m_ThreadLocker.ExitReadLock()
            End If


            Dim currentNodeStates As SortedDictionary(Of String, NodeStates)

            If String.Equals(rotation, String.Empty) Then
                currentNodeStates = New SortedDictionary(Of String, NodeStates)

                For Each kvp As KeyValuePair(Of String, NodeStates) In workingOrderedList
                    currentNodeStates.Add(kvp.Key, kvp.Value)
                Next
            Else
                ' For a non-empty rotation, the rotation's nodes are parsed first. Nodes from the
                ' shared list are then added, or overwrite the rotation's state where both hold
                ' the same key.
                currentNodeStates = GenerateOrderedList(rotation)

                For Each kvp As KeyValuePair(Of String, NodeStates) In workingOrderedList
                    If Not currentNodeStates.ContainsKey(kvp.Key) Then
                        currentNodeStates.Add(kvp.Key, kvp.Value)
                    Else
                        currentNodeStates(kvp.Key) = kvp.Value
                    End If
                Next
            End If


            ' With no nodes at all, the local IP string chosen above is returned unchanged.
            If currentNodeStates.Count > 0 Then
                'Parse through each item on the nodelist.
                ChosenAddress = String.Empty


                ' Either branch below sets doSet for a SyncNewerChangesComplete node, so the first
                ' such node in key order wins whether or not it is local. Example: with entries
                ' A=Idle and B=SyncNewerChangesComplete, B's address is returned. If no node is
                ' complete, the result is an empty string.
                For Each kvp As KeyValuePair(Of String, NodeStates) In currentNodeStates

                    Dim doSet As Boolean = False

                    If kvp.Value = NodeStates.SyncNewerChangesComplete Then
                        'only get SyncNewerChangesComplete nodes
                        Dim testIpAddress As String = kvp.Key.CleanIpString()
                        Dim testIsLocal As Boolean
                        If testIpAddress = localIp.ToString() Then
                            testIsLocal = True
                        Else
                            testIsLocal = False
                        End If

                        If testIsLocal AndAlso kvp.Value = NodeStates.SyncNewerChangesComplete Then

                            'test is local and is SyncNewerChanges
                            doSet = True

                        ElseIf Not testIsLocal Then
                            'if not local address just use the first address in the ordered list for SyncNewerChangesComplete.
                            doSet = True
                        End If


                        If doSet Then
                            If IPAddress.TryParse(testIpAddress, ChosenIp) Then
                                ChosenAddress = ChosenIp.ToString()
                            Else
                                'Can't parse address.
                                ChosenAddress = kvp.Key
                            End If

                            Exit For
                        End If

                    End If

                Next
            End If


            Return ChosenAddress
        End Function

        Public Function GetLocalClusterState() As NodeStates
            ' A node absent from the list counts as SyncNewerChangesComplete.
            Dim localState As NodeStates = NodeStates.SyncNewerChangesComplete
            Dim localAddress As IPAddress = Me.GetLocalNodeIp

            For Each kvp As KeyValuePair(Of String, NodeStates) In Me.m_OrderedList
                If kvp.Key.CleanIpString = localAddress.ToString.CleanIpString Then
                    localState = kvp.Value
                    Exit For
                End If
            Next

            Return localState
        End Function

        Public Function AreAllOnline() As Boolean
            Dim retVal As Boolean = True
            Dim workingNodeStates As New List(Of NodeStates)

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                ' An empty list leaves retVal True, so a cluster with no known nodes counts as all
                ' online.
                workingNodeStates = Me.m_OrderedList.Values.ToList
                m_ThreadLocker.ExitReadLock()
            End If

            For Each ns As NodeStates In workingNodeStates
                ' Only SyncNewerChangesComplete counts as online; every other state, including
                ' Idle from unparsable entries, makes the result False.
                If Not ns = NodeStates.SyncNewerChangesComplete Then
                    retVal = False
                End If
            Next


            Return retVal
        End Function

    End Class

End Namespace
