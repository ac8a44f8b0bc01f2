' An abstract list base that acts as a cluster service manager. It guards its load-complete, ready
' and start-time state with one reader-writer lock, and exposes that state through the name-based
' property get and set used by Sap messages. It also keeps a RemovedItems list and a store
' supplied by the derived class in step. Removing a synchronized cluster item records its object
' path as a removal; re-adding it, or changing its id, clears the matching record. Derived classes
' supply _IsLoading, which turns this bookkeeping off during loads, and RemovalDataStore.
Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering
    Public MustInherit Class ClusterServiceManagerAsList(Of T)
        Inherits SapObjectList(Of T)
        Implements IClusterServiceManager

        ''' <summary>
        ''' Single lock shared by LoadComplete, Ready and LastStarted, created in each constructor
        ''' before any of them is read. Every TryEnter call passes -1, so it waits without a
        ''' timeout; if it still returns False, getters fall back to their defaults (False or
        ''' MinValue).
        ''' </summary>
        Protected m_ThreadLocker As ReaderWriterLockSlim

#Region "cm_LoadComplete"
        Private m_LoadComplete As Boolean
        Public Shared sm_LoadComplete_PropertyName As String = "LoadComplete"
        ''' <summary>
        ''' The setter only records whether the value changed while holding the write lock.
        ''' ProcessLoadComplete and the change notification run after the lock is released, so
        ''' handlers and overrides can read these properties; by default ReaderWriterLockSlim throws
        ''' on recursive entry. Setting the same value twice does nothing the second time.
        ''' </summary>
        Public Property LoadComplete As Boolean Implements IClusterServiceManager.LoadComplete
            Get
                Dim ret As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_LoadComplete
                    m_ThreadLocker.ExitReadLock()

                End If
                Return ret
            End Get
            Set(value As Boolean)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_LoadComplete <> value Then
                        m_LoadComplete = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If changed Then
                    ' The hook runs only on a False to True transition; a True to False change
                    ' only raises the property notification.
                    If value Then
                        ProcessLoadComplete()
                    End If
                    OnSapObjectPropertyChanged(sm_LoadComplete_PropertyName)
                End If
            End Set
        End Property

#End Region
#Region "cm_Ping"

        Public Shared sm_Ping_PropertyName As String = "Ping"

        ''' <summary>
        ''' Constant reply, so a remote GetPropertyValueByName("Ping") can check that the manager
        ''' answers.
        ''' </summary>
        Public ReadOnly Property Ping As String Implements IClusterServiceManager.Ping
            Get
                Return "Pong"
            End Get
        End Property
#End Region
#Region "cm_LastStarted"
        Private m_LastStarted As DateTimeOffset
        Public Shared sm_LastStarted_PropertyName As String = "LastStarted"
        ''' <summary>
        ''' Set only in the constructors, so it reports when this instance was created.
        ''' </summary>
        Public ReadOnly Property LastStarted() As DateTimeOffset Implements IClusterServiceManager.LastStarted
            Get
                Dim ret As DateTimeOffset = DateTimeOffset.MinValue
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_LastStarted
                    m_ThreadLocker.ExitReadLock()

                End If
                Return ret
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Persistent store of removals; the RemovedItems handlers write to it and
        ''' LoadRemovalsFromDatabase reads from it.
        ''' </summary>
        Protected MustOverride ReadOnly Property RemovalDataStore() As IStoreClusterRemovals


#Region "cm_RemovedItems"

        Public Shared sm_RemovedItems_PropertyName As String = "RemovedItems"

        Public ReadOnly Property RemovedItems As RemovedClusterItems Implements IClusterServiceManager.RemovedItems
            Get
                Return cm_RemovedItems
            End Get
        End Property

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below attach to whatever instance the
        ''' constructors assign.
        ''' </summary>
        Protected WithEvents cm_RemovedItems As RemovedClusterItems
#End Region

        Public Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs) Implements ISapReadyStateChange.ReadyStateChanged
        Protected Sub OnReadyStateChanged(e As ReadyStateChangedEventArgs)
            RaiseEvent ReadyStateChanged(Me, e)
        End Sub

        Private m_Ready As Boolean
        ''' <summary>
        ''' Whether the manager's items are loaded and usable; a change raises ReadyStateChanged.
        ''' </summary>
        Public Property Ready As Boolean Implements IManager.Ready
            Get
                Dim ret As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Ready
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(value As Boolean)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_Ready <> value Then
                        m_Ready = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' Raised outside the lock, and only when the value actually changed.
                If changed Then OnReadyStateChanged(New ReadyStateChangedEventArgs(value))
            End Set
        End Property

        ''' <summary>
        ''' While True, the handlers below skip store writes and removal bookkeeping, so reloading
        ''' existing state does not write it back or alter it.
        ''' </summary>
        Protected MustOverride ReadOnly Property _IsLoading() As Boolean

        ''' <summary>
        ''' Both constructors do the same setup and differ only in the base constructor they call.
        ''' </summary>
        Public Sub New()
            m_ThreadLocker = New System.Threading.ReaderWriterLockSlim
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_LoadComplete = False
                m_LastStarted = DateTimeOffset.Now
                m_ThreadLocker.ExitWriteLock()
            End If
            cm_RemovedItems = New RemovedClusterItems
        End Sub


        Public Sub New(appendSelf As Boolean)
            MyBase.New(appendSelf)
            m_ThreadLocker = New System.Threading.ReaderWriterLockSlim
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_LoadComplete = False
                m_LastStarted = DateTimeOffset.Now
                m_ThreadLocker.ExitWriteLock()

            End If
            cm_RemovedItems = New RemovedClusterItems
        End Sub

        Protected Overridable Sub ProcessLoadComplete()

        End Sub

        ''' <summary>
        ''' After the base handling, a new ClusterItemRemoval is persisted under its full object
        ''' path: the event path with this manager appended, then the removal itself. Other object
        ''' types and additions made while loading are not stored.
        ''' </summary>
        Protected Overridable Sub cm_RemovedItems_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectAdded
            _SubObjectAddedBase(sender, e, False)
            If Not _IsLoading Then
                Dim cr As ClusterItemRemoval = TryCast(e.AddedOrRemoved, ClusterItemRemoval)
                If cr IsNot Nothing Then
                    Dim se As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
                    Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(se.ObjectPath, e.AddedOrRemoved)
                    RemovalDataStore.AddRemovalItem(objectPath, cr)
                End If

            End If
        End Sub

        ''' <summary>
        ''' Mirror of the add handler: deletes the removal's record from the store under the same
        ''' path construction.
        ''' </summary>
        Protected Overridable Sub cm_RemovedItems_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectRemoved
            _SubObjectRemovedBase(sender, e, False)
            If Not _IsLoading Then
                Dim cr As ClusterItemRemoval = TryCast(e.AddedOrRemoved, ClusterItemRemoval)
                If cr IsNot Nothing Then
                    Dim se As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
                    Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(se.ObjectPath, e.AddedOrRemoved)
                    RemovalDataStore.RemoveRemovalItem(objectPath, cr)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Routes the list's own events to overridable methods so derived classes can extend the
        ''' behaviour.
        ''' </summary>
        Private Sub ClusterServiceManagerAsList_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectAdded
            HandleSubObjectAdded(sender, e)
        End Sub

        Private Sub ClusterServiceManagerAsList_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectRemoved
            HandleSubObjectRemoved(sender, e)
        End Sub

        ''' <summary>
        ''' When a cluster item enters the list, any earlier removal record for its path is cleared,
        ''' so it is no longer treated as deleted. Each synchronized descendant's record is cleared
        ''' as well, even when the item itself is not synchronized. Mounts are skipped. The
        ''' SapIdChanged subscription is made even while loading, so every tracked item gets one.
        ''' </summary>
        Protected Overridable Sub HandleSubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs)
            If e.AddedOrRemoved IsNot Nothing Then
                If Not _IsLoading Then
                    Dim cr As IClusterItem = TryCast(e.AddedOrRemoved, IClusterItem)
                    If cr IsNot Nothing Then
                        Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(e.ObjectPath, cr)
                        Dim isMount As Boolean = ClusterServiceManagerAsSapObject.ObjectAddedOrRemovedIsMount(e)
                        If cr.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize AndAlso isMount = False Then

                            RemovedItems.ProcessRemovalOfRemoval(objectPath)
                        End If
                        If Not isMount Then
                            For Each sci In ClusterServiceManagerAsSapObject.GetSubClusterItemObjects(cr, objectPath, False)
                                If sci.Value IsNot Nothing Then
                                    If sci.Value.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                                        RemovedItems.ProcessRemovalOfRemoval(sci.Key)
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If

                Dim sr As IRaiseSapIdChange = TryCast(e.AddedOrRemoved, IRaiseSapIdChange)
                If sr IsNot Nothing Then
                    AddHandler sr.SapIdChanged, AddressOf SubObject_SapIdChanged
                End If
            End If
        End Sub

        ''' <summary>
        ''' When a synchronized, non-mount cluster item leaves the list, its path is recorded as a
        ''' removal. Descendants are not recorded individually. A SapMessage marked ClusterQuiet
        ''' suppresses the record, so a quiet removal leaves no trace. The handler is unsubscribed
        ''' regardless of the loading state, matching the add path.
        ''' </summary>
        Protected Overridable Sub HandleSubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs)
            If e.AddedOrRemoved IsNot Nothing Then
                If Not _IsLoading Then
                    Dim cr As IClusterItem = TryCast(e.AddedOrRemoved, IClusterItem)
                    If cr IsNot Nothing Then
                        If cr.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                            Dim objectPath As String = SapMessage.GenerateObjectPathFromObjectList(e.ObjectPath, cr)
                            Dim isMount As Boolean = ClusterServiceManagerAsSapObject.ObjectAddedOrRemovedIsMount(e)
                            Dim processAdd As Boolean = True
                            If e.OriginatingData IsNot Nothing Then
                                Dim m As SapMessage = TryCast(e.OriginatingData, SapMessage)
                                If m IsNot Nothing AndAlso m.SystemItem_ClusterQuiet = True Then
                                    processAdd = False
                                End If
                            End If
                            If processAdd AndAlso
                        isMount = False Then
                                RemovedItems.ProcessAdditionOfRemoval(objectPath)
                            End If
                        End If

                    End If
                End If

                Dim sr As IRaiseSapIdChange = TryCast(e.AddedOrRemoved, IRaiseSapIdChange)
                If sr IsNot Nothing Then
                    RemoveHandler sr.SapIdChanged, AddressOf SubObject_SapIdChanged
                End If
            End If
        End Sub

        ''' <summary>
        ''' Treats an id change as removing the old path and adding the new one. The old path gains
        ''' a removal record, and any record for the new path is cleared.
        ''' </summary>
        Private Sub SubObject_SapIdChanged(sender As Object, e As SapIdChangedEventArgs)
            Dim si As IClusterItem = TryCast(sender, IClusterItem)
            If si IsNot Nothing Then
                If si.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                    Dim m As LwcpMessageBase = New SapMessage(SapMessage.Operations.Indi, si.PrimaryObjectPath)
                    ' The last segment of the enumerated path is the item's own type and id. It is
                    ' dropped and rebuilt below with the old and new ids, so the parent segments
                    ' are shared.
                    Dim objectPath As IList(Of String) = m.GetEnumeratedObjectPath(False)
                    objectPath.RemoveAt(objectPath.Count - 1)
                    ' Layout: parent segments joined by the object separator, then separator,
                    ' object type, id separator and the encapsulated id.
                    Dim oId As String = String.Join(SapMessage.GetObjectSeparator, objectPath) & SapMessage.GetObjectSeparator & si.SapObjectType & LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(e.OldId)
                    Dim nId As String = String.Join(SapMessage.GetObjectSeparator, objectPath) & SapMessage.GetObjectSeparator & si.SapObjectType & LwcpMessageBase.GetIdSeparator & SapMessage.EncapsulateObjectId(e.NewId)

                    RemovedItems.ProcessAdditionOfRemoval(oId)
                    RemovedItems.ProcessRemovalOfRemoval(nId)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fills RemovedItems from the store's stored entries, using only the values. The second
        ''' argument of AddRemoval is passed as True.
        ''' </summary>
        Protected Sub LoadRemovalsFromDatabase()
            Dim rems = RemovalDataStore.GetRemovals
            For Each cr In rems
                RemovedItems.AddRemoval(cr.Value, True)
            Next
        End Sub

        ''' <summary>
        ''' Builds a Set message addressed to this object that sets LoadComplete to True. A receiver
        ''' applying it through SetPropertyValueByName runs ProcessLoadComplete on the transition.
        ''' </summary>
        Public Function GenerateLoadCompleteSetMessage() As SapMessage
            Dim msg As New SapMessage(SapMessage.Operations.Set, GetSapObjectNameWithId)
            msg.PropertyList.Add(New SapMessageProperty(sm_LoadComplete_PropertyName, "True").ToString)
            Return msg
        End Function

        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim ret As New List(Of ISapObject)
            ' RemovedItems is listed first, ahead of the base sub-objects, and is included
            ' regardless of the two flags.
            ret.Add(RemovedItems)
            ret.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return ret
        End Function

        ''' <summary>
        ''' Handles Ready and LoadComplete here, accepting t/true/1 and f/false/0 after CleanString,
        ''' case-insensitively. The result is a list holding the property name when the value
        ''' actually changed. Otherwise, including an unchanged value or an unrecognised token, the
        ''' call falls through to the base. Example: ("ready", "1") while Ready is False sets it and
        ''' returns {"ready"}; the same call again reaches the base implementation.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim retVal As Boolean = False
            Dim newValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                Select Case newValue.ToLower
                    Case "t", "true", "1"
                        If Ready = False Then
                            Ready = True
                            retVal = True
                        End If
                    Case "f", "false", "0"
                        If Ready = True Then
                            Ready = False
                            retVal = True
                        End If
                End Select
            ElseIf String.Equals(PropertyName, sm_LoadComplete_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                Select Case newValue.ToLower
                    Case "t", "true", "1"
                        If LoadComplete = False Then
                            LoadComplete = True
                            retVal = True
                        End If
                    Case "f", "false", "0"
                        If LoadComplete = True Then
                            LoadComplete = False
                            retVal = True
                        End If
                End Select
            End If
            Dim lst As New System.Collections.Generic.List(Of String)
            If retVal Then
                lst.Add(PropertyName)
            ElseIf retVal = False AndAlso lst.Count = 0 Then
                lst = MyBase.SetPropertyValueByName(PropertyName, value)
            End If
            Return lst

        End Function

        ''' <summary>
        ''' Values found here are boxed Booleans, the Ping string or the start time, so the base is
        ''' consulted only for other names or when FriendlyName returns Nothing.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim retobj As Object = Nothing
            If String.Equals(propertyName, sm_LoadComplete_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retobj = LoadComplete()
            ElseIf String.Equals(propertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                retobj = Ready
            ElseIf String.Equals(propertyName, sm_Ping_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retobj = Ping
            ElseIf String.Equals(propertyName, sm_LastStarted_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retobj = LastStarted()
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                retobj = FriendlyName()
            End If
            If retobj Is Nothing Then retobj = MyBase.GetPropertyValueByName(propertyName)
            Return retobj
        End Function
    End Class

End Namespace
