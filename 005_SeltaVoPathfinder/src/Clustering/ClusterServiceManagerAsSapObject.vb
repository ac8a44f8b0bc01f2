' Provides the abstract base for cluster service managers exposed as Sap objects. It holds Ready,
' LoadComplete and the start time behind one reader-writer lock, and keeps the RemovedItems list
' in step with a persistent removal store. When sub objects are added or removed while not
' loading, it builds their object path, lets subclasses adjust it, and records or clears removal
' entries, so a re-added synchronized item cancels its earlier removal. Subclasses supply the
' store and the loading flag; LoadRemovalsFromDatabase fills RemovedItems from the store, and
' setting LoadComplete to True calls ProcessLoadComplete.
Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering
    Public MustInherit Class ClusterServiceManagerAsSapObject
        Inherits SapObject
        Implements IClusterServiceManager

#Region " Properties "

#Region " Thread Safe Members "

        ''' <summary>
        ''' One lock guards m_Ready, m_LoadComplete and m_LastStarted. The setters release it before
        ''' raising any event, so handlers that read these properties do not run while a write lock
        ''' is held.
        ''' </summary>
        Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim

#End Region

#Region " LoadComplete "

        ''' <summary>
        ''' The same name is used for the property-changed notification, for matching in
        ''' SetPropertyValueByName and GetPropertyValueByName, and in the Set message built by
        ''' GenerateLoadCompleteSetMessage.
        ''' </summary>
        Public Shared sm_LoadComplete_PropertyName As String = "LoadComplete"
        Private m_LoadComplete As Boolean

#Region " RaiseEvents "

        Public Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs) Implements ISapReadyStateChange.ReadyStateChanged

        Protected Sub OnReadyStateChanged(ByVal e As ReadyStateChangedEventArgs)
            RaiseEvent ReadyStateChanged(Me, e)
        End Sub

        Private m_Ready As Boolean
        ''' <summary>
        ''' Whether the manager's items are loaded and usable; a change raises ReadyStateChanged.
        ''' </summary>
        Public Property Ready As Boolean Implements IManager.Ready
            Get
                Dim ret As Boolean = False
                ' A timeout of -1 waits without limit, and the default False is returned only if
                ' the lock is not taken.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Ready
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(value As Boolean)
                Dim changed As Boolean = False
                ' The event is raised after the lock is released and only on a real change, so
                ' setting the same value twice raises it once.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_Ready <> value Then
                        m_Ready = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' The new value is passed in the event args, not re-read, so handlers see the
                ' value this call set.
                If changed Then OnReadyStateChanged(New ReadyStateChangedEventArgs(value))
            End Set
        End Property

#End Region

#Region " Accessors "

        Public Property LoadComplete() As Boolean Implements IClusterServiceManager.LoadComplete
            Get
                Dim result As Boolean = False
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = Me.m_LoadComplete
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
            Set(ByVal value As Boolean)
                Dim valueChanged As Boolean = False
                ' On a change to True, ProcessLoadComplete runs before the property-changed
                ' notification; a change to False only notifies.
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Me.m_LoadComplete <> value Then
                        Me.m_LoadComplete = value
                        valueChanged = True
                    End If
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If valueChanged Then
                    If value Then
                        ProcessLoadComplete()
                    End If
                    Me.OnSapObjectPropertyChanged(sm_LoadComplete_PropertyName, Nothing)
                End If
            End Set
        End Property

#Region "Called Methods"

        ''' <summary>
        ''' Hook for subclasses, empty here. It runs on the setter's thread after the lock has been
        ''' released.
        ''' </summary>
        Protected Overridable Sub ProcessLoadComplete()
        End Sub

#End Region

#End Region
#End Region

#Region " Ping "

        Public Shared sm_Ping_PropertyName As String = "Ping"

        Public ReadOnly Property Ping() As String Implements IClusterServiceManager.Ping
            Get
                ' Always returns the same fixed text, whatever the manager's state.
                Return "Pong"
            End Get
        End Property

#End Region

#Region " LastStarted "

        Public Shared sm_LastStarted_PropertyName As String = "LastStarted"
        ''' <summary>
        ''' Set once in the constructor to the construction time; nothing in this class changes it
        ''' afterwards.
        ''' </summary>
        Private m_LastStarted As DateTimeOffset

        Public ReadOnly Property LastStarted() As DateTimeOffset Implements IClusterServiceManager.LastStarted
            Get
                ' DateTimeOffset.MinValue is returned only if the read lock is not taken.
                Dim result As DateTimeOffset = DateTimeOffset.MinValue
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = Me.m_LastStarted
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
        End Property

#End Region

#Region " RemovedItems "

#Region " Subscriptions "

        ''' <summary>
        ''' Declared WithEvents so that the Handles clauses below follow the instance assigned in
        ''' the constructor.
        ''' </summary>
        Protected WithEvents cm_RemovedItems As RemovedClusterItems

#End Region

#Region " Accessors "

        Public ReadOnly Property RemovedItems() As RemovedClusterItems Implements IClusterServiceManager.RemovedItems
            Get
                Return Me.cm_RemovedItems
            End Get
        End Property

#End Region
#End Region

#Region " Abstract "

#Region " Properties "

        ''' <summary>
        ''' Object where removals are stored
        ''' </summary>
        Protected MustOverride ReadOnly Property RemovalDataStore() As IStoreClusterRemovals

        ''' <summary>
        ''' Gets if cluster is in the process of a load operation
        ''' </summary>
        Protected MustOverride ReadOnly Property _IsLoading() As Boolean

#End Region

#End Region

#End Region

#Region " Constructor "

        Public Sub New()
            ' Only the two lock-guarded fields are written here; the MustOverride store and
            ' loading members are not called during construction.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_LoadComplete = False
                Me.m_LastStarted = DateTimeOffset.Now()
                Me.m_ThreadLocker.ExitWriteLock()
            End If
            ' Assigning the WithEvents field also attaches the SubObjectAdded and SubObjectRemoved
            ' handlers to this list.
            Me.cm_RemovedItems = New RemovedClusterItems
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Returns the path unchanged by default. The handlers below pass each item path through it
        ''' before it reaches the store or RemovedItems, but descendant keys from
        ''' GetSubClusterItemObjects are used unadjusted.
        ''' </summary>
        Protected Overridable Function AdjustObjectRemovalPathIfNeeded(ByVal objectPath As String) As String
            Return objectPath
        End Function

#Region " Event Handlers "

        Protected Overridable Sub cm_RemovedItems_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectAdded
            ' The copy has this manager appended to its object path and is handed to
            ' _SubObjectAdded, so the path built below includes the manager.
            Dim newE As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            Me._SubObjectAdded(sender, newE, True)
            ' While _IsLoading is true the store is not written, so removals added to the list
            ' during a load are not written back to the store.
            If Not Me._IsLoading() Then
                Dim removedItem As ClusterItemRemoval = TryCast(e.AddedOrRemoved, ClusterItemRemoval)
                If removedItem IsNot Nothing Then
                    ' The store key combines the extended path from newE with the removal object
                    ' itself.
                    Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(newE.ObjectPath, e.AddedOrRemoved)
                    objectPath = Me.AdjustObjectRemovalPathIfNeeded(objectPath)
                    Me.RemovalDataStore.AddRemovalItem(objectPath, removedItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mirrors the add handler: the same path is built and adjusted, and the matching entry is
        ''' deleted from the store.
        ''' </summary>
        Protected Overridable Sub cm_RemovedItems_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectRemoved
            Dim newE As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            Me._SubObjectRemoved(sender, newE, True)
            If Not Me._IsLoading() Then
                Dim removedItem As ClusterItemRemoval = TryCast(e.AddedOrRemoved, ClusterItemRemoval)
                If removedItem IsNot Nothing Then
                    Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(newE.ObjectPath, e.AddedOrRemoved)
                    objectPath = Me.AdjustObjectRemovalPathIfNeeded(objectPath)
                    Me.RemovalDataStore.RemoveRemovalItem(objectPath, removedItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Re-adding an item while not loading clears removal records for it and for its
        ''' synchronized descendants, unless the item came in through a mount.
        ''' </summary>
        Private Sub ClusterServiceManagerAsObject_SubObjectAdded(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectAdded
            If e.AddedOrRemoved IsNot Nothing Then
                'Test if being added and not loaded we need to check if the item has a removal.
                If Not Me._IsLoading Then
                    Dim theClusterItem As IClusterItem = TryCast(e.AddedOrRemoved, IClusterItem)
                    If theClusterItem IsNot Nothing Then
                        Dim theObjectPath As String = SapMessage.GenerateObjectPathFromObjectList(e.ObjectPath, theClusterItem)
                        theObjectPath = Me.AdjustObjectRemovalPathIfNeeded(theObjectPath)
                        ' For example, a non-empty MountPointPath, or any parent in the path that
                        ' mounts the next one, marks the item as mounted, and then no removal
                        ' records are touched.
                        Dim isMount As Boolean = ObjectAddedOrRemovedIsMount(e)

                        ' Items marked NoSynchronize never have their own removal cleared. The
                        ' loop below still checks each descendant's own type.
                        If theClusterItem.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize AndAlso Not isMount Then
                            Me.RemovedItems.ProcessRemovalOfRemoval(theObjectPath)
                        End If
                        If Not isMount Then
                            ' Descendants are collected recursively with mounts excluded, each
                            ' keyed by its full path under theObjectPath.
                            For Each kvp As KeyValuePair(Of String, IClusterItem) In GetSubClusterItemObjects(theClusterItem, theObjectPath, False)
                                If kvp.Value IsNot Nothing AndAlso kvp.Value.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                                    Me.RemovedItems.ProcessRemovalOfRemoval(kvp.Key)
                                End If
                            Next
                        End If
                    End If
                End If

                'Set Observation
                Dim raiseChangeObject As IRaiseSapIdChange = TryCast(e.AddedOrRemoved, IRaiseSapIdChange)
                If raiseChangeObject IsNot Nothing Then
                    ' The subscription is made even while loading, so later id changes keep
                    ' removal paths current. It is paired with RemoveHandler in the removed
                    ' handler.
                    AddHandler raiseChangeObject.SapIdChanged, AddressOf SubObject_SapIdChanged
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removing a synchronized, unmounted item while not loading records a removal for that
        ''' item's path only; its descendants get no entries here.
        ''' </summary>
        Private Sub ClusterServiceManagerAsObject_SubObjectRemoved(ByVal sender As Object, ByVal e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectRemoved
            If e.AddedOrRemoved IsNot Nothing Then
                If Not Me._IsLoading Then
                    Dim theClusterItem As IClusterItem = TryCast(e.AddedOrRemoved, IClusterItem)
                    If theClusterItem IsNot Nothing AndAlso theClusterItem.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                        Dim theObjectPath As String = SapMessage.GenerateObjectPathFromObjectList(e.ObjectPath, theClusterItem)
                        theObjectPath = Me.AdjustObjectRemovalPathIfNeeded(theObjectPath)
                        Dim isMount As Boolean = ObjectAddedOrRemovedIsMount(e)
                        Dim triggerRemove As Boolean = True

                        ' Only a SapMessage with SystemItem_ClusterQuiet set suppresses the
                        ' record; no originating data, or data of another type, leaves
                        ' triggerRemove True.
                        If e.OriginatingData IsNot Nothing Then
                            Dim msg = TryCast(e.OriginatingData, SapMessage)
                            If msg IsNot Nothing Then
                                If msg.SystemItem_ClusterQuiet Then
                                    triggerRemove = False
                                End If
                            End If
                        End If

                        If triggerRemove AndAlso Not isMount Then
                            Me.RemovedItems.ProcessAdditionOfRemoval(theObjectPath)
                        End If
                    End If
                End If

                'Unset observation
                Dim raiseChangeObject As IRaiseSapIdChange = TryCast(e.AddedOrRemoved, IRaiseSapIdChange)
                If raiseChangeObject IsNot Nothing Then
                    RemoveHandler raiseChangeObject.SapIdChanged, AddressOf SubObject_SapIdChanged
                End If
            End If
        End Sub

        Private Sub SubObject_SapIdChanged(sender As Object, e As SapIdChangedEventArgs)
            ' Senders that are not cluster items, or that are NoSynchronize, are ignored.
            Dim theClusterItem As IClusterItem = TryCast(sender, IClusterItem)
            If theClusterItem IsNot Nothing AndAlso theClusterItem.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                ' This code will change the old removed objects path that have expired (deleted on remote and this is old Id) to the New Id OR update any information messages to the new Id.
                Dim parentsOfTheItem As IList(Of String) = SapMessage.GetEnumeratedObjectPath(New SapMessage(SapMessage.Operations.Indi, theClusterItem.PrimaryObjectPath, Nothing, Nothing), False)
                parentsOfTheItem.RemoveAt(parentsOfTheItem.Count - 1)

                ' Both paths are rebuilt the same way: the parents joined by the object separator,
                ' then the type, the id separator and the encapsulated old or new id. Each result
                ' is then adjusted.
                Dim oldPath As String = Me.AdjustObjectRemovalPathIfNeeded(String.Join(SapMessage.GetObjectSeparator, parentsOfTheItem) & SapMessage.GetObjectSeparator() & theClusterItem.SapObjectType() & Lwcp.LwcpMessageBase.GetIdSeparator() & SapMessage.EncapsulateObjectId(e.OldId))
                Dim newPath As String = Me.AdjustObjectRemovalPathIfNeeded(String.Join(SapMessage.GetObjectSeparator, parentsOfTheItem) & SapMessage.GetObjectSeparator() & theClusterItem.SapObjectType() & Lwcp.LwcpMessageBase.GetIdSeparator() & SapMessage.EncapsulateObjectId(e.NewId))

                ' The path under the old id gains a removal, and any removal recorded under the
                ' new id is cleared, so the item is not treated as removed under its new id.
                Me.RemovedItems.ProcessAdditionOfRemoval(oldPath)
                Me.RemovedItems.ProcessRemovalOfRemoval(newPath)
            End If
        End Sub

#End Region

#Region " Clustering "

#Region " Removals "

        Protected Sub LoadRemovalsFromDatabase()
            ' Only the dictionary values are used; the keys are ignored. Each value is added with
            ' the second argument True.
            Dim removalList As Dictionary(Of String, ClusterItemRemoval) = Me.RemovalDataStore.GetRemovals()
            For Each removedObj As KeyValuePair(Of String, ClusterItemRemoval) In removalList
                Me.RemovedItems.AddRemoval(removedObj.Value, True)
            Next
        End Sub

#End Region

#Region " Shared "

        ''' <summary>
        ''' Walks sub objects depth-first. A sub object that is not an IClusterItem is skipped
        ''' together with its whole subtree, because recursion only follows cluster items. For
        ''' example, a child C with its own child D gives two keys: base, separator, C's name with
        ''' id; then that path, separator, D's name with id. On a duplicate key the first entry is
        ''' kept.
        ''' </summary>
        Public Shared Function GetSubClusterItemObjects(ByVal item As IClusterItem, ByVal baseObjectPath As String, ByVal includeMounts As Boolean) As Dictionary(Of String, IClusterItem)
            Dim result As New Dictionary(Of String, IClusterItem)
            For Each subObject As ISapObject In item.GetSapSubObjects(True, includeMounts)
                Dim clusterItem As IClusterItem = TryCast(subObject, IClusterItem)
                If clusterItem IsNot Nothing Then
                    Dim objectPath As String = baseObjectPath & SapMessage.GetObjectSeparator & clusterItem.GetSapObjectNameWithId
                    If Not result.ContainsKey(objectPath) Then
                        result.Add(objectPath, clusterItem)
                    End If
                    For Each subItem As KeyValuePair(Of String, IClusterItem) In ClusterServiceManagerAsSapObject.GetSubClusterItemObjects(clusterItem, objectPath, includeMounts)
                        If Not result.ContainsKey(subItem.Key) Then
                            result.Add(subItem.Key, subItem.Value)
                        End If
                    Next
                End If
            Next
            Return result
        End Function


        ''' <summary>
        ''' An empty ObjectPath with an empty MountPointPath gives False. For example, with a path
        ''' of P0, P1, P2 it checks whether P0 mounts P1, then P1 mounts P2, then P2 mounts the
        ''' added object, and stops at the first hit.
        ''' </summary>
        Public Shared Function ObjectAddedOrRemovedIsMount(ByVal e As SubObjectAddRemoveEventArgs) As Boolean
            Dim result As Boolean = False
            If e.MountPointPath() <> String.Empty Then
                result = True
            ElseIf e.ObjectPath.Count > 0 Then
                For index As Integer = 0 To e.ObjectPath.Count - 2
                    If e.ObjectPath(index).IsObjectMounted(e.ObjectPath(index + 1)) Then
                        result = True
                        Exit For
                    End If
                Next
                If Not result Then
                    If e.ObjectPath.Last.IsObjectMounted(e.AddedOrRemoved) Then
                        result = True
                    End If
                End If
            End If
            Return result
        End Function

#End Region

#End Region

#Region " Sap "

        Public Function GenerateLoadCompleteSetMessage(Optional ByVal basePath As String = "") As SapMessage
            ' No separator is inserted, so basePath must already end with whatever separator the
            ' full path needs.
            Dim result As New SapMessage(SapMessage.Operations.Set, basePath & Me.GetSapObjectNameWithId, Nothing, Nothing)
            result.PropertyList.Add(New SapMessageProperty(sm_LoadComplete_PropertyName, "True").ToString())
            Return result
        End Function

        Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of ISapObject)
            Dim result As New List(Of ISapObject)
            ' RemovedItems comes first, ahead of the base sub objects, so walks over this
            ' manager's sub objects also reach the removal list.
            result.Add(Me.RemovedItems)
            result.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return result
        End Function

#Region " PropertyValue "

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim updated As Boolean = False
            ' Values are cleaned and then lowercased, so "TRUE", "t" and "1" all mean true. Any
            ' other value changes nothing.
            Dim cleanString As String = Lwcp.LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                Select Case cleanString.ToLower
                    Case "t", "true", "1"
                        ' The current value is checked first, so the returned list names the
                        ' property only on a real change; for example, "true" when Ready is
                        ' already True returns an empty list.
                        If Not Me.Ready Then
                            Me.Ready = True
                            updated = True
                        End If
                    Case "f", "false", "0"
                        If Me.Ready Then
                            Me.Ready = False
                            updated = True
                        End If
                End Select
            ElseIf String.Equals(PropertyName, sm_LoadComplete_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                Select Case cleanString.ToLower
                    Case "t", "true", "1"
                        If Not Me.LoadComplete Then
                            Me.LoadComplete = True
                            updated = True
                        End If
                    Case "f", "false", "0"
                        If Me.LoadComplete Then
                            Me.LoadComplete = False
                            updated = True
                        End If
                End Select
            End If

            Dim result As New List(Of String)
            If (updated) Then
                ' The caller's spelling of the name is returned, not a normalized one.
                result.Add(PropertyName)
            End If
            Return result
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim result As Object = Nothing
            If String.Equals(propertyName, sm_LoadComplete_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = Me.LoadComplete
            ElseIf String.Equals(propertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                result = Me.Ready
            ElseIf String.Equals(propertyName, sm_Ping_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = Me.Ping
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                result = Me.FriendlyName
            ElseIf String.Equals(propertyName, sm_LastStarted_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                result = Me.LastStarted
            End If

            ' Any name not matched here falls back to GetBasePropertyValueByName. A FriendlyName
            ' of Nothing also falls through to that lookup.
            If result Is Nothing Then
                result = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return result
        End Function

#End Region

#End Region

#End Region
    End Class

End Namespace
