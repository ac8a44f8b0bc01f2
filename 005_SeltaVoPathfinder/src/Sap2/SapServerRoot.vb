' Keeps a case-insensitive index from fully resolved object paths to lookup points for the whole
' object tree under this root, and answers protocol messages (get, set, init, nuke, sync,
' subscribe, unsubscribe) against it. Sub-object add, remove and id-change events rebuild index
' entries under a write lock. Path added or removed events are then raised and pending mount
' requests settled after the lock is released. Property changes of indexed objects become Indi
' messages, one per indexed path, raised through DirectSapPropertyChanged. Messages whose first
' path element belongs to a redirector are forwarded to it before any local lookup is tried.
Imports System.Threading
Imports NLog
Imports SeltaVo.Collections.Concurrent.Indexed.Generic
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2
    ''' <summary>
    ''' Members of the root are IManager instances. GetSelectedObjects enumerates them directly when
    ''' the message path is the object separator or "_", and IsRedirectObjectPath scans them in
    ''' order to find redirectors and redirector lists.
    ''' </summary>
    <SapSubObjectList(New Type() {})> <SapObject(".", False, False, False)> Public Class SapServerRoot
        Inherits SapObjectList(Of IManager)
        Implements ISapRoot

        ''' <summary>
        ''' Taken for writing, with an unlimited wait, around index rebuilds in _SubObjectAdded and
        ''' RemoveObjectFromCache; lookups elsewhere read the concurrent dictionary without it. The
        ''' default ReaderWriterLockSlim policy forbids recursion, so code running while it is held
        ''' must not re-enter either of those methods on the same thread, or the second enter
        ''' throws.
        ''' </summary>
        Protected m_ThreadLocker As New ReaderWriterLockSlim
        ''' <summary>
        ''' The key is a resolved path in which each element is a name, the id separator and an id.
        ''' The value records the object, its diversion path, the key text itself and, for mount
        ''' entries, the mount point path. One object can sit under several keys: its primary path
        ''' plus every path listed in its MountedAtPaths.
        ''' </summary>
        Protected m_PathToObjectDictionary As New System.Collections.Concurrent.ConcurrentDictionary(Of String, LookupPoint)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Raised by ProcessChangedProperty once per cached path of a changed object, and only
        ''' after all messages for that change are built, so handlers receive a complete batch for
        ''' the change.
        ''' </summary>
        Public Event DirectSapPropertyChanged As EventHandler(Of SapPropertyChangedEventArgs) Implements ISapRoot.DirectSapPropertyChanged
        Private Sub OnDirectSapPropertyChanged(e As SapPropertyChangedEventArgs)
            RaiseEvent DirectSapPropertyChanged(Me, e)
        End Sub
        ''' <summary>
        ''' Relays failures from redirectors wired up in SapServerRoot_CollectionChanged and
        ''' SapServerRoot_SubObjectAdded, with this root as the sender instead of the redirector.
        ''' </summary>
        Public Event RedirectorFailed(sender As Object, e As RedirectorFailedEventArgs)
        Private Sub OnRedirectorFailed(e As RedirectorFailedEventArgs)
            RaiseEvent RedirectorFailed(Me, e)
        End Sub
        ''' <summary>
        ''' Raised by _SubObjectAdded for each path that was newly indexed, after the write lock is
        ''' released. The arguments carry whether the object hides its cluster data and whether the
        ''' path is a mount entry.
        ''' </summary>
        Public Event ObjectPathAdded As EventHandler(Of ObjectPathAddedOrRemovedEventArgs) Implements ISapRoot.ObjectPathAdded
        Private Sub OnObjectPathAdded(e As ObjectPathAddedOrRemovedEventArgs)
            RaiseEvent ObjectPathAdded(Me, e)
        End Sub
        ''' <summary>
        ''' Raised by RemoveObjectFromCache for each of the removed object's own paths; descendant
        ''' paths removed along with them raise nothing.
        ''' </summary>
        Public Event ObjectPathRemoved As EventHandler(Of ObjectPathAddedOrRemovedEventArgs) Implements ISapRoot.ObjectPathRemoved
        Private Sub OnObjectPathRemoved(e As ObjectPathAddedOrRemovedEventArgs)
            RaiseEvent ObjectPathRemoved(Me, e)
        End Sub
        ''' <summary>
        ''' Carries the LastUpdate notice built by ProcessLastUpdatedSingle, together with the
        ''' cluster item found at the inspected path, or Nothing when there is none.
        ''' </summary>
        Public Event ProcessClusterMessageAgainstSubscriptions As EventHandler(Of SapRaiseMessageEventArgs) Implements ISapRoot.ProcessClusterMessageAgainstSubscriptions
        Private Sub OnProcessClusterMessageAgainstSubscriptions(e As SapRaiseMessageEventArgs)
            RaiseEvent ProcessClusterMessageAgainstSubscriptions(Me, e)
        End Sub
        ''' <summary>
        ''' Objects that host mount points have their NeedSapObjectForMounting event routed here by
        ''' _SubObjectAdded; RemoveObjectFromCache detaches that relay again.
        ''' </summary>
        Public Event NeedMountedSapObject As EventHandler(Of NeedSapObjectForMountingEventArgs) Implements ISapRoot.NeedMountedSapObject
        Private Sub OnNeedMountedSapObject(e As NeedSapObjectForMountingEventArgs)
            RaiseEvent NeedMountedSapObject(Me, e)
        End Sub
        ''' <summary>
        ''' SetObjectValue sends mount-point sets home through this event, and SyncObjectValue sends
        ''' quiet deletes, sets and constructor replays; the useLocal flag and the sending client
        ''' are passed through untouched.
        ''' </summary>
        Public Event NeedSendSapMessageHome As EventHandler(Of NeedSendSapMessageHomeEventArgs) Implements ISapRoot.NeedSendSapMessageHome
        Private Sub OnNeedSendSapMessageHome(message As SapMessage, useLocal As Boolean, sender As ISapClient)
            RaiseEvent NeedSendSapMessageHome(Me, New NeedSendSapMessageHomeEventArgs(message, useLocal, sender))
        End Sub

        ''' <summary>
        ''' Pending mounts are keyed by the requested path, and each entry holds the paths of the
        ''' objects waiting for it. Keys are compared ordinally and case-insensitively, like the
        ''' path index.
        ''' </summary>
        Private cm_PendingMounts As New System.Collections.Concurrent.ConcurrentDictionary(Of String, PendingMount)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' GetObjectValue hands any message addressed to this path, compared without case, to
        ''' HandleJsonRequest, and ConvertResponseToJson uses the same path for its wrapping reply.
        ''' The field is shared and writable across all instances, so changing it moves both.
        ''' </summary>
        Public Shared JSON_ROOT As String = "Json#0"
        ''' <summary>
        ''' Set at the end of every Dispose(Boolean) call, so a second Dispose skips clearing the
        ''' index and disposing members.
        ''' </summary>
        Private disposedValue As Boolean

        ''' <summary>
        ''' sm_Logger, used by every log call in this class, is bound once per type to a logger
        ''' named after the full type name.
        ''' </summary>
        Shared Sub New()
            sm_Logger = LogManager.GetLogger(GetType(SapServerRoot).FullName)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Re-raises a redirector's failure as this root's own RedirectorFailed event.
        ''' </summary>
        Private Sub Redirector_RedirectorFailed(sender As Object, e As RedirectorFailedEventArgs)
            OnRedirectorFailed(e)
        End Sub

        ''' <summary>
        ''' Walks the path one prefix at a time and collects the indexed object at each prefix.
        ''' Writing the object separator as '.' and the id separator as '#', for A#0.B#1.C#2 it
        ''' looks up A#0, then A#0.B#1, then A#0.B#1.C#2. The result is all-or-nothing: a missing
        ''' prefix yields an empty list rather than a partial chain. When the full path is indexed,
        ''' its object is the last element.
        ''' </summary>
        Private Function GenerateObjectListFromPath(objectPath As String) As List(Of ISapObject)
            Dim returnObjectList As New List(Of ISapObject)
            Dim enumerableObjectPath As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(objectPath)
            Dim testObjectPath As String = String.Empty
            For Each pathElement In enumerableObjectPath
                If testObjectPath = String.Empty Then
                    testObjectPath = pathElement
                Else
                    testObjectPath &= SapMessage.GetObjectSeparator() & pathElement
                End If
                Dim foundLookup As LookupPoint = Nothing
                If Me.m_PathToObjectDictionary.TryGetValue(testObjectPath, foundLookup) Then
                    returnObjectList.Add(foundLookup.LookupObject)
                Else
                    ' Discarding what was gathered keeps callers from treating a broken chain as a
                    ' shorter valid one.
                    returnObjectList = New List(Of ISapObject)
                    Exit For
                End If
            Next
            Return returnObjectList
        End Function

        ''' <summary>
        ''' Primary path first, when set, then every mounted-at path. An object with neither yields
        ''' an empty list, which leaves SapObject_SapIdChanged, ProcessChangedProperty and
        ''' RemoveObjectFromCache with nothing to do for it.
        ''' </summary>
        Private Shared Function GetObjectsPathList(targetObject As ISapObject) As List(Of String)
            Dim returnStringList As New List(Of String)  'this may not be thread safe.  Consider a lock if it does not behave well.
            If Not targetObject.PrimaryObjectPath = String.Empty Then
                returnStringList.Add(targetObject.PrimaryObjectPath)

            End If
            returnStringList.AddRange(targetObject.MountedAtPaths.Values)
            Return returnStringList
        End Function
        ''' <summary>
        ''' An id change makes every indexed path of the object stale, since each path embeds the
        ''' id. For each old path, the ancestor chain, diversion object and mount point are recorded
        ''' while the entries still exist. The object's paths and their descendants are then
        ''' removed, and each record is replayed through _SubObjectAdded to build paths with the new
        ''' id. Reversing the order would lose the chains, because GenerateObjectListFromPath reads
        ''' the very entries being removed.
        ''' </summary>
        Private Sub SapObject_SapIdChanged(sender As Object, e As SapIdChangedEventArgs)
            Dim changingObjectPaths As List(Of String) = Nothing

            Dim changingObj As ISapObject = TryCast(sender, ISapObject)
            If changingObj IsNot Nothing Then
                changingObjectPaths = GetObjectsPathList(changingObj)
                If changingObjectPaths.Count > 0 Then
                    Dim changingLookups As New List(Of LookupPoint)
                    For Each changingPath In changingObjectPaths
                        Dim foundLookupPoint As LookupPoint = Nothing
                        If Me.m_PathToObjectDictionary.TryGetValue(changingPath, foundLookupPoint) AndAlso foundLookupPoint IsNot Nothing Then
                            changingLookups.Add(foundLookupPoint)
                        End If
                    Next

                    Dim subobjectAddRemoveList As New List(Of SubObjectAddRemoveEventArgs)
                    For Each changingLookup In changingLookups
                        ' The chain comes from the old path, which is still indexed here, so its
                        ' last element is the changing object itself. Dropping it leaves only the
                        ' ancestors, which is what the re-add arguments expect.
                        Dim objectpathList As List(Of ISapObject) = GenerateObjectListFromPath(changingLookup.ObjectPathText)
                        If objectpathList.Last Is changingLookup.LookupObject Then
                            objectpathList.Remove(objectpathList.Last)
                        End If
                        Dim diversionObject As IDivertsToDeviceBranch = Nothing
                        ' Resolving the diverter now keeps set operations on the re-added paths
                        ' routed to the same diverter as before the id change.
                        If Not changingLookup.DiversionObjectPath = String.Empty Then
                            Dim ddiversionLookup As LookupPoint = Nothing
                            If Me.m_PathToObjectDictionary.TryGetValue(changingLookup.DiversionObjectPath, ddiversionLookup) AndAlso ddiversionLookup IsNot Nothing AndAlso ddiversionLookup.LookupObject IsNot Nothing Then
                                diversionObject = TryCast(ddiversionLookup.LookupObject, IDivertsToDeviceBranch)
                            End If
                        End If

                        Dim readdArgs As New SubObjectAddRemoveEventArgs(changingLookup.LookupObject, objectpathList, diversionObject, Nothing)
                        ' A mount entry keeps its mount point, at the level that makes the object's
                        ' chain (its ancestors plus itself) a mount entry again.
                        If changingLookup.MountPointPath <> String.Empty Then
                            readdArgs.MountPointPath = changingLookup.MountPointPath
                            ' GenerateAddedPaths makes a mount entry when the chain plus the
                            ' object counts MountPointLevel + 2. With two ancestors the level
                            ' becomes 1, and two ancestors plus the object gives 3, which equals 1
                            ' + 2, so the re-added path becomes a mount entry again.
                            readdArgs.MountPointLevel = objectpathList.Count - 1
                        End If
                        subobjectAddRemoveList.Add(readdArgs)

                    Next
                    ' Passing Nothing as originating data means the ObjectPathRemoved events
                    ' raised for this id change carry no source message.
                    RemoveObjectFromCache(changingObj, Nothing)
                    For Each e2 In subobjectAddRemoveList
                        _SubObjectAdded(e2)
                    Next

                End If

            End If


        End Sub
        ''' <summary>
        ''' Builds name, id separator and id for each chain element and then for the target, joined
        ''' by the object separator. An empty id becomes "0". An id containing either separator is
        ''' wrapped in brackets, so a later split still finds the element boundaries. For a chain
        ''' holding Devices with no id and a target Dev with id a.b, the result is
        ''' Devices#0.Dev#[a.b].
        ''' </summary>
        Private Function GenerateObjectPath(targetObject As ISapObject, objectPath As List(Of ISapObject)) As String
            'generates a fully resolved objectpath.
            Dim thisObjectPathList As New List(Of String)
            For Each item In objectPath
                Dim iSapItem As ISapObject = TryCast(item, ISapObject)
                If iSapItem IsNot Nothing Then
                    Dim itemIdText As String = iSapItem.SapId
                    If StringExtensions.IsNullOrEmpty(itemIdText) Then
                        itemIdText = "0"
                    End If
                    If itemIdText.Contains(SapMessage.GetObjectSeparator()) OrElse itemIdText.Contains(LwcpMessageBase.GetIdSeparator()) Then
                        itemIdText = String.Format("[{0}]", itemIdText)
                    End If
                    thisObjectPathList.Add(iSapItem.GetSapObjectName & LwcpMessageBase.GetIdSeparator() & itemIdText)
                End If

            Next
            Dim itemId As String
            Dim iSap As ISapObject = targetObject
            Dim thisObjectPathText As String
            If iSap IsNot Nothing Then
                itemId = iSap.SapId
                If StringExtensions.IsNullOrEmpty(itemId) Then
                    itemId = "0"
                End If
                If itemId.Contains(SapMessage.GetObjectSeparator()) OrElse itemId.Contains(LwcpMessageBase.GetIdSeparator()) Then
                    itemId = String.Format("[{0}]", itemId)
                End If
                thisObjectPathList.Add(iSap.GetSapObjectName & LwcpMessageBase.GetIdSeparator() & itemId)
            End If


            ' With no chain elements and a null target the result is empty, which
            ' GenerateAddedPaths treats as nothing to index.
            thisObjectPathText = String.Join(SapMessage.GetObjectSeparator(), thisObjectPathList.ToArray)

            Return thisObjectPathText
        End Function
        ''' <summary>
        ''' Returns the chain prefix up to and including the diverter, built from each part's name
        ''' with id, or an empty string if the diverter is not on the chain. For chain [A#0, D#2,
        ''' B#1] and diverter D#2 the result is A#0.D#2; the loop stops at the diverter, so later
        ''' parts are left out.
        ''' </summary>
        Private Function GenerateDiversionObjectPath(diversionObject As ISapObject, fullObjectList As List(Of ISapObject)) As String
            'the user message will contain the user provided object path, which is not normalized (is not fully resolved, not contain zero values)
            Dim thisDiversionObjectPathText As String = String.Empty
            Dim diversionAppliesToThisBranch As Boolean = False
            For Each objPart In fullObjectList
                If thisDiversionObjectPathText = String.Empty Then
                    thisDiversionObjectPathText = objPart.GetSapObjectNameWithId
                Else
                    thisDiversionObjectPathText &= SapMessage.GetObjectSeparator() & objPart.GetSapObjectNameWithId
                End If
                If objPart Is diversionObject Then
                    diversionAppliesToThisBranch = True
                    Exit For
                End If
            Next
            If Not diversionAppliesToThisBranch Then
                thisDiversionObjectPathText = String.Empty
            End If
            Return thisDiversionObjectPathText
        End Function
        ''' <summary>
        ''' Indexes addedObject and everything below it and returns only paths that were not indexed
        ''' before. Candidates are the object itself or, for an enumerable, its members plus an
        ''' appending list's sub-objects, minus anything already on the chain. Each candidate
        ''' becomes a mount entry at exactly the mount level, or else a primary entry that sets its
        ''' PrimaryObjectPath and attaches change handlers. Each candidate's sub-objects and
        ''' enumerable members are then indexed recursively. Existing keys are skipped, so repeating
        ''' a pass adds nothing. Runs under _SubObjectAdded's write lock.
        ''' </summary>
        Private Function GenerateAddedPaths(addedObject As ISapObject, objectPath As List(Of ISapObject), ByVal diversionObject As IDivertsToDeviceBranch, mountPointLevel As Integer, mountPointPath As String) As List(Of String)

            ' Will return the generated paths from the addedObject and all its sub-Objects down a FULL branch (ie, not an sapobjectlist, ISapObjectList, but and object that contains IIncludesSubObjects)
            Dim returnStringList As New List(Of String)
            Dim returnObjectList As New List(Of ISapObject)
            ' A copy, so dropping the root or inserting a list does not touch the caller's list;
            ' the untouched objectPath is still used for the Contains checks and the diverter scan
            ' below.
            Dim objectPathList As List(Of ISapObject) = objectPath.ToList

            Dim thisDiversionObject As IDivertsToDeviceBranch = diversionObject
            Dim thisMountPointLevel As Integer = mountPointLevel
            Dim thisMountPointPath As String = mountPointPath

            ' The root is not a path element, so it is dropped from the front when a caller passes
            ' it in.
            If objectPathList.Count > 0 AndAlso objectPathList.First Is Me Then
                objectPathList.RemoveAt(0)
            End If

            Dim addedSapObject As ISapObject = addedObject
            Dim addedAddedSapObject As Boolean = False

            Dim addedObjectIEnum As IEnumerable = TryCast(addedObject, IEnumerable)

            If addedObjectIEnum IsNot Nothing Then
                ' Since the added object is an enumerable, we will assume that it is an SapObjectList.  All its subobjects will also be added.
                ' In that case, if it is not already in the object path list, we will put it in there.
                Dim addedSapObjectList As ISapObjectList = TryCast(addedObjectIEnum, ISapObjectList)
                ' Only lists whose AppendSelf is set and that are not yet on the chain become a
                ' path element of their own members.
                If addedSapObjectList IsNot Nothing AndAlso DirectCast(addedSapObjectList, SeltaVo.Collections.Concurrent.IAppendSelf).AppendSelf AndAlso Not objectPathList.Contains(DirectCast(addedSapObjectList, ISapObject)) Then
                    If objectPathList.Count = 0 AndAlso Not objectPath.Contains(addedSapObject) Then  ' If the objectPathList is empty, and the object path does not contain the add object, then it means we'd better add the addedsapObject.  This can happen if we are initing an object to the serverroot, for example Init Devices when server root already contains Devices
                        returnObjectList.Add(addedSapObject)
                        addedAddedSapObject = True
                    End If
                    ' Otherwise the list itself is put at the head of the chain, so its members'
                    ' paths are built through it.
                    If Not addedAddedSapObject Then
                        objectPathList.Insert(0, DirectCast(addedSapObjectList, ISapObject))
                    End If

                    ' The list's own sub-objects, mounts included, join the candidates unless they
                    ' are already on the chain.
                    For Each subObj In DirectCast(addedSapObjectList, ISapObject).GetSapSubObjects(True, True)
                        If Not objectPath.Contains(subObj) Then
                            returnObjectList.Add(subObj)
                        End If
                    Next
                    ' Removing before adding leaves exactly one subscription even when the same
                    ' list is processed again; RemoveHandler on a delegate that was never attached
                    ' does nothing.
                    RemoveHandler DirectCast(addedSapObjectList, ISapObject).SapObjectPropertyChanged, AddressOf _SapObjectPropertyChanged
                    AddHandler DirectCast(addedSapObjectList, ISapObject).SapObjectPropertyChanged, AddressOf _SapObjectPropertyChanged
                    Dim sapSap As IRaiseSapIdChange = TryCast(addedSapObjectList, IRaiseSapIdChange)

                    If sapSap IsNot Nothing Then
                        RemoveHandler sapSap.SapIdChanged, AddressOf SapObject_SapIdChanged
                        AddHandler sapSap.SapIdChanged, AddressOf SapObject_SapIdChanged
                    End If
                End If

                ' Members that are not ISapObject are skipped; the rest become candidates unless
                ' they are already on the original chain.
                For Each addedItem In addedObjectIEnum
                    addedSapObject = TryCast(addedItem, ISapObject)
                    If addedSapObject IsNot Nothing Then
                        If Not objectPath.Contains(addedSapObject) Then
                            returnObjectList.Add(addedSapObject)
                        End If
                    End If
                Next
            Else
                ' A plain object is its own single candidate, unless it is already on the chain.
                If Not objectPathList.Contains(addedObject) Then
                    returnObjectList.Add(addedObject)
                End If
            End If

            ' The diverter nearest the end of the original chain wins, falling back to the one
            ' passed in. For chain [A, D1, B, D2] with D1 and D2 both diverters, the result is D2.
            For Each item In objectPath
                Dim newPathDiverter As IDivertsToDeviceBranch = TryCast(item, IDivertsToDeviceBranch)
                If newPathDiverter IsNot Nothing Then
                    thisDiversionObject = newPathDiverter
                End If
            Next

            ' For each candidate a path is built, the candidate is indexed if that path is new,
            ' and the candidate's own subtree is then indexed by recursion.
            For Each addedItem In returnObjectList
                'create current path.
                Dim testObjectPathList As List(Of ISapObject)
                Dim addAddedItem As Boolean


                testObjectPathList = objectPathList.ToList
                ' The added object sits directly on the chain; any other candidate is one of its
                ' members or sub-objects and so gets the added object as its parent. Adding list
                ' L#0 under chain [P#0] gives L#0 the path P#0.L#0 and its member M#1 the path
                ' P#0.L#0.M#1.
                If addedItem Is addedObject Then
                    addAddedItem = False
                Else
                    testObjectPathList.Add(addedObject)
                    addAddedItem = True
                End If
                ' A candidate that is itself a diverter diverts its own path; otherwise the
                ' inherited diverter applies.
                Dim newDiverter As IDivertsToDeviceBranch = TryCast(addedItem, IDivertsToDeviceBranch)
                Dim diversionObject2 As IDivertsToDeviceBranch

                If newDiverter IsNot Nothing Then
                    diversionObject2 = newDiverter
                Else
                    diversionObject2 = thisDiversionObject
                End If

                Dim newObjectPath As String = GenerateObjectPath(addedItem, testObjectPathList)
                If Not newObjectPath = String.Empty Then
                    Dim addWasAdded As Boolean = False
                    Dim actualObjectPathList As List(Of ISapObject) = testObjectPathList.ToList
                    actualObjectPathList.Add(addedItem)
                    ' A path already in the index is left as it is: no new lookup point, no
                    ' handler wiring, and it is not reported as added.
                    If Not m_PathToObjectDictionary.ContainsKey(newObjectPath) Then
                        ' Mount entries are made only at the exact level. With MountPointLevel 1
                        ' and a chain of two elements, the candidate plus its chain counts 3,
                        ' equal to 1 + 2, so it becomes a mount entry. Its sub-objects recurse
                        ' with level 2 and a chain of three, giving 4 = 2 + 2, so they are mount
                        ' entries as well.
                        If Not thisMountPointPath = String.Empty AndAlso actualObjectPathList.Count = thisMountPointLevel + 2 Then
                            Dim diversionPath As String
                            ' The diversion path is the diverter's primary path; when that is
                            ' still empty, it is rebuilt from the candidate's own chain.
                            If diversionObject2 IsNot Nothing Then
                                diversionPath = diversionObject2.PrimaryObjectPath
                                If diversionPath = String.Empty Then
                                    diversionPath = GenerateDiversionObjectPath(diversionObject2, actualObjectPathList)
                                End If
                            Else
                                diversionPath = String.Empty
                            End If
                            ' A mount entry keeps the mount point path and leaves the object's
                            ' PrimaryObjectPath as it is, so the object stays reachable through
                            ' its home path as well.
                            m_PathToObjectDictionary.TryAdd(newObjectPath, New LookupPoint(addedItem, diversionPath, newObjectPath, thisMountPointPath))

                            ' Recording the path in MountedAtPaths lets GetObjectsPathList find it
                            ' later for property changes and removal.
                            If Not addedItem.MountedAtPaths.ContainsKey(newObjectPath) Then
                                addedItem.MountedAtPaths.TryAdd(newObjectPath, newObjectPath)
                            End If

                        Else

                            ' If the same object is indexed under several non-mount paths, the
                            ' last one processed becomes its primary path.
                            addedItem.PrimaryObjectPath = newObjectPath
                            Dim diversionPath As String
                            If diversionObject2 IsNot Nothing Then
                                diversionPath = diversionObject2.PrimaryObjectPath
                                If diversionPath = String.Empty Then
                                    diversionPath = GenerateDiversionObjectPath(diversionObject2, actualObjectPathList)
                                End If
                            Else
                                diversionPath = String.Empty
                            End If

                            m_PathToObjectDictionary.TryAdd(newObjectPath, New LookupPoint(addedItem, diversionPath, newObjectPath, String.Empty))

                            ' Indexing cluster data pushes its LastUpdate up as the SubVersion of
                            ' its ancestors. UpdateParentalSubversion starts one level above the
                            ' path it is given. For ordinary data at A.B.C the parent path A.B is
                            ' passed, so A is the first object raised. A removal record at A.B.R
                            ' passes its own path, so A.B is raised first.
                            Dim clusterItem As Clustering.IClusterData = TryCast(addedItem, Clustering.IClusterData)
                            If clusterItem IsNot Nothing Then
                                Dim clusterRemove As Clustering.ClusterItemRemoval = TryCast(clusterItem, Clustering.ClusterItemRemoval)
                                Dim parentPath As String
                                If clusterRemove IsNot Nothing Then
                                    parentPath = clusterItem.PrimaryObjectPath
                                Else
                                    parentPath = SapMessage.GetParentObjectPath(clusterItem.PrimaryObjectPath)
                                End If

                                If Not String.Equals(parentPath, String.Empty) Then
                                    UpdateParentalSubversion(parentPath, clusterItem.LastUpdate)
                                End If
                            End If

                        End If
                        ' Set only on this newly indexed branch, so handlers below are attached
                        ' once per new path.
                        addWasAdded = True
                        returnStringList.Add(newObjectPath)

                    End If
                    ' Remove-then-add keeps a single subscription even when an object is indexed
                    ' under more than one new path.
                    If addWasAdded Then
                        RemoveHandler addedItem.SapObjectPropertyChanged, AddressOf _SapObjectPropertyChanged
                        AddHandler addedItem.SapObjectPropertyChanged, AddressOf _SapObjectPropertyChanged

                        Dim sapSap As IRaiseSapIdChange = TryCast(addedItem, IRaiseSapIdChange)

                        If sapSap IsNot Nothing Then
                            RemoveHandler sapSap.SapIdChanged, AddressOf SapObject_SapIdChanged
                            AddHandler sapSap.SapIdChanged, AddressOf SapObject_SapIdChanged
                        End If

                    End If
                End If

                Dim updatedObjectPath As List(Of ISapObject) = testObjectPathList.ToList
                addedSapObject = addedItem
                ' A PathfinderCore is indexed like anything else but its subtree is not walked;
                ' _SubObjectAdded likewise ignores additions whose chain passes through one.
                Dim pathCore As DeviceManagement.Devices.TORVAVO.PathfinderCore = TryCast(addedItem, DeviceManagement.Devices.TORVAVO.PathfinderCore)
                If addedSapObject IsNot Nothing AndAlso pathCore Is Nothing Then
                    updatedObjectPath.Add(addedSapObject)
                    ' Sub-objects recurse with the diverter passed into this call, while
                    ' enumerable members below recurse with the diverter chosen for this
                    ' candidate.
                    For Each subObj1 In addedSapObject.GetSapSubObjects(True, True)
                        Dim subMountLevel As Integer
                        Dim subMountPath As String
                        ' Below a mount, each child extends the mount point path by its own name
                        ' with id and moves one level deeper; outside a mount the path stays empty
                        ' and the level zero.
                        If Not thisMountPointPath = String.Empty Then
                            subMountLevel = thisMountPointLevel + 1
                            subMountPath = thisMountPointPath & SapMessage.GetObjectSeparator() & subObj1.GetSapObjectNameWithId
                        Else
                            subMountLevel = 0
                            subMountPath = String.Empty
                        End If
                        Dim addedPaths As List(Of String) = GenerateAddedPaths(subObj1, updatedObjectPath, diversionObject, subMountLevel, subMountPath)
                        If addedPaths.Count > 0 Then
                            returnStringList.AddRange(addedPaths)
                        End If

                    Next
                    ' An object that is also enumerable has each ISapObject member indexed through
                    ' a recursive call too, with the same mount bookkeeping; a member reachable
                    ' both ways is indexed once because existing keys are skipped.
                    Dim objectEnum As IEnumerable = TryCast(addedSapObject, IEnumerable)

                    If objectEnum IsNot Nothing Then
                        For Each iitem In objectEnum
                            Dim iSapItem As ISapObject = TryCast(iitem, ISapObject)

                            If iSapItem IsNot Nothing Then
                                Dim subMountLevel As Integer
                                Dim subMountPath As String
                                If Not thisMountPointPath = String.Empty Then
                                    subMountLevel = thisMountPointLevel + 1
                                    subMountPath = thisMountPointPath & SapMessage.GetObjectSeparator() & iSapItem.GetSapObjectNameWithId
                                Else
                                    subMountLevel = 0
                                    subMountPath = String.Empty
                                End If

                                Dim addedPaths As List(Of String) = GenerateAddedPaths(iSapItem, updatedObjectPath, diversionObject2, subMountLevel, subMountPath)
                                If addedPaths.Count > 0 Then
                                    returnStringList.AddRange(addedPaths)
                                End If

                            End If
                        Next
                    End If


                End If
            Next
            Return returnStringList
        End Function


        ''' <summary>
        ''' Keeps the root's event wiring in step with its member list. An added redirector has its
        ''' failures relayed and, when its client is an internal client, that client's mount
        ''' requests are answered by this root. A deleted redirector is unwired. Other change types
        ''' do nothing.
        ''' </summary>
        Private Sub SapServerRoot_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs) Handles Me.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim testRedirector As ISapRedirector
                testRedirector = TryCast(e.ChangedItem, ISapRedirector)
                If testRedirector IsNot Nothing Then
                    Dim interalSapClient As InternalSap.SapInternalClient
                    interalSapClient = TryCast(testRedirector.ClientToService, InternalSap.SapInternalClient)

                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler testRedirector.RedirectorFailed, AddressOf Redirector_RedirectorFailed
                        If interalSapClient IsNot Nothing Then
                            AddHandler interalSapClient.SapObjectForMountingRequested, AddressOf m_Client_SapObjectForMountingRequested
                        End If
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler testRedirector.RedirectorFailed, AddressOf Redirector_RedirectorFailed
                        If interalSapClient IsNot Nothing Then
                            RemoveHandler interalSapClient.SapObjectForMountingRequested, AddressOf m_Client_SapObjectForMountingRequested
                        End If
                    End If
                End If
            End If

        End Sub
        ''' <summary>
        ''' When the requested path belongs to redirectors, the request goes to each redirector's
        ''' internal client, and clients of other kinds are skipped. Otherwise, and only when the
        ''' request came from an internal client, the root tries to fill the mount from its own
        ''' index or queues it as pending.
        ''' </summary>
        Private Sub m_Client_SapObjectForMountingRequested(sender As Object, e As NeedSapObjectForMountingEventArgs)
            Dim foundRedirectors As List(Of ISapRedirector) = Nothing
            If IsRedirectObjectPath(New SapMessage(SapMessage.Operations.Get, e.ObjectPath, Nothing, Nothing), foundRedirectors) Then
                For Each foundRedirector In foundRedirectors
                    Dim interalSapClient As InternalSap.SapInternalClient  'these should all be internal clients.
                    interalSapClient = TryCast(foundRedirector.ClientToService, InternalSap.SapInternalClient)
                    If interalSapClient IsNot Nothing Then
                        interalSapClient.RequestMount(e)
                    End If
                Next

            Else

                Dim interalSapClient As InternalSap.SapInternalClient = TryCast(sender, InternalSap.SapInternalClient)
                If interalSapClient IsNot Nothing Then
                    AttemptToFillMount(e.MountRequestingObject, e.ObjectPath)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Called for each newly indexed path: every object waiting for that path is found by its
        ''' recorded path and offered the new object. The requester list is copied first because
        ''' AttemptToFillMount removes requesters from the same collection during the loop. A
        ''' requester that can no longer be found stays recorded.
        ''' </summary>
        Public Sub CheckAddedObjectForPendingMounts(addedPath As String, addedObject As ISapObject)
            Dim foundPendingMount As PendingMount = Nothing

            If Me.cm_PendingMounts.TryGetValue(addedPath, foundPendingMount) Then
                Dim locallistrequestedby As List(Of String) = foundPendingMount.RequestedBy.Values.ToList
                For Each requestby In locallistrequestedby
                    Dim foundRequestedBy As ISapObject = Me.FindObject(requestby, False, False)
                    If foundRequestedBy IsNot Nothing Then
                        Me.AttemptToFillMount(foundRequestedBy, addedPath)
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' If the path resolves, the first object found is handed to the requester, and the
        ''' requester is recorded on that object. The requester is then dropped from the path's
        ''' pending entry, which is removed once empty, and the result is True. If the path does not
        ''' resolve, the requester is added to the path's pending entry, created when absent, and
        ''' the result is False. Requesters are keyed by their primary path.
        ''' </summary>
        Public Function AttemptToFillMount(mountRequestingObject As ISapObject, objectPathToMount As String) As Boolean
            ' A Static local in an instance method gives one lock per root instance; it keeps the
            ' check-then-remove and check-then-create steps on cm_PendingMounts from interleaving.
            Static pendingMountLocker As New ReaderWriterLockSlim
            Dim retval As Boolean = False
            Dim returnValue As ISapObject
            ' The lookup sets no include-mounts flag, so a path that is itself a mount entry does
            ' not count as found.
            Dim foundobjects As Dictionary(Of String, ISapObject) = Me.GetSelectedObjects(New SapMessage(SapMessage.Operations.Get, objectPathToMount, Nothing, Nothing))
            Dim foundPendingMount As PendingMount = Nothing
            Dim requestedByPath As String
            Dim removedValue As String = String.Empty


            If foundobjects.Count > 0 Then
                ' If it is in the cache, then
                ' A) Call the owner's found routine.
                returnValue = foundobjects.Values.First
                mountRequestingObject.DiscoveredSapObjectForMounting(returnValue, objectPathToMount)
                returnValue.AddMountedBy(mountRequestingObject)
                retval = True
                ' Then, attempt to remove it from the pending mount list ( the entry may not be on the list, so ensure no crash ocurs)
                If pendingMountLocker.TryEnterWriteLock(-1) Then

                    If Me.cm_PendingMounts.TryGetValue(objectPathToMount, foundPendingMount) Then  'important, do not change the variable that is holding the indexed object
                        requestedByPath = Me.FindObjectPath(mountRequestingObject)
                        If foundPendingMount.RequestedBy.TryRemove(requestedByPath, removedValue) AndAlso foundPendingMount.RequestedBy.Count = 0 Then 'important, do not change the variable that is holding the indexed object
                            Me.cm_PendingMounts.TryRemove(objectPathToMount, foundPendingMount)    'important, do not change the variable that is holding the indexed object
                        End If
                    End If
                    pendingMountLocker.ExitWriteLock()
                End If

            Else
                ' If it is NOT in the cache,
                ' Add it to the pendingMount list ONLY IF it is not already in the pending mount list.  If it is on the pending mount list, then another server has already started to pull this object and instruct the requesting object to mount it.
                If pendingMountLocker.TryEnterWriteLock(-1) Then
                    Dim thispending As PendingMount
                    requestedByPath = Me.FindObjectPath(mountRequestingObject)
                    ' Repeated requests from the same object for the same path leave one record,
                    ' since TryAdd on an existing key does nothing.
                    If Me.cm_PendingMounts.TryGetValue(objectPathToMount, foundPendingMount) Then
                        foundPendingMount.RequestedBy.TryAdd(requestedByPath, requestedByPath)
                    Else
                        thispending = New PendingMount(objectPathToMount, requestedByPath)
                        Me.cm_PendingMounts.TryAdd(thispending.RequestedObjectPath, thispending)
                    End If
                    pendingMountLocker.ExitWriteLock()
                End If
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Indexing comes first, so the new paths exist before any redirector handler can fire;
        ''' remove-then-add keeps one failure subscription when CollectionChanged already wired the
        ''' redirector.
        ''' </summary>
        Private Sub SapServerRoot_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectAdded
            _SubObjectAdded(e)

            If e.AddedOrRemoved IsNot Nothing Then
                Dim thisRedirector As ISapRedirector = TryCast(e.AddedOrRemoved, ISapRedirector)
                If thisRedirector IsNot Nothing Then
                    RemoveHandler thisRedirector.RedirectorFailed, AddressOf Redirector_RedirectorFailed
                    AddHandler thisRedirector.RedirectorFailed, AddressOf Redirector_RedirectorFailed
                End If
            End If

        End Sub
        ''' <summary>
        ''' Ignores additions whose chain runs through a PathfinderCore. Otherwise the new paths are
        ''' generated and indexed under the write lock. With the lock released, each path gets an
        ''' ObjectPathAdded, a mount-hosting object is asked for its mounts, and pending mounts for
        ''' the path are settled. Doing this outside the lock lets handlers call back into the root
        ''' without re-entering it. If generation throws, the error is logged and no events follow,
        ''' but entries indexed before the throw remain.
        ''' </summary>
        Protected Sub _SubObjectAdded(e As SubObjectAddRemoveEventArgs)
            ' Add all items with their higher object path.
            Dim addedObject As ISapObject
            Dim addedObjectPaths As List(Of String)
            Dim iClusterHide As Clustering.IClusterHide
            Dim objectPassesMountTest As Boolean
            Dim foundLookupPoint As LookupPoint

            Dim containsCoreObject As Boolean = False
            For Each pathItem In e.ObjectPath
                Dim CoreObject As DeviceManagement.Devices.TORVAVO.PathfinderCore = TryCast(pathItem, DeviceManagement.Devices.TORVAVO.PathfinderCore)
                If CoreObject IsNot Nothing Then
                    containsCoreObject = True
                End If
            Next

            If Not containsCoreObject Then

                addedObjectPaths = New List(Of String)
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Try
                        addedObjectPaths = GenerateAddedPaths(e.AddedOrRemoved, e.ObjectPath, e.DiversionObject, e.MountPointLevel, e.MountPointPath)

                    Catch ex As Exception
                        sm_Logger.Log(LogLevel.Error, "Failed to generate added paths")

                    End Try
                    Me.m_ThreadLocker.ExitWriteLock()
                End If

                If addedObjectPaths.Count > 0 Then
                    For Each addedPath In addedObjectPaths

                        addedObject = Nothing
                        foundLookupPoint = Nothing
                        If Me.m_PathToObjectDictionary.TryGetValue(addedPath, foundLookupPoint) Then

                            If foundLookupPoint IsNot Nothing Then

                                addedObject = foundLookupPoint.LookupObject
                            End If

                            objectPassesMountTest = False

                            ' A non-empty mount point path marks a mount entry; the flag travels
                            ' in the event arguments so handlers can tell mounted copies from home
                            ' paths.
                            If Not foundLookupPoint.MountPointPath = String.Empty Then
                                objectPassesMountTest = True
                            End If

                            ' Objects that hide cluster data are flagged in the second argument.
                            iClusterHide = TryCast(addedObject, Clustering.IClusterHide)
                            If iClusterHide IsNot Nothing Then
                                OnObjectPathAdded(New ObjectPathAddedOrRemovedEventArgs(addedPath, True, addedObject, e.OriginatingData, objectPassesMountTest))
                            Else
                                OnObjectPathAdded(New ObjectPathAddedOrRemovedEventArgs(addedPath, False, addedObject, e.OriginatingData, objectPassesMountTest))
                            End If
                            ' The root relays this object's mount requests as
                            ' NeedMountedSapObject; RequestMountObjects(False) then asks the
                            ' object to start requesting.
                            If addedObject.HostsMountPoints Then
                                AddHandler addedObject.NeedSapObjectForMounting, AddressOf MountRequestedBy_NeedSapObjectForMounting
                                DirectCast(addedObject, ISapObjectMounting).RequestMountObjects(False)
                            End If


                            ' Runs after the mount wiring so an object added here can also satisfy
                            ' requests queued earlier for its path.
                            CheckAddedObjectForPendingMounts(addedPath, addedObject)
                        End If
                    Next
                End If


            End If

        End Sub

        ''' <summary>
        ''' The cache entries go first; then a removed redirector stops relaying its failures.
        ''' </summary>
        Private Sub SapServerRoot_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles Me.SubObjectRemoved
            RemoveObjectFromCache(e.AddedOrRemoved, e.OriginatingData)

            If e.AddedOrRemoved IsNot Nothing Then
                Dim thisRedirector As ISapRedirector = TryCast(e.AddedOrRemoved, ISapRedirector)
                If thisRedirector IsNot Nothing Then

                    RemoveHandler thisRedirector.RedirectorFailed, AddressOf Redirector_RedirectorFailed

                End If
            End If
        End Sub

        Private Sub MountRequestedBy_NeedSapObjectForMounting(sender As Object, e As NeedSapObjectForMountingEventArgs)
            OnNeedMountedSapObject(e)
        End Sub

        ''' <summary>
        ''' Each of the object's own paths is recorded with its object and mount flag before
        ''' removal. Under the write lock those paths and all their descendants are removed. With
        ''' the lock released, ObjectPathRemoved is raised for each recorded path and the mount
        ''' relay is detached. Every event uses the cluster-hide flag of objectToRemove. A null
        ''' object fails when its paths are read inside the Try; the error is logged and nothing is
        ''' removed.
        ''' </summary>
        Protected Sub RemoveObjectFromCache(objectToRemove As ISapObject, originatingData As Object)
            Dim isClusterHide As Boolean = False
            Dim iClusterRemove As Clustering.IClusterHide

            Dim rootList As New List(Of KeyValuePair(Of String, KeyValuePair(Of ISapObject, Boolean)))
            If objectToRemove IsNot Nothing Then
                iClusterRemove = TryCast(objectToRemove, Clustering.IClusterHide)
                If iClusterRemove IsNot Nothing Then
                    isClusterHide = True
                End If
            End If

            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    Dim objectPathList As New List(Of String)
                    For Each returnPath In GetObjectsPathList(objectToRemove)
                        objectPathList.Add(returnPath)
                    Next
                    For Each removalPath In objectPathList
                        Dim removalObject As ISapObject = Nothing
                        Dim removalLookup As LookupPoint = Nothing
                        Dim isMountPoint As Boolean = False
                        ' Read before removal, because RemovePathFromCache discards the lookup
                        ' point that holds the object and its mount point.
                        If Me.m_PathToObjectDictionary.TryGetValue(removalPath, removalLookup) AndAlso removalLookup IsNot Nothing Then
                            removalObject = removalLookup.LookupObject

                            If Not removalLookup.MountPointPath = String.Empty Then
                                isMountPoint = True
                            End If
                        End If

                        RemovePathFromCache(removalPath, True)
                        If removalObject IsNot Nothing Then
                            rootList.Add(New KeyValuePair(Of String, KeyValuePair(Of ISapObject, Boolean))(removalPath, New KeyValuePair(Of ISapObject, Boolean)(removalObject, isMountPoint)))
                        End If
                    Next
                Catch ex As Exception
                    sm_Logger.Log(LogLevel.Error, "RemoveObjectFromCache Failure: " & ex.Message)
                End Try
                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' Only the object's own paths are in this list; descendants removed with them raise no
            ' events here.
            For Each removalItem In rootList
                OnObjectPathRemoved(New ObjectPathAddedOrRemovedEventArgs(removalItem.Key, isClusterHide, removalItem.Value.Key, originatingData, removalItem.Value.Value))
                If removalItem.Value.Key IsNot Nothing Then
                    RemoveHandler removalItem.Value.Key.NeedSapObjectForMounting, AddressOf MountRequestedBy_NeedSapObjectForMounting
                End If

            Next

        End Sub

        ''' <summary>
        ''' The caller must hold the write lock. Removes one entry; if it was the object's primary
        ''' path, its property-change and id-change handlers are detached, while a mounted-at path
        ''' leaves them alone. The path is also dropped from the object's MountedAtPaths. With
        ''' removeDescendents, every key starting with the path plus the object separator is removed
        ''' non-recursively, since one prefix scan covers every depth: removing A#0 removes A#0.B#1
        ''' and A#0.B#1.C#2 but not A#01.
        ''' </summary>
        Private Sub RemovePathFromCache(path As String, removeDescendents As Boolean)
            'Assumes pre-thread locking

            Dim appendString As String = String.Empty
            Dim foundPoint As LookupPoint
            Dim addSapIDChangedBack As IRaiseSapIdChange

            ' A path not in the index is ignored entirely, its descendants included.
            If Me.m_PathToObjectDictionary.ContainsKey(path) Then
                'attempt to remove the child objects

                foundPoint = Nothing
                If Me.m_PathToObjectDictionary.TryRemove(path, foundPoint) AndAlso foundPoint IsNot Nothing Then

                    ' if this path is the lookuppoint's primarypath, delist the object and its descendados from the item
                    If String.Equals(foundPoint.LookupObject.PrimaryObjectPath, path) Then
                        RemoveHandler foundPoint.LookupObject.SapObjectPropertyChanged, AddressOf _SapObjectPropertyChanged
                        addSapIDChangedBack = TryCast(foundPoint.LookupObject, IRaiseSapIdChange)
                        If addSapIDChangedBack IsNot Nothing Then
                            RemoveHandler addSapIDChangedBack.SapIdChanged, AddressOf SapObject_SapIdChanged
                        End If
                    End If

                    If foundPoint.LookupObject.MountedAtPaths.ContainsKey(path) Then
                        'In this case, this is always a child, but only reason about this path
                        foundPoint.LookupObject.MountedAtPaths.TryRemove(path, appendString)
                    End If
                End If

                foundPoint = Nothing
                ' Collecting the matching keys first means the removals below work on a fixed list
                ' instead of the live key view.
                If removeDescendents Then
                    Dim KeyList As New List(Of String)
                    For Each testKey In Me.m_PathToObjectDictionary.Keys
                        If testKey.StartsWith(path & SapMessage.GetObjectSeparator, StringComparison.OrdinalIgnoreCase) Then
                            KeyList.Add(testKey)
                        End If
                    Next
                    For Each testPath In KeyList
                        RemovePathFromCache(testPath, False)
                    Next

                End If

            End If

        End Sub
        ''' <summary>
        ''' Routes property-change events of indexed objects into ProcessChangedProperty.
        ''' </summary>
        Private Sub _SapObjectPropertyChanged(sender As Object, e As SapObjectPropertyChangedEventArgs)
            ProcessChangedProperty(e)

        End Sub
        ''' <summary>
        ''' Walks upward from the parent of objectPath to the top, raising each ancestor's
        ''' SubVersion to version when version is later; SubVersion is never lowered. The walk
        ''' continues past ancestors that cannot be found, and FindObject is asked to include
        ''' cluster objects. For path A.B.C with version 10:05, B and then A are checked: one at
        ''' 10:00 becomes 10:05, while one at 10:10 stays.
        ''' </summary>
        Private Sub UpdateParentalSubversion(objectPath As String, version As DateTimeOffset)
            Dim parentObjectPath As String = SapMessage.GetParentObjectPath(objectPath)
            If Not String.Equals(parentObjectPath, String.Empty) Then
                Dim parentObject As ISapObject = Me.FindObject(parentObjectPath, False, True)
                If parentObject IsNot Nothing AndAlso version.CompareTo(parentObject.SubVersion) > 0 Then
                    parentObject.SubVersion = version

                End If
                UpdateParentalSubversion(parentObjectPath, version)
            End If
        End Sub
        ''' <summary>
        ''' Accepts the boxed value read back from a property. Nothing converts to the default
        ''' DateTimeOffset, which raises no SubVersion; any value that is not a DateTimeOffset fails
        ''' the conversion and is only logged.
        ''' </summary>
        Private Sub UpdateParentalSubversion(objectPath As String, version As Object)
            Try
                Dim typedversion As DateTimeOffset = CType(version, DateTimeOffset)
                UpdateParentalSubversion(objectPath, typedversion)
            Catch ex As Exception
                sm_Logger.Log(LogLevel.Error, "Failed to convert version to DateTimeOffset")
            End Try
        End Sub
        ''' <summary>
        ''' Turns one property change into one Indi per cached path of the object. Each Indi is
        ''' flagged when the object hides cluster data, marked mounted when the path is a mount
        ''' entry, and given the cluster item when one applies. All of them are then raised through
        ''' DirectSapPropertyChanged. Before that, a LastUpdate or RemovedDateTime change on hidden
        ''' cluster data pushes the new value up as ancestors' SubVersion.
        ''' </summary>
        Private Sub ProcessChangedProperty(e As SapObjectPropertyChangedEventArgs)
            Dim changingObj As ISapObject = e.ChangedObject
            Dim directSapChangeList As New List(Of SapPropertyChangedEventArgs)
            If changingObj IsNot Nothing Then
                Dim isClusterHide As Boolean = False
                Dim sClusterHide As Clustering.IClusterHide = TryCast(changingObj, Clustering.IClusterHide)
                Dim sClusterItem As Clustering.IClusterItem = TryCast(changingObj, Clustering.IClusterItem)
                If sClusterHide IsNot Nothing Then
                    isClusterHide = True
                    Dim sClusterData As Clustering.IClusterData = TryCast(sClusterHide, Clustering.IClusterData)
                    If sClusterData IsNot Nothing Then
                        If e.ChangedPropertyName = Clustering.ClusterItemData.sm_LastUpdate_PropertyName OrElse e.ChangedPropertyName = Clustering.ClusterItemRemoval.sm_RemovedDateTime_PropertyName Then

                            ' Same parent-path choice as in GenerateAddedPaths: a removal record
                            ' starts from its own path, other data from its parent.
                            Dim clusterRemove As Clustering.ClusterItemRemoval = TryCast(sClusterData, Clustering.ClusterItemRemoval)
                            Dim parentPath As String
                            If clusterRemove IsNot Nothing Then
                                parentPath = sClusterData.PrimaryObjectPath

                            Else
                                parentPath = SapMessage.GetParentObjectPath(sClusterData.PrimaryObjectPath)
                            End If
                            If Not String.Equals(parentPath, String.Empty) Then
                                Dim value As Object = changingObj.GetPropertyValueByName(e.ChangedPropertyName)

                                UpdateParentalSubversion(parentPath, value)
                            End If


                        End If
                    End If
                End If
                Dim objectPathList As List(Of String) = GetObjectsPathList(changingObj)
                If objectPathList.Count > 0 Then
                    Dim inputValue As Object = Nothing
                    inputValue = changingObj.GetPropertyValueByName(e.ChangedPropertyName)

                    ' A property that reads back as Nothing produces no messages.
                    If inputValue IsNot Nothing Then
                        Dim formattedPropertyString As String = GetFormattedToString(inputValue)
                        Try
                            For Each objectPath In objectPathList
                                Dim mountedStatus As IsPathMountedOptions = IsPathMountedOptions.NotMounted
                                ' Paths that left the index since the path list was read are
                                ' skipped.
                                mountedStatus = CheckIfPathMounted(objectPath)
                                If Not mountedStatus = IsPathMountedOptions.PathNotInCache Then
                                    ' A locally made change (no originating message) on an
                                    ' unmounted, synchronized cluster item stamps the item's
                                    ' LastUpdate. The constructed message carries no LastUpdate
                                    ' system item, so CheckAndUpdateClusterLastUpdate uses its
                                    ' metadata rule and stamps the current time only when the
                                    ' property is marked to set LastUpdate.
                                    If sClusterItem IsNot Nothing AndAlso mountedStatus = IsPathMountedOptions.NotMounted AndAlso e.OriginatingMessage Is Nothing AndAlso sClusterItem.ClusterData.SynchronizeType <> Clustering.SynchronizationTypes.NoSynchronize Then
                                        ' The problem here is that the lastupdate var is not yet updated for the clusteritem, so the updated message does not contain the last update time.
                                        Dim constructedMessage As New SapMessage(SapMessage.Operations.Set, objectPath, Nothing, Nothing)
                                        constructedMessage.PropertyList.Add(New SapMessageProperty(e.ChangedPropertyName, formattedPropertyString).ToString)
                                        Dim lastUpdateChanged As Boolean = CheckAndUpdateClusterLastUpdate(sClusterItem, constructedMessage, e.ChangedPropertyName)

                                    End If
                                    Dim returnMessage As New SapMessage(SapMessage.Operations.Indi, objectPath, Nothing, Nothing)

                                    If isClusterHide Then
                                        returnMessage.SystemItem_ShowCluster = True

                                    End If
                                    Dim returnProperty As New SapMessageProperty(e.ChangedPropertyName, GetFormattedToString(inputValue))
                                    returnMessage.PropertyList.Add(returnProperty.ToString)


                                    ' A quiet origin stays quiet in the notification.
                                    If e.OriginatingMessage IsNot Nothing AndAlso e.OriginatingMessage.SystemItem_ClusterQuiet Then
                                        returnMessage.SystemItem_ClusterQuiet = True
                                    End If

                                    ' For items synchronized by existence only, a property not
                                    ' marked to set LastUpdate is reported as a plain change
                                    ' without the cluster item. Because sClusterItem is cleared,
                                    ' the same applies to the remaining paths of this change.
                                    If sClusterItem IsNot Nothing AndAlso sClusterItem.ClusterData.SynchronizeType = Clustering.SynchronizationTypes.ExistenceOnly Then
                                        Dim testMetaData As SapPropertyMetaData = SapObject.GetPropertyMetaData(sClusterItem.GetType, e.ChangedPropertyName)
                                        If testMetaData Is Nothing OrElse Not testMetaData.ClusterSetsLastUpdate Then
                                            sClusterItem = Nothing
                                        End If
                                    End If
                                    If sClusterItem IsNot Nothing Then
                                        If mountedStatus = IsPathMountedOptions.IsMounted Then
                                            directSapChangeList.Add(New SapPropertyChangedEventArgs(returnMessage, e.ChangedPropertyName, True, sClusterItem))
                                        Else
                                            directSapChangeList.Add(New SapPropertyChangedEventArgs(returnMessage, e.ChangedPropertyName, False, sClusterItem))
                                        End If

                                    Else

                                        If mountedStatus = IsPathMountedOptions.IsMounted Then
                                            directSapChangeList.Add(New SapPropertyChangedEventArgs(returnMessage, e.ChangedPropertyName, True))
                                        Else
                                            directSapChangeList.Add(New SapPropertyChangedEventArgs(returnMessage, e.ChangedPropertyName, False))
                                        End If

                                    End If
                                End If
                            Next
                        Catch ex As Exception
                            sm_Logger.Log(LogLevel.Error, "ProcessChangedProperty Failed:" & ex.Message & ":" & ex.StackTrace)

                        End Try
                    End If
                End If
            End If
            ' Raised after the loop; if an exception cut the loop short, the messages built before
            ' it are still raised.
            For Each changedProp In directSapChangeList
                OnDirectSapPropertyChanged(changedProp)
            Next

        End Sub
        ''' <summary>
        ''' True when the message path starts, ignoring case, with the name of a member redirector
        ''' list followed by the id separator and 0.
        ''' </summary>
        Private Function IsRedirectObjectList(message As SapMessage) As Boolean
            Dim returnValue As Boolean = False
            For Each memberObject As ISapObject In Me
                Dim redirectorList As ISapRedirectorList = TryCast(memberObject, ISapRedirectorList)
                If redirectorList IsNot Nothing Then
                    Dim testName As String
                    testName = memberObject.GetSapObjectName & LwcpMessageBase.GetIdSeparator() & "0"
                    If message.ObjectPath.StartsWith(testName, StringComparison.OrdinalIgnoreCase) Then
                        returnValue = True
                        Exit For
                    End If
                End If

            Next
            Return returnValue

        End Function
        ''' <summary>
        ''' Finds the collection under parentObject that can hold new objects of the type named by
        ''' typeName, setting foundType to the match. The id part is stripped first, so Dev#3 is
        ''' matched as Dev. Sub-object lists marked in their metadata come first, an init type
        ''' matching by name or SapObject alias, ignoring case. If none matches and parentObject is
        ''' a list, its SapSubObjectList attribute's init types are tried. With no match the result
        ''' is Nothing and foundType is unchanged.
        ''' </summary>
        Private Function GetListForType(parentObject As ISapObject, typeName As String, ByRef foundType As System.Type) As IEnumerable
            Dim testTypeName As String

            Dim enumerableStringRawToEval As String = typeName
            Dim ndx As Integer
            ndx = enumerableStringRawToEval.IndexOf(LwcpMessageBase.GetIdSeparator)
            If ndx > -1 Then
                enumerableStringRawToEval = enumerableStringRawToEval.Substring(0, ndx)
            End If

            Dim returnEnumerable As IEnumerable = Nothing
            For Each foundList In parentObject.GetSapSubObjectLists
                Dim meta As SapPropertyMetaData = SapObject.GetPropertyMetaData(parentObject.GetType, foundList.Key)

                If meta IsNot Nothing AndAlso meta.IsSubObjectList Then
                    For Each foundType1 In meta.InitTypes

                        testTypeName = foundType1.Name
                        If String.Equals(testTypeName, enumerableStringRawToEval, StringComparison.OrdinalIgnoreCase) Then
                            returnEnumerable = foundList.Value
                            foundType = foundType1
                            Exit For
                        End If
                        Dim attribs As Object() 'custom attributes() of the type
                        attribs = foundType1.GetCustomAttributes(GetType(SapObjectAttribute), False) 'type's custom attributes
                        If attribs.Count > 0 Then
                            Dim sapAttr As SapObjectAttribute = DirectCast(attribs.First(), SapObjectAttribute)
                            If sapAttr IsNot Nothing AndAlso String.Equals(sapAttr.Alias, enumerableStringRawToEval, StringComparison.OrdinalIgnoreCase) Then
                                returnEnumerable = foundList.Value
                                foundType = foundType1
                                Exit For
                            End If
                        End If
                    Next

                End If
                If returnEnumerable IsNot Nothing Then
                    Exit For
                End If

            Next
            ' Check parentobject is sapObjectList too.
            If returnEnumerable Is Nothing Then
                Dim parentObjectList As ISapObjectList = TryCast(parentObject, ISapObjectList)
                If parentObjectList IsNot Nothing Then
                    Dim attribs As Object() 'custom attributes() of the type
                    attribs = parentObjectList.GetType.GetCustomAttributes(GetType(SapSubObjectListAttribute), False) 'type's custom attributes
                    If attribs.Count > 0 Then
                        Dim sapAttr As SapSubObjectListAttribute = DirectCast(attribs.First(), SapSubObjectListAttribute)
                        If sapAttr IsNot Nothing Then
                            For Each foundType1 In sapAttr.SubObjectInitableTypes
                                testTypeName = foundType1.Name
                                If String.Equals(testTypeName, enumerableStringRawToEval, StringComparison.OrdinalIgnoreCase) Then
                                    returnEnumerable = parentObjectList
                                    foundType = foundType1
                                    Exit For
                                End If
                                attribs = foundType1.GetCustomAttributes(GetType(SapObjectAttribute), False) 'type's custom attributes
                                If attribs.Count > 0 Then
                                    Dim sapAttr2 As SapObjectAttribute = DirectCast(attribs.First(), SapObjectAttribute)
                                    If sapAttr2 IsNot Nothing AndAlso String.Equals(sapAttr2.Alias, enumerableStringRawToEval, StringComparison.OrdinalIgnoreCase) Then
                                        returnEnumerable = parentObjectList
                                        foundType = foundType1
                                        Exit For
                                    End If
                                End If
                                If returnEnumerable IsNot Nothing Then
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

            End If
            Return returnEnumerable
        End Function

        ''' <summary>
        ''' Serializes all messages into one JSON array with Newtonsoft.Json and wraps it as the
        ''' JSonData property of a single Indi at JSON_ROOT flagged as JSON. An empty input gives
        ''' Nothing.
        ''' </summary>
        Private Function ConvertResponseToJson(messageList As IList(Of SapMessage)) As SapMessage
            Dim returnMessage As SapMessage = Nothing
            Dim outputString As String = String.Empty
            Dim sapJsonList As New List(Of SapMessageJsonSerializable)
            For Each messageItem In messageList
                sapJsonList.Add(SapMessageJsonSerializable.FromSapMessage(messageItem))
            Next
            If sapJsonList.Count > 0 Then
                outputString = Newtonsoft.Json.JsonConvert.SerializeObject(sapJsonList)
            End If
            If outputString <> String.Empty Then
                Dim reqMessage As New SapMessage(SapMessage.Operations.Indi, JSON_ROOT, Nothing, Nothing)
                reqMessage.PropertyList.Add(New SapMessageProperty("JSonData", outputString).ToString(True))
                reqMessage.SystemItem_Json = True
                returnMessage = reqMessage
            End If
            Return returnMessage
        End Function

        Public Function Serialize() As String Implements ISerializeToObjectModel.Serialize
            Return String.Empty

        End Function
        ''' <summary>
        ''' Unless the message is quiet, announces a LastUpdate change as an Indi carrying the new
        ''' value and the cluster-changes flag. When the set targeted cluster item data the notice
        ''' is addressed to the parent path, otherwise to the message path. The cluster item indexed
        ''' at that path, if any, is attached so subscription handlers can match it.
        ''' </summary>
        Private Sub ProcessLastUpdatedSingle(message As SapMessage, lastUpdateValue As Object, pathIsClusterItemData As Boolean)
            If Not message.SystemItem_ClusterQuiet Then
                Dim foundClusterItem As Clustering.IClusterItem = Nothing
                Dim objLku As LookupPoint = Nothing

                Dim pathToInspect As String

                If pathIsClusterItemData Then
                    pathToInspect = GetParentPath(message)
                Else
                    pathToInspect = message.ObjectPath
                End If
                Dim updateMessage As New SapMessage(SapMessage.Operations.Indi, pathToInspect, Nothing, Nothing)
                updateMessage.SystemItem_LastUpdate = GetFormattedToString(lastUpdateValue)
                updateMessage.SystemItem_ClusterChanges = True

                If Me.m_PathToObjectDictionary.TryGetValue(pathToInspect, objLku) AndAlso objLku IsNot Nothing Then
                    foundClusterItem = TryCast(objLku.LookupObject, Clustering.IClusterItem)
                End If

                OnProcessClusterMessageAgainstSubscriptions(New SapRaiseMessageEventArgs(updateMessage, foundClusterItem))

            End If
        End Sub

        ''' <summary>
        ''' Drops the last element and joins the rest with a literal '.'; a path with one element or
        ''' none gives an empty string. For A#0.B#1.C#2 the result is A#0.B#1.
        ''' </summary>
        Private Shared Function GetParentPath(message As SapMessage) As String
            Dim returnString As String = String.Empty
            Dim enu As List(Of String) = message.GetEnumeratedObjectPath(False).ToList
            If enu.Count > 1 Then
                enu.RemoveRange(enu.Count - 1, 1)

                returnString = String.Join(".", enu)
            End If
            Return returnString
        End Function

        ''' <summary>
        ''' A LastUpdate carried by the message wins: when it parses it becomes the item's
        ''' LastUpdate and the result is True, and when it does not parse nothing changes. Without
        ''' one, the current time is stamped only if the property's metadata marks it as setting
        ''' LastUpdate and the item is synchronized at all. The return value tells whether
        ''' LastUpdate changed.
        ''' </summary>
        Private Function CheckAndUpdateClusterLastUpdate(clusterItem As Clustering.IClusterItem, message As SapMessage, propertyName As String) As Boolean
            Dim returnValue As Boolean = False
            Dim lastUpdateMetaData As SapPropertyMetaData
            Dim parsedValue As DateTimeOffset
            If Not String.Equals(message.SystemItem_LastUpdate, String.Empty) Then
                If SapMessage.TryParseDateTime(message.SystemItem_LastUpdate, True, False, parsedValue) Then
                    clusterItem.ClusterData.LastUpdate = parsedValue
                    returnValue = True
                End If
            Else
                lastUpdateMetaData = SapObject.GetPropertyMetaData(clusterItem.GetType, propertyName)
                If lastUpdateMetaData IsNot Nothing AndAlso lastUpdateMetaData.ClusterSetsLastUpdate AndAlso Not clusterItem.ClusterData.SynchronizeType = Clustering.SynchronizationTypes.NoSynchronize Then
                    parsedValue = DateTimeOffset.Now
                    clusterItem.ClusterData.LastUpdate = parsedValue
                    returnValue = True
                End If

            End If
            Return returnValue
        End Function
        ''' <summary>
        ''' Used when a set targets a path that is not indexed. The parent must be indexed; its
        ''' sub-objects, mounts included per the message flag, and then its list members are
        ''' searched for the first whose name equals the last path element, compared
        ''' case-sensitively. Anything else is logged and gives Nothing.
        ''' </summary>
        Private Function FindUncachedObjectFromPath(message As SapMessage) As ISapObject
            Dim retVal As ISapObject = Nothing
            Dim parentPath As String = GetParentPath(message)
            Dim testObj As LookupPoint = Nothing
            Dim objectPathArray As List(Of String) = message.GetEnumeratedObjectPath(True).ToList

            If Not parentPath = String.Empty Then
                Dim lastItem As String = objectPathArray.Last
                If Me.m_PathToObjectDictionary.TryGetValue(parentPath, testObj) AndAlso testObj IsNot Nothing Then
                    retVal = Nothing
                    For Each subObj In testObj.LookupObject.GetSapSubObjects(True, message.SystemItem_IncludeMounts)
                        If subObj.GetSapObjectName = lastItem Then
                            retVal = subObj
                            Exit For
                        End If
                    Next
                    If retVal Is Nothing Then
                        Dim testList As ISapObjectList = TryCast(testObj.LookupObject, ISapObjectList)
                        If testList IsNot Nothing Then
                            For Each subsapItem As ISapObject In testList
                                If subsapItem.GetSapObjectName = lastItem Then
                                    retVal = subsapItem
                                    Exit For
                                End If
                            Next

                        End If
                    End If
                Else
                    sm_Logger.Log(LogLevel.Info, "SetObjectValue:Branch not foundC:" & message.ToMessageString)

                End If
            Else
                sm_Logger.Log(LogLevel.Info, "SetObjectValue:Branch not foundB:" & message.ToMessageString)
            End If
            Return retVal
        End Function

        Private Function CheckMounts(message As SapMessage, foundLookup As LookupPoint) As Boolean
            'message is the requested message
            'foundLookup is the objectLookup object with info about the objectpath
            'It will always return an object that is not a mount point. If it is a mountpoint, it will only return it if indicated.
            Dim returnbool As Boolean = False


            If foundLookup.MountPointPath = String.Empty Then ' it is not a mount point
                returnbool = True
            ElseIf message.SystemItem_IncludeMounts Then
                returnbool = True
            End If

            Return returnbool
        End Function
        ''' <summary>
        ''' Resolves a message path to the objects it selects, keyed by path. The root path selects
        ''' the root's members. A path ending in the separator, or any path with MaxDepth -1 or
        ''' above 0, selects the indexed object's children; other paths select the object itself.
        ''' Mount entries need the include-mounts flag, cluster-hiding objects show-cluster. Under a
        ''' LastUpdate filter, objects whose own version passes are returned, while those passing
        ''' only on SubVersion just seed deeper levels. MaxDepth then recurses into each selected
        ''' path.
        ''' </summary>
        Private Function GetSelectedObjects(message As SapMessage) As Dictionary(Of String, ISapObject)
            ' Return all relevant message objects according to both the Objectpath specified and the sysopts given.
            ' If the target object is NOT a mount point, return it.
            ' If the targetobject is a mount point, only return it if the $imp option is set.
            Dim returnDictionary As New Dictionary(Of String, ISapObject)
            Dim moreReturnObjects As Dictionary(Of String, ISapObject)
            Dim maxdepth As Integer
            Dim newMessage As SapMessage
            Dim returnObjectsOnly As New Dictionary(Of String, ISapObject)
            Dim foundLookupPoint As LookupPoint = Nothing
            Dim moreReturnObjectsOnly As New Dictionary(Of String, ISapObject)
            ' For the root path, each member except one whose name with id equals the separator is
            ' a candidate, keyed by its name with id.
            If message.ObjectPath = SapMessage.GetObjectSeparator() OrElse message.ObjectPath = "_" Then
                ' IF THE INCLUDE LIST IS USED THIS WILL ALSO NEED TO BE ALTERED
                For Each SapItem As IManager In Me
                    If Not String.Equals(SapItem.GetSapObjectNameWithId, SapMessage.GetObjectSeparator) Then
                        If message.SystemItem_LastUpdate <> String.Empty Then
                            ' SPECIAL CATCH HERE.  IF THE USER IS PULLING ALL THE CHANGES... ONLY RETURN THE REDIRECTORS, DON'T RECURSE AGAINST THEM.

                            Dim directRedirector As ISapRedirector = TryCast(SapItem, ISapRedirector)
                            Dim listRedirector As ISapRedirectorList = TryCast(SapItem, ISapRedirectorList)

                            ' Redirectors are returned whatever their version. With show-cluster,
                            ' a redirector list that is also a cluster service manager contributes
                            ' its removal records that pass the filter, keyed by manager,
                            ' removed-items list and record names.
                            If directRedirector IsNot Nothing OrElse listRedirector IsNot Nothing Then
                                returnDictionary.Add(SapItem.GetSapObjectNameWithId, CType(SapItem, ISapObject))
                                If message.SystemItem_ShowCluster AndAlso listRedirector IsNot Nothing Then
                                    Dim clusterManager As Clustering.IClusterServiceManager = TryCast(listRedirector, Clustering.IClusterServiceManager)
                                    If clusterManager IsNot Nothing Then
                                        For Each removedItem As Clustering.ClusterItemRemoval In clusterManager.RemovedItems.RemovedItems
                                            If CheckIfIncludeSinceMessageSpecifiesVersion(message, removedItem.LastUpdate) Then
                                                returnDictionary.Add(clusterManager.GetSapObjectNameWithId & SapMessage.GetObjectSeparator &
                                            clusterManager.RemovedItems.GetSapObjectNameWithId & SapMessage.GetObjectSeparator & removedItem.GetSapObjectNameWithId, CType(removedItem, ISapObject))
                                            End If
                                        Next
                                    End If
                                End If
                            Else

                                ' An object whose own LastUpdate passes is returned; one that
                                ' fails but whose SubVersion passes is kept aside, so depth
                                ' recursion looks inside it without returning it.
                                If CheckIfIncludeSinceMessageSpecifiesVersion(message, CType(SapItem, ISapObject), False) Then
                                    returnDictionary.Add(SapItem.GetSapObjectNameWithId, CType(SapItem, ISapObject))
                                ElseIf CheckIfIncludeSinceMessageSpecifiesVersion(message, CType(SapItem, ISapObject), True) Then
                                    returnObjectsOnly.Add(SapItem.GetSapObjectNameWithId, CType(SapItem, ISapObject))
                                End If
                            End If

                        Else
                            returnDictionary.Add(SapItem.GetSapObjectNameWithId, CType(SapItem, ISapObject))

                        End If

                    End If
                Next


            Else


                Dim recursiveObject As Boolean
                Dim returnPathText As String
                ' A trailing separator asks for children: A#0. looks up A#0 and returns its
                ' children with keys such as A#0.B#1.
                recursiveObject = message.ObjectPath.EndsWith(SapMessage.GetObjectSeparator())
                If recursiveObject Then
                    returnPathText = message.ObjectPath.Substring(0, message.ObjectPath.Length - 1)
                Else
                    returnPathText = message.ObjectPath
                End If
                If Me.m_PathToObjectDictionary.TryGetValue(returnPathText, foundLookupPoint) AndAlso foundLookupPoint IsNot Nothing Then


                    ' CheckMounts hides a mount entry unless the include-mounts flag is set.
                    If CheckMounts(message, foundLookupPoint) Then
                        If recursiveObject OrElse message.SystemItem_MaxDepth = -1 OrElse message.SystemItem_MaxDepth > 0 Then
                            Dim subsapList As List(Of ISapObject) = foundLookupPoint.LookupObject.GetSapSubObjects(True, message.SystemItem_IncludeMounts)
                            ' For a list, its members are added to its sub-objects so both kinds
                            ' of child are returned.
                            Dim subsapEnumerable As ISapObjectList = TryCast(foundLookupPoint.LookupObject, ISapObjectList)

                            If subsapEnumerable IsNot Nothing Then
                                For Each subSapItem In subsapEnumerable
                                    Dim sapSubSapItem As ISapObject = TryCast(subSapItem, ISapObject)

                                    If sapSubSapItem IsNot Nothing Then
                                        subsapList.Add(sapSubSapItem)
                                    End If
                                Next
                            End If

                            For Each subsapItem In subsapList
                                Dim cluserRedirector As Clustering.IClusterHide = TryCast(subsapItem, Clustering.IClusterHide)

                                If cluserRedirector Is Nothing OrElse message.SystemItem_ShowCluster Then
                                    Dim testString As String
                                    ' Child keys are built from the indexed path text, not the
                                    ' message text, so they keep the index's spelling.
                                    testString = String.Format("{0}{1}{2}", foundLookupPoint.ObjectPathText, SapMessage.GetObjectSeparator, subsapItem.GetSapObjectNameWithId)
                                    If Not returnDictionary.ContainsKey(testString) AndAlso Not returnObjectsOnly.ContainsKey(testString) Then


                                        If message.SystemItem_LastUpdate <> String.Empty Then
                                            If CheckIfIncludeSinceMessageSpecifiesVersion(message, subsapItem, False) Then
                                                returnDictionary.Add(testString, subsapItem)
                                            ElseIf CheckIfIncludeSinceMessageSpecifiesVersion(message, subsapItem, True) Then
                                                returnObjectsOnly.Add(testString, subsapItem)
                                            End If

                                        Else
                                            returnDictionary.Add(testString, subsapItem)
                                        End If

                                    End If
                                End If

                            Next
                        ElseIf Not returnDictionary.ContainsKey(message.ObjectPath) Then  'if this object is already in the return dictionary,

                            ' A cluster-hiding object is returned only with show-cluster, and its
                            ' key is the message path as given.
                            Dim cluserRedirector As Clustering.IClusterHide = TryCast(foundLookupPoint.LookupObject, Clustering.IClusterHide)

                            If cluserRedirector Is Nothing OrElse message.SystemItem_ShowCluster Then 'only return the item if there's no cluster redirector or we explicitly want the cluster
                                returnDictionary.Add(message.ObjectPath, foundLookupPoint.LookupObject)
                            End If
                        End If
                    End If
                Else
                    sm_Logger.Log(LogLevel.Debug, "SapServerRoot_GetSelectedObjects Message path not found:" & returnPathText)
                End If

            End If
            ' it is possible that a user will specify an object path that matches an existing ObjectId direct or recursively and a number that mathces a mount point.  GetObject would still return the value, a recursive read would not return the number in the subSapItems unless
            ' it was empty.  Not sure if we'd want to handle that semantic.


            If message.SystemItem_MaxDepth > 0 OrElse message.SystemItem_MaxDepth = -1 Then
                ' Depth recursion: MaxDepth n above 0 recurses with n - 1, and -1 recurses without
                ' limit. For A#0. with MaxDepth 2, the children come back here and each is queried
                ' with MaxDepth 1, which returns its children. Those are queried with MaxDepth 0,
                ' which returns just themselves, so two levels are selected.
                If message.SystemItem_MaxDepth > 0 Then
                    maxdepth = message.SystemItem_MaxDepth - 1
                ElseIf message.SystemItem_MaxDepth = -1 Then
                    maxdepth = message.SystemItem_MaxDepth
                End If
                moreReturnObjects = New Dictionary(Of String, ISapObject)
                ' The first pass recurses from returned objects, the second from objects kept only
                ' for their SubVersion.
                For countx As Integer = 1 To 2
                    If countx = 1 Then
                        moreReturnObjectsOnly = returnDictionary
                    ElseIf countx = 2 Then
                        moreReturnObjectsOnly = returnObjectsOnly
                    End If
                    For Each foundObjectItems In moreReturnObjectsOnly
                        ' The message's own path is not queried again, which would repeat this
                        ' call.
                        If Not String.Equals(foundObjectItems.Key, message.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                            newMessage = message.ShallowCopy
                            newMessage.ObjectPath = foundObjectItems.Key
                            newMessage.SystemItem_MaxDepth = maxdepth

                            ' Paths that contain .devices#0. in any case are not descended; a path
                            ' that starts with Devices#0. is still descended, since the match
                            ' needs a separator before it.
                            If Not newMessage.ObjectPath.ToLowerInvariant.Contains(".devices#0.") Then
                                For Each returnedLine In GetSelectedObjects(newMessage)
                                    moreReturnObjects.Add(returnedLine.Key, returnedLine.Value)
                                Next
                            End If

                        End If
                    Next

                Next
                ' The first entry for a key wins; deeper results do not overwrite entries already
                ' selected.
                For Each subItem In moreReturnObjects
                    If Not returnDictionary.ContainsKey(subItem.Key) Then
                        returnDictionary.Add(subItem.Key, subItem.Value)
                    End If
                Next
            End If

            Return returnDictionary

        End Function
        ''' <summary>
        ''' A date that cannot be parsed fails the filter.
        ''' </summary>
        Private Shared Function CheckIfIncludeSinceMessageSpecifiesVersion(message As SapMessage, compareDate As String) As Boolean
            Dim parsedValue As DateTimeOffset
            Dim returnBool As Boolean = False
            If SapMessage.TryParseDateTime(compareDate, True, False, parsedValue) Then
                returnBool = CheckIfIncludeSinceMessageSpecifiesVersion(message, parsedValue)

            End If
            Return returnBool
        End Function

        ''' <summary>
        ''' Compares compareDate with the message's LastUpdate using the operator of its LastUpdate
        ''' system item: '&gt;' keeps later dates, '&lt;' earlier ones, '=' equal ones. With '&gt;'
        ''' and 10:00 in the message, an object at 10:05 passes and one at 10:00 does not. A missing
        ''' item, an unparsable message date or any other operator fails.
        ''' </summary>
        Private Shared Function CheckIfIncludeSinceMessageSpecifiesVersion(message As SapMessage, compareDate As DateTimeOffset) As Boolean
            Dim parsedValue As DateTimeOffset
            Dim returnBool As Boolean = False
            Dim systemItemTest As ILwcpMessageSystemItem = message.GetSystemItemByName(SapMessageSystemItem.Types.LastUpdate)
            If SapMessage.TryParseDateTime(message.SystemItem_LastUpdate, True, False, parsedValue) AndAlso systemItemTest IsNot Nothing Then
                If systemItemTest._Operator = ">" Then
                    If compareDate.CompareTo(parsedValue) > 0 Then
                        returnBool = True
                    End If
                ElseIf systemItemTest._Operator = "<" Then
                    If compareDate.CompareTo(parsedValue) < 0 Then
                        returnBool = True
                    End If
                ElseIf systemItemTest._Operator = "=" Then
                    If compareDate.CompareTo(parsedValue) = 0 Then
                        returnBool = True
                    End If
                End If
            End If
            Return returnBool
        End Function
        ''' <summary>
        ''' Picks the date to compare: the SubVersion when checkAgainstSubversion is set, otherwise
        ''' a cluster item's LastUpdate or a removal record's LastUpdate. An object that is neither
        ''' has no date and fails, as does a message without a LastUpdate system item.
        ''' </summary>
        Private Shared Function CheckIfIncludeSinceMessageSpecifiesVersion(message As SapMessage, checkObject As ISapObject, checkAgainstSubversion As Boolean) As Boolean
            Dim returnValue As Boolean = False
            Dim compareValue As DateTimeOffset
            Dim clusterItem As Clustering.ClusterItemRemoval = Nothing
            Dim clusterMessageItem As Clustering.IClusterItem = Nothing
            Dim systemItemTest As ILwcpMessageSystemItem = message.GetSystemItemByName(SapMessageSystemItem.Types.LastUpdate)

            If systemItemTest IsNot Nothing Then
                If checkAgainstSubversion Then
                    compareValue = checkObject.SubVersion
                Else
                    clusterMessageItem = TryCast(checkObject, Clustering.IClusterItem)
                    If clusterMessageItem IsNot Nothing Then
                        compareValue = clusterMessageItem.ClusterData.LastUpdate
                    Else
                        clusterItem = TryCast(checkObject, Clustering.ClusterItemRemoval)
                        If clusterItem IsNot Nothing Then
                            compareValue = clusterItem.LastUpdate
                        End If
                    End If
                End If
                If clusterMessageItem IsNot Nothing OrElse clusterItem IsNot Nothing OrElse checkAgainstSubversion Then
                    returnValue = CheckIfIncludeSinceMessageSpecifiesVersion(message, compareValue)
                End If

            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Builds an object's constructor text from the messages it generates for its parent path,
        ''' one per line joined with CR LF. A custom constructor takes precedence over init-message
        ''' generation, and an object offering neither gives Nothing. The parent path is objectPath
        ''' without its last element.
        ''' </summary>
        Private Shared Function GetConstructor(objectPath As String, item As ISapObject) As String
            Dim returnString As New List(Of String)
            Dim customConst As ICustomConstructor = TryCast(item, ICustomConstructor)
            Dim GenerateConstructor As IGenerateSap2InitMessages = TryCast(item, IGenerateSap2InitMessages)
            Dim constructorString As String = Nothing
            Dim objectPathList As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(objectPath)
            objectPathList.RemoveAt(objectPathList.Count - 1)
            Dim parentObjectPath As String = String.Join(SapMessage.GetObjectSeparator, objectPathList)
            If customConst IsNot Nothing Then

                For Each testSapMessage In customConst.GetCustomConstructorMessages(parentObjectPath, True)
                    returnString.Add(testSapMessage.ToMessageString(False))
                Next
                constructorString = String.Join(ControlChars.CrLf, returnString)
            ElseIf GenerateConstructor IsNot Nothing Then
                For Each testSapMessage In GenerateConstructor.GenerateSap2InitMessages(parentObjectPath, True)
                    returnString.Add(testSapMessage.ToMessageString(False))
                Next
                constructorString = String.Join(ControlChars.CrLf, returnString)
            End If
            Return constructorString
        End Function
        ''' <summary>
        ''' True when every requested property exists on the object and every requested non-empty
        ''' value equals the object's formatted value, ignoring case and the object value's
        ''' surrounding spaces. The constructor request is not a real property; asking for it sets
        ''' includeConstructor instead of failing. The first mismatch ends the check.
        ''' </summary>
        Private Shared Function CheckObjectForProperties(message As SapMessage, sObject As ISapObject, ByRef includeConstructor As Boolean) As Boolean
            Dim retVal As Boolean = True
            Dim ExistingProperties As List(Of String) = sObject.GetPropertyNames

            Dim currentValue As Object
            includeConstructor = False
            For Each requestSapMessageProperty In message.GetPropertyList.Values
                If Not ExistingProperties.Contains(requestSapMessageProperty.Name, StringComparer.OrdinalIgnoreCase) Then
                    If String.Equals(requestSapMessageProperty.Name, Clustering.ClusterItemBase.sm_Constructor_Request, StringComparison.OrdinalIgnoreCase) Then
                        includeConstructor = True
                    Else
                        retVal = False
                        Exit For
                    End If

                ElseIf Not String.Equals(requestSapMessageProperty.Value, String.Empty) Then
                    currentValue = sObject.GetPropertyValueByName(requestSapMessageProperty.Name)
                    If currentValue Is Nothing OrElse Not String.Equals(requestSapMessageProperty.Value, GetFormattedToString(currentValue).Trim(), StringComparison.OrdinalIgnoreCase) Then
                        retVal = False
                        Exit For
                    End If
                End If
            Next
            Return retVal
        End Function

        ''' <summary>
        ''' Returns every property of the object, minus those named in the request when
        ''' exclude-props is set. An Rfs gets an Sfr built from each property's metadata format
        ''' info, leaving out properties without it. Any other operation gets an Indi of current
        ''' values. A cluster-changes request also gets the object's LastUpdate.
        ''' </summary>
        Private Function GetReturnMessageWithAllProperties(message As SapMessage, objectPath As String, sObject As ISapObject, systemItems As List(Of ILwcpMessageSystemItem)) As SapMessage
            Dim returnList As New List(Of String)
            Dim dontInclude As Dictionary(Of String, SapMessageProperty)


            Dim returnMessage As SapMessage = Nothing
            If message.SystemItem_ExcludeProps Then
                dontInclude = message.GetPropertyList
            Else
                dontInclude = Nothing
            End If
            For Each sapItem In sObject.GetSapProperties(dontInclude)
                'first, check if the property is in the property cache.

                If String.Equals(message.Operation, SapMessage.Operations.Rfs, StringComparison.OrdinalIgnoreCase) Then
                    Dim foundMetaData As SapPropertyMetaData

                    foundMetaData = SapObject.GetPropertyMetaData(sObject.GetType, sapItem.Name)
                    If foundMetaData IsNot Nothing AndAlso foundMetaData.HasPropertyAttribute Then
                        Dim formatProperty As Object = foundMetaData.GetFormatInfo
                        If formatProperty IsNot Nothing Then
                            returnList.Add(New SapMessageProperty(sapItem.Name, GetFormattedToString(formatProperty)).ToString)
                        End If
                    End If
                Else
                    returnList.Add(sapItem.ToString)
                End If
            Next
            If String.Equals(message.Operation, SapMessage.Operations.Rfs) Then
                returnMessage = New SapMessage(SapMessage.Operations.Sfr, objectPath, returnList, systemItems)
            Else
                returnMessage = New SapMessage(SapMessage.Operations.Indi, objectPath, returnList, systemItems)
            End If

            If message.SystemItem_ClusterChanges Then
                InsertLastUpdate(returnMessage, sObject)
            End If
            Return returnMessage
        End Function
        ''' <summary>
        ''' The MessageText property holds one or more protocol messages as text; a CR LF is
        ''' appended so the last one is complete for ParseMultiple, and any leftover is ignored.
        ''' Only Get and Rfs messages are answered, each through GetObjectValue. With no answers a
        ''' NONE reply is returned, and the JSON flag wraps everything into one reply.
        ''' </summary>
        Public Function HandleJsonRequest(client As ISapClient, message As SapMessage) As IList(Of SapMessage)
            Dim returnMessages As IList(Of SapMessage) = New List(Of SapMessage)
            Dim messageTextProperty As New SapMessageProperty
            Dim objProperty As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList
            If objProperty.TryGetValue("MessageText", messageTextProperty) Then
                Dim totalString As String = messageTextProperty.Value & ControlChars.CrLf
                Dim leftover As ParsingLeftover = Nothing
                Dim parsedMessages As List(Of SapMessage) = SapMessage.ParseMultiple(totalString, leftover)
                For Each parsedMessage In parsedMessages
                    If String.Equals(parsedMessage.Operation, SapMessage.Operations.[Get], StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(parsedMessage.Operation, SapMessage.Operations.Rfs, StringComparison.InvariantCultureIgnoreCase) Then
                        For Each rfsResponse In GetObjectValue(client, parsedMessage)
                            returnMessages.Add(rfsResponse)
                        Next

                    End If
                Next
            End If

            If returnMessages.Count = 0 Then
                returnMessages.Add(GetNoneResponse(message))
            End If
            If message.SystemItem_Json Then
                returnMessages = ConvertResponsesToJson(message, returnMessages)

            End If
            Return returnMessages


        End Function

        ''' <summary>
        ''' The reply for nothing found, at path NONE, with the request's system items; an Rfs gets
        ''' an Sfr, anything else an Indi.
        ''' </summary>
        Private Function GetNoneResponse(message As SapMessage) As SapMessage
            Dim returnValue As SapMessage

            If message.Operation = SapMessage.Operations.Rfs Then
                returnValue = New SapMessage(SapMessage.Operations.Sfr, "NONE", New List(Of String), message.SystemItemList.ToList)
            Else
                returnValue = New SapMessage(SapMessage.Operations.Indi, "NONE", New List(Of String), message.SystemItemList.ToList)
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Replaces all responses by one JSON reply that copies Done and the transaction items from
        ''' the request. If there is nothing to serialize the result is an empty list. Without the
        ''' JSON flag the responses come back as they are.
        ''' </summary>
        Private Function ConvertResponsesToJson(message As SapMessage, responses As IList(Of SapMessage)) As IList(Of SapMessage)
            'root messages and subscribe messages should not have the json option, so the 1st element of the initial portion of the if block should always be true
            Dim returnMessages As IList(Of SapMessage) = responses
            If message.SystemItem_Json Then
                Dim jsonResponse As SapMessage = ConvertResponseToJson(returnMessages)
                returnMessages = New List(Of SapMessage)
                If jsonResponse IsNot Nothing Then

                    If message.SystemItem_Done Then
                        jsonResponse.SystemItem_Done = True
                    End If
                    If Not message.SystemItem_Trxi = String.Empty Then
                        jsonResponse.SystemItem_Trxi = message.SystemItem_Trxi
                    End If
                    If Not message.SystemItem_Trxid = String.Empty Then
                        jsonResponse.SystemItem_Trxid = message.SystemItem_Trxid
                    End If
                    If Not message.SystemItem_Txid = String.Empty Then
                        jsonResponse.SystemItem_Txid = message.SystemItem_Txid
                    End If

                    returnMessages.Add(jsonResponse)
                End If

            End If
            Return returnMessages
        End Function


        Private Function FindSyncRemoval(syncMessage As ISapMessage, removalObjectPath As String) As Clustering.ClusterItemRemoval
            'locates the highest sync-level clusterRemoval from a syncMessage and removal object path.
            'some data removals are against a removal id, which is the path cont of the original removal.
            'during sync it cannot be told if the object was removed vs. not created so it has to be sent home until sync is permanently completed.

            Dim returnClusterItemRemoval As Clustering.ClusterItemRemoval = Nothing

            Dim childStringmid As String
            Dim sysMessage As SapMessage
            Dim enumerableObjectPathList As IList(Of String) = CType(syncMessage, ILwcpMessage).GetEnumeratedObjectPath(False)
            If enumerableObjectPathList.Count > 0 Then
                ' Under each candidate prefix, the record sought is addressed as the removed-items
                ' list with id 0, then the removal record whose id is removalObjectPath in
                ' brackets.
                Dim childString As String = SapMessage.GetObjectSeparator & SapObject.GetSapObjectNameByType(GetType(Clustering.RemovedClusterItems)) & LwcpMessageBase.GetIdSeparator() & "0" &
                    SapMessage.GetObjectSeparator() & SapObject.GetSapObjectNameByType(GetType(Clustering.ClusterItemRemoval)) & LwcpMessageBase.GetIdSeparator() & "[" & removalObjectPath & "]"

                ' Starts with the full sync path and drops the last element each round, so for
                ' A#0.B#1 it searches under A#0.B#1 and then A#0; the first removal record found
                ' ends the search.
                For NDX As Integer = enumerableObjectPathList.Count - 1 To 0 Step -1
                    childStringmid = String.Join(SapMessage.GetObjectSeparator, enumerableObjectPathList) & childString
                    sysMessage = New SapMessage(SapMessage.Operations.[Get], childStringmid, Nothing, Nothing)
                    sysMessage.SystemItem_ShowCluster = True
                    Dim sysObjects As Dictionary(Of String, ISapObject) = GetSelectedObjects(sysMessage)
                    If sysObjects.Count > 0 Then
                        returnClusterItemRemoval = TryCast(sysObjects.First.Value, Clustering.ClusterItemRemoval)
                        If returnClusterItemRemoval IsNot Nothing Then Exit For
                    End If

                    enumerableObjectPathList.RemoveAt(NDX)
                Next
            End If
            Return returnClusterItemRemoval
        End Function

        ''' <summary>
        ''' Stamps the object's LastUpdate on the message: a cluster item's data date or a removal
        ''' record's own date. For any other object the message is left unchanged.
        ''' </summary>
        Private Sub InsertLastUpdate(ByRef message As SapMessage, checkObject As ISapObject)
            Dim clusterItem As Clustering.IClusterItem = TryCast(checkObject, Clustering.IClusterItem)
            Dim clusterRemove As Clustering.ClusterItemRemoval = TryCast(checkObject, Clustering.ClusterItemRemoval)
            If clusterItem IsNot Nothing Then
                message.SystemItem_LastUpdate = clusterItem.ClusterData.LastUpdate.ToSapDateTimeString
            ElseIf clusterRemove IsNot Nothing Then
                message.SystemItem_LastUpdate = clusterRemove.LastUpdate.ToSapDateTimeString
            End If

        End Sub
        ''' <summary>
        ''' Each subscription is copied, turned into an Unsub and removed through
        ''' UnSubscribeFromObject. A subscription stored under path all is skipped, since
        ''' unsubscribing it would call back into this method.
        ''' </summary>
        Public Sub UnsubscribeAll(client As ISapClient)
            For Each itemSubscription As SapMessage In client.Settings.Subscriptions
                Dim subscriptionCopy As SapMessage = itemSubscription.ShallowCopy
                subscriptionCopy.Operation = SapMessage.Operations.Unsub
                If Not subscriptionCopy.ObjectPath.ToLowerInvariant = "all" Then
                    UnSubscribeFromObject(client, subscriptionCopy)

                End If
            Next
        End Sub
        ''' <summary>
        ''' Checks the first path element against each member in turn and stops at the first member
        ''' that matches. For a direct redirector the element must be a prefix of one of its root
        ''' names, ignoring case, so Dev matches a root Devices#0. For a redirector list, the first
        ''' two elements must prefix the list name with id 0 plus a redirector's root name, and
        ''' every match is collected. With one element, the whole list is chosen when MaxDepth goes
        ''' deeper than one level. Redirectors is assigned only on a match.
        ''' </summary>
        Public Overridable Function IsRedirectObjectPath(message As ILwcpMessage, ByRef Redirectors As List(Of ISapRedirector)) As Boolean Implements ISapRoot.IsRedirectObjectPath
            Dim returnString As String
            Dim returnBool As Boolean = False
            Dim basicRedirector As ISapRedirector = Nothing
            Dim returnItemList As New List(Of String)
            Dim enumerableObjectPathList As IList(Of String) = message.GetEnumeratedObjectPath(False)

            Dim foundRedirectors As New List(Of ISapRedirector)
            If enumerableObjectPathList.Count > 0 Then
                For Each member In Me
                    basicRedirector = TryCast(member, ISapRedirector)
                    If basicRedirector IsNot Nothing Then

                        For Each rootString In basicRedirector.RootObjectNames

                            If rootString.StartsWith(enumerableObjectPathList(0), StringComparison.OrdinalIgnoreCase) Then
                                foundRedirectors.Add(basicRedirector)
                                Redirectors = foundRedirectors
                                returnBool = True
                                Exit For
                            End If
                        Next
                    Else

                        Dim evalitem As ISapRedirectorList = TryCast(member, ISapRedirectorList)

                        If evalitem IsNot Nothing Then
                            returnString = DirectCast(evalitem, ISapObject).GetSapObjectName & LwcpMessageBase.GetIdSeparator & "0"

                            If enumerableObjectPathList.Count > 1 Then
                                Dim usePath As String = String.Format("{0}{1}{2}", enumerableObjectPathList(0), SapMessage.GetObjectSeparator(), enumerableObjectPathList(1))
                                For Each redirector As ISapRedirector In evalitem
                                    For Each pathitem As String In redirector.RootObjectNames
                                        Dim myCheckString As String = String.Format("{0}{1}{2}", returnString, SapMessage.GetObjectSeparator(), pathitem)
                                        If myCheckString.StartsWith(usePath, StringComparison.OrdinalIgnoreCase) Then
                                            foundRedirectors.Add(redirector)
                                            Redirectors = foundRedirectors
                                            returnBool = True
                                            Exit For
                                        End If
                                    Next
                                Next

                            ElseIf returnString.StartsWith(enumerableObjectPathList(0), StringComparison.OrdinalIgnoreCase) Then
                                Dim checkInteger As Integer = 0
                                ' The first MaxDepth item decides; an unparsable value counts as
                                ' 0, and so does a missing one.
                                For Each propertyItem In message.SystemItemList
                                    If propertyItem.Type = SapMessageSystemItem.Types.MaxDepth Then
                                        If Integer.TryParse(propertyItem.Value, checkInteger) Then
                                            Exit For
                                        Else
                                            checkInteger = 0
                                            Exit For
                                        End If

                                    End If
                                Next
                                ' MaxDepth -1 or 2 selects every redirector in the list; 0 or 1
                                ' selects none, leaving the list to be answered locally.
                                If checkInteger < 0 OrElse checkInteger > 1 Then
                                    For Each redirector As ISapRedirector In evalitem
                                        foundRedirectors.Add(redirector)
                                    Next
                                    Redirectors = foundRedirectors
                                    returnBool = True
                                End If
                            End If
                        End If
                    End If
                    If returnBool Then
                        Exit For
                    End If
                Next

            End If

            Return returnBool


        End Function
        ''' <summary>
        ''' Runs a Get through GetSelectedObjects and returns the first object found, or Nothing;
        ''' the flags let mount entries and cluster-hiding objects be found.
        ''' </summary>
        Public Function FindObject(objectPath As String, includeMounts As Boolean, includeCluster As Boolean) As ISapObject Implements ISapRoot.FindObject
            Dim returnValue As ISapObject = Nothing
            Dim localMessage As New SapMessage(SapMessage.Operations.[Get], objectPath, Nothing, Nothing)
            If includeMounts Then localMessage.SystemItem_IncludeMounts = True
            If includeCluster Then localMessage.SystemItem_ShowCluster = True
            Dim foundObjects As Dictionary(Of String, ISapObject) = Me.GetSelectedObjects(localMessage)
            If foundObjects.Count > 0 Then
                returnValue = foundObjects.Values.First
            End If
            Return returnValue
        End Function
        Public Function FindObjectPath(sapObject As ISapObject) As String Implements ISapRoot.FindObjectPath
            Return sapObject.PrimaryObjectPath
        End Function
        ''' <summary>
        ''' Tells three cases apart: not indexed, indexed as a mount entry, and indexed at a home
        ''' path.
        ''' </summary>
        Public Function CheckIfPathMounted(objectPath As String) As IsPathMountedOptions
            Dim foundLookup As LookupPoint = Nothing
            Dim retVal As IsPathMountedOptions = IsPathMountedOptions.NotMounted
            If Me.m_PathToObjectDictionary.TryGetValue(objectPath, foundLookup) Then

                If Not foundLookup.MountPointPath = String.Empty Then ' it's mounted
                    retVal = IsPathMountedOptions.IsMounted
                End If
            Else
                retVal = IsPathMountedOptions.PathNotInCache
            End If
            Return retVal
        End Function
        ''' <summary>
        ''' DateTimeOffset values use the protocol's date text so they compare with LastUpdate
        ''' strings; everything else uses ToString. The value must not be Nothing, since GetType is
        ''' called on it.
        ''' </summary>
        Public Shared Function GetFormattedToString(propertyValue As Object) As String
            Dim ConvertedDateTimeValue As DateTimeOffset
            Dim returnValue As String
            If propertyValue.GetType Is GetType(DateTimeOffset) Then
                ConvertedDateTimeValue = CType(propertyValue, DateTimeOffset)
                returnValue = ConvertedDateTimeValue.ToSapDateTimeString
            Else
                returnValue = propertyValue.ToString
            End If
            Return returnValue
        End Function
        ''' <summary>
        ''' Answers a Get or Rfs. The JSON address is handed off whole, and matching redirectors are
        ''' tried before any local lookup. If none took the message, each object from
        ''' GetSelectedObjects becomes a reply. Under a LastUpdate filter, selected redirectors are
        ''' asked synchronously for changes. Other objects are answered with all properties, the
        ''' requested ones, or a bare path for child listings. Replies below the client's read level
        ''' are dropped, an empty result becomes NONE, Done goes on the last reply, and the JSON
        ''' flag wraps all.
        ''' </summary>
        Public Overridable Function GetObjectValue(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.GetObjectValue
            If String.Equals(message.ObjectPath, JSON_ROOT, StringComparison.InvariantCultureIgnoreCase) Then
                Return HandleJsonRequest(client, message)
            End If

            Dim hasClusterItem As Clustering.IClusterItem
            Dim hasClusterItemRemoval As Clustering.ClusterItemRemoval
            Dim uncheckedPropertiesList As Dictionary(Of String, SapMessageProperty)

            Dim objectValue As Object
            Dim foundTypeListObject As System.Type
            Dim redirectList As ISapRedirectorList

            Dim directSaprRedirect As ISapRedirector
            Dim redirectors As List(Of ISapRedirector)


            Dim returnMessage As IList(Of SapMessage) = New List(Of SapMessage)
            objectValue = Nothing
            Dim missingProperties As Boolean = False
            uncheckedPropertiesList = Nothing
            Dim rfsTypeNameRequiresReturn As String = String.Empty
            foundTypeListObject = Nothing

            Dim constructorRequested As Boolean = False
            Dim excludeProperties As Boolean

            excludeProperties = False
            If message.SystemItem_ExcludeProps Then
                excludeProperties = True
            End If

            Dim isRedirected As Boolean = False
            redirectors = Nothing

            ' Every matching redirector receives the message; isRedirected keeps only the last
            ' one's result.
            If Me.IsRedirectObjectPath(message, redirectors) AndAlso redirectors IsNot Nothing AndAlso redirectors.Count > 0 Then
                For Each Redirector In redirectors
                    isRedirected = Redirector.RedirectMessage(message, client)
                Next
            End If


            If Not isRedirected Then

                ' Replies get a copy of the request's system items without Done, so only the final
                ' reply carries Done.
                Dim localLwcpSysItemList = message.SystemItemList.ToList
                For Each systItem In localLwcpSysItemList
                    If String.Equals(systItem.Type, SapMessageSystemItem.Types.Done, StringComparison.OrdinalIgnoreCase) Then
                        localLwcpSysItemList.Remove(systItem)
                        Exit For
                    End If
                Next
                Dim returnedObjects As Dictionary(Of String, ISapObject) = Me.GetSelectedObjects(message)

                For Each returnedObjectitem In returnedObjects
                    ' Redirectors will generate messages, so we need to check if the returned message is a pathfinder redirector or an object.
                    directSaprRedirect = TryCast(returnedObjectitem.Value, ISapRedirector)
                    redirectList = TryCast(returnedObjectitem.Value, ISapRedirectorList)
                    ' A LastUpdate query that selects a redirector or redirector list asks each
                    ' redirector synchronously for its changes at its own primary path, with
                    ' MaxDepth removed. Only replies whose LastUpdate uses '=' and passes the
                    ' request's filter are kept.
                    If message.SystemItem_LastUpdate <> String.Empty AndAlso (directSaprRedirect IsNot Nothing OrElse redirectList IsNot Nothing) Then
                        Dim rootRedirector As New List(Of ISapRedirector)
                        Dim testmessage As SapMessage
                        If directSaprRedirect IsNot Nothing Then
                            rootRedirector.Add(directSaprRedirect)
                        End If
                        If redirectList IsNot Nothing Then
                            For Each redirector As ISapRedirector In redirectList
                                rootRedirector.Add(redirector)
                            Next
                        End If
                        For Each redirector2 In rootRedirector
                            testmessage = message.ShallowCopy
                            testmessage.ObjectPath = redirector2.PrimaryObjectPath
                            testmessage.SystemItem_MaxDepth = SapMessage.MAX_DEPTH_NOT_PRESENT


                            ' For a root query made as "_", redirectors whose path starts with
                            ' UpdateModerators are left out.
                            If String.Equals(message.ObjectPath, "_") AndAlso testmessage.ObjectPath.StartsWith("UpdateModerators") AndAlso testmessage.SystemItem_LastUpdate <> "" Then
                                Continue For
                            End If
                            For Each item In SapSynchronousRedirectGetter.GetResponse(redirector2, testmessage)

                                If Not String.Equals(item.ObjectPath, "none", StringComparison.OrdinalIgnoreCase) Then


                                    testmessage = item.ShallowCopy
                                    testmessage.SystemItem_Done = False
                                    Dim systemItem As ILwcpMessageSystemItem = testmessage.GetSystemItemByName(SapMessageSystemItem.Types.LastUpdate)

                                    If systemItem._Operator = "=" AndAlso CheckIfIncludeSinceMessageSpecifiesVersion(message, testmessage.SystemItem_LastUpdate) Then

                                        ' A child listing returns bare paths, so the reply's
                                        ' properties are cleared.
                                        If message.ObjectPath.EndsWith(SapMessage.GetObjectSeparator()) Then
                                            testmessage.PropertyList.Clear()
                                        End If
                                        returnMessage.Add(testmessage)
                                    End If
                                End If

                            Next
                        Next
                        testmessage = Nothing
                        ' Deeper levels: MaxDepth above 1 continues with one less, and a negative
                        ' value other than not-present continues unchanged; 0, 1 and not-present
                        ' stop here. With Done, deeper replies are fetched synchronously per
                        ' redirector, keeping the request's trailing separator. Without it, the
                        ' message is forwarded and replies come back through the redirector rather
                        ' than this return value.
                        If message.SystemItem_MaxDepth > 1 Then
                            testmessage = message.ShallowCopy
                            testmessage.SystemItem_MaxDepth -= 1


                        ElseIf message.SystemItem_MaxDepth < 0 AndAlso message.SystemItem_MaxDepth <> SapMessage.MAX_DEPTH_NOT_PRESENT Then
                            testmessage = message.ShallowCopy
                        End If
                        If testmessage IsNot Nothing Then
                            If testmessage.SystemItem_Done Then
                                For Each redirector In rootRedirector
                                    If message.ObjectPath.EndsWith(SapMessage.GetObjectSeparator) Then
                                        testmessage.ObjectPath = redirector.PrimaryObjectPath & SapMessage.GetObjectSeparator
                                    Else
                                        testmessage.ObjectPath = redirector.PrimaryObjectPath
                                    End If

                                    If String.Equals(message.ObjectPath, "_") AndAlso testmessage.ObjectPath.StartsWith("UpdateModerators") AndAlso testmessage.SystemItem_LastUpdate <> "" Then
                                        Continue For
                                    End If

                                    For Each item In SapSynchronousRedirectGetter.GetResponse(redirector, testmessage)
                                        If Not String.Equals(item.ObjectPath, "none", StringComparison.OrdinalIgnoreCase) Then

                                            Dim lastUpdate As ILwcpMessageSystemItem = item.GetSystemItemByName(SapMessageSystemItem.Types.LastUpdate)
                                            If lastUpdate._Operator = "=" Then
                                                item.SystemItem_Done = False
                                                If CheckIfIncludeSinceMessageSpecifiesVersion(message, item.SystemItem_LastUpdate) Then
                                                    returnMessage.Add(item)
                                                End If
                                            End If
                                        End If
                                    Next

                                Next
                            Else
                                For Each redirector In rootRedirector
                                    redirector.RedirectMessage(testmessage, client)
                                Next
                            End If
                        End If

                    Else


                        Dim propertyReturn As SapMessage = Nothing

                        Dim includeProperties As New List(Of String)
                        hasClusterItem = TryCast(returnedObjectitem.Value, Clustering.IClusterItem)
                        hasClusterItemRemoval = TryCast(returnedObjectitem.Value, Clustering.ClusterItemRemoval)
                        ' When no property is named, or exclude-props is set, a path without a
                        ' trailing separator is answered here; without a requested property
                        ' attribute, every property is returned through
                        ' GetReturnMessageWithAllProperties. Either way the loop then moves to the
                        ' next object.
                        If message.PropertyList.Count = 0 OrElse excludeProperties Then
                            If Not message.ObjectPath.EndsWith(SapMessage.GetObjectSeparator()) Then

                                If Not message.SystemItem_PropAttribute = SapMessage.Sysitem_Property_Attributes.PROPATTR_NOTPRESENT Then
                                    For Each actProperty In SapObject.MatchPropertiesByFormat(returnedObjectitem.Value, message.PropertyList, message.SystemItem_PropAttribute).Values

                                        If excludeProperties Then

                                            ' If a client does a set and an rfs with the same source, and InclExcl states to exclude it.  This microroutine will remove it from the intended output.
                                            ' Notable, since the properly functioning code path model calls getObjectValue rather than sendobjectvalue, this feature is left vulnerable. Spurious value changes need to be regurrated through the sendobjectvalue routine so they are invisible to the client transactions.  Otherwise, we are creating a Get to the client as a result of a GetSet, which defeats the purpose of having an exclusion file or the incident property handler.

                                            uncheckedPropertiesList = message.GetPropertyList
                                            Dim otherProp As SapMessageProperty
                                            If Not uncheckedPropertiesList.ContainsKey(actProperty.Name) Then
                                                includeProperties.Add(actProperty.ToString)
                                            Else
                                                If Not uncheckedPropertiesList.Item(actProperty.Name).Value = "" Then
                                                    otherProp = uncheckedPropertiesList.Item(actProperty.Name)
                                                    If Not otherProp.Value = actProperty.Value Then
                                                        includeProperties.Add(actProperty.ToString)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            includeProperties.Add(actProperty.ToString)
                                        End If
                                    Next


                                Else
                                    propertyReturn = GetReturnMessageWithAllProperties(message, returnedObjectitem.Key, returnedObjectitem.Value, localLwcpSysItemList.ToList)
                                    If propertyReturn IsNot Nothing Then
                                        ' A LastUpdate present on the reply is replaced by the
                                        ' object's own date for cluster items and removal records,
                                        ' and cleared for other objects.
                                        If Not propertyReturn.SystemItem_LastUpdate = String.Empty Then
                                            ' if hasclustureitem is not set, then replace the last-update value with "" and send it as-is.
                                            If hasClusterItem IsNot Nothing Then
                                                propertyReturn.SystemItem_LastUpdate = hasClusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                            ElseIf hasClusterItemRemoval IsNot Nothing Then
                                                propertyReturn.SystemItem_LastUpdate = hasClusterItemRemoval.LastUpdate.ToSapDateTimeString
                                            Else
                                                propertyReturn.SystemItem_LastUpdate = String.Empty
                                            End If
                                        End If
                                        returnMessage.Add(propertyReturn)
                                    End If
                                End If
                                Continue For
                            End If

                        End If

                        ' Reached when properties are named, or when the path ends in the
                        ' separator; the latter gives bare child paths further down.
                        If Not message.ObjectPath.EndsWith(SapMessage.GetObjectSeparator()) Then

                            ' A requested property attribute returns the properties matching it by
                            ' format.
                            If Not message.SystemItem_PropAttribute = SapMessage.Sysitem_Property_Attributes.PROPATTR_NOTPRESENT Then
                                For Each PropLine In SapObject.MatchPropertiesByFormat(returnedObjectitem.Value, message.PropertyList, message.SystemItem_PropAttribute).Values

                                    ' RETURN MESSAGES SHOULD NOT BE RETURNING CONSTRUCTORS.  THIS CHOKES A PLUGIN LOAD OF THE 2nd TIER OBJECTS.
                                    includeProperties.Add(PropLine.ToString)

                                Next

                            ElseIf message.SystemItem_ContainsProp Then
                                ' With contains-prop, the object is returned with all its
                                ' properties only if it holds every named property with matching
                                ' values; a constructor request appends the object's constructor
                                ' text.
                                If CheckObjectForProperties(message, returnedObjectitem.Value, constructorRequested) Then
                                    propertyReturn = GetReturnMessageWithAllProperties(message, returnedObjectitem.Key, returnedObjectitem.Value, localLwcpSysItemList.ToList)
                                    If constructorRequested Then
                                        objectValue = GetConstructor(returnedObjectitem.Key, returnedObjectitem.Value)
                                        If objectValue IsNot Nothing Then
                                            propertyReturn.PropertyList.Add(New SapMessageProperty(Clustering.ClusterItemBase.sm_Constructor_Request, objectValue.ToString).ToString)
                                        End If
                                    End If
                                    If propertyReturn IsNot Nothing Then
                                        If Not propertyReturn.SystemItem_LastUpdate = String.Empty Then
                                            ' if hasclustureitem is not set, then replace the last-update value with "" and send it as-is.
                                            If hasClusterItem IsNot Nothing Then
                                                propertyReturn.SystemItem_LastUpdate = hasClusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                            ElseIf hasClusterItemRemoval IsNot Nothing Then
                                                propertyReturn.SystemItem_LastUpdate = hasClusterItemRemoval.LastUpdate.ToSapDateTimeString
                                            Else
                                                propertyReturn.SystemItem_LastUpdate = String.Empty
                                            End If
                                        End If
                                        returnMessage.Add(propertyReturn)
                                    End If
                                End If
                            Else

                                ' Default case: only the named properties are returned, and an
                                ' object that lacks one of them, or whose value differs from a
                                ' non-empty requested value, is dropped.
                                missingProperties = False
                                If uncheckedPropertiesList Is Nothing Then
                                    uncheckedPropertiesList = message.GetPropertyList
                                End If
                                ' The assembly-type property, if present, becomes a type filter
                                ' read once per message; "NULL" records that none was given so the
                                ' lookup is not repeated for later objects.
                                If rfsTypeNameRequiresReturn = String.Empty Then
                                    If uncheckedPropertiesList.ContainsKey(SapMessage.sm_AssemblyType) Then
                                        Dim typeQueryProp As SapMessageProperty = uncheckedPropertiesList(SapMessage.sm_AssemblyType)
                                        rfsTypeNameRequiresReturn = typeQueryProp.Value
                                        foundTypeListObject = message.GetAssemblyType(rfsTypeNameRequiresReturn)
                                    Else
                                        rfsTypeNameRequiresReturn = "NULL"
                                    End If

                                End If
                                If Not rfsTypeNameRequiresReturn = "NULL" AndAlso foundTypeListObject IsNot Nothing Then

                                    ' Objects not assignable to the requested type are dropped. If
                                    ' the type is the only property named, matching objects are
                                    ' returned with all their properties and the per-property pass
                                    ' below is skipped.
                                    If Not foundTypeListObject.IsAssignableFrom(returnedObjectitem.Value.GetType) Then
                                        missingProperties = True


                                    ElseIf uncheckedPropertiesList.Count = 1 Then
                                        propertyReturn = GetReturnMessageWithAllProperties(message, returnedObjectitem.Key, returnedObjectitem.Value, localLwcpSysItemList.ToList)

                                        If propertyReturn IsNot Nothing Then
                                            If Not propertyReturn.SystemItem_LastUpdate = String.Empty Then
                                                ' if hasclustureitem is not set, then replace the last-update value with "" and send it as-is.
                                                If hasClusterItem IsNot Nothing Then
                                                    propertyReturn.SystemItem_LastUpdate = hasClusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                                ElseIf hasClusterItemRemoval IsNot Nothing Then
                                                    propertyReturn.SystemItem_LastUpdate = hasClusterItemRemoval.LastUpdate.ToSapDateTimeString
                                                Else
                                                    propertyReturn.SystemItem_LastUpdate = String.Empty
                                                End If
                                            End If
                                            returnMessage.Add(propertyReturn)
                                        End If

                                        missingProperties = True

                                    End If
                                End If

                                If Not missingProperties Then
                                    For Each uncheckedProperty In uncheckedPropertiesList.Values
                                        ' For an Rfs the value reported is the property's format
                                        ' info, taken only for properties the object has and whose
                                        ' metadata carries a property attribute.
                                        If String.Equals(message.Operation, SapMessage.Operations.Rfs, StringComparison.OrdinalIgnoreCase) Then
                                            Dim propnames As List(Of String) = returnedObjectitem.Value.GetPropertyNames
                                            If propnames.Contains(uncheckedProperty.Name, StringComparer.OrdinalIgnoreCase) Then

                                                Dim foundMetaData As SapPropertyMetaData

                                                foundMetaData = SapObject.GetPropertyMetaData(returnedObjectitem.Value.GetType, uncheckedProperty.Name)
                                                If foundMetaData IsNot Nothing AndAlso foundMetaData.HasPropertyAttribute Then
                                                    objectValue = foundMetaData.GetFormatInfo
                                                End If

                                            End If


                                        Else
                                            ' The constructor request is answered with the
                                            ' constructor text instead of a property value.
                                            If String.Equals(uncheckedProperty.Name, Clustering.ClusterItemBase.sm_Constructor_Request, StringComparison.OrdinalIgnoreCase) Then
                                                objectValue = GetConstructor(returnedObjectitem.Key, returnedObjectitem.Value)
                                            Else
                                                objectValue = returnedObjectitem.Value.GetPropertyValueByName(uncheckedProperty.Name)

                                            End If

                                            ' A non-empty requested value acts as a filter: when
                                            ' the object's formatted value differs, ignoring case
                                            ' and spaces at the ends, the object is dropped.
                                            If Not StringExtensions.IsNullOrEmpty(uncheckedProperty.Value) AndAlso objectValue IsNot Nothing AndAlso Not String.Equals(GetFormattedToString(objectValue).Trim, uncheckedProperty.Value.Trim, StringComparison.OrdinalIgnoreCase) Then
                                                objectValue = Nothing
                                                missingProperties = True
                                            End If
                                        End If

                                        ' Resolved values are added in formatted form. The
                                        ' assembly-type property itself is not echoed back, and
                                        ' any other unresolved property except FriendlyName drops
                                        ' the object.
                                        If objectValue IsNot Nothing Then
                                            includeProperties.Add(New SapMessageProperty(uncheckedProperty.Name, GetFormattedToString(objectValue)).ToString)
                                        Else
                                            If String.Equals(uncheckedProperty.Name, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                                                objectValue = returnedObjectitem.Value.FriendlyName
                                            Else
                                                If String.Equals(uncheckedProperty.Name, SapMessage.sm_AssemblyType, StringComparison.OrdinalIgnoreCase) Then
                                                    Continue For
                                                End If
                                                missingProperties = True
                                            End If
                                        End If

                                    Next
                                End If
                            End If
                            ' A reply is made only when something was collected and nothing was
                            ' missing; an Rfs gets an Sfr, anything else an Indi.
                            If includeProperties.Count > 0 AndAlso Not missingProperties Then

                                If message.Operation = SapMessage.Operations.Rfs Then

                                    propertyReturn = New SapMessage(SapMessage.Operations.Sfr, returnedObjectitem.Key, includeProperties, localLwcpSysItemList.ToList)

                                Else

                                    propertyReturn = New SapMessage(SapMessage.Operations.Indi, returnedObjectitem.Key, includeProperties, localLwcpSysItemList.ToList)

                                End If
                                ' A cluster-changes request stamps the object's LastUpdate.
                                ' Otherwise a LastUpdate already on the reply is replaced by the
                                ' object's own date for cluster items and removal records, and
                                ' cleared for others.
                                If message.SystemItem_ClusterChanges Then
                                    InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                Else

                                    If Not propertyReturn.SystemItem_LastUpdate = String.Empty Then
                                        ' if hasclustureitem is not set, then replace the last-update value with "" and send it as-is.
                                        If hasClusterItem IsNot Nothing Then
                                            InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                        ElseIf hasClusterItemRemoval IsNot Nothing Then
                                            InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                        Else
                                            propertyReturn.SystemItem_LastUpdate = String.Empty
                                        End If
                                    Else
                                        propertyReturn.SystemItem_LastUpdate = String.Empty
                                    End If
                                End If


                                returnMessage.Add(propertyReturn)
                            End If
                        Else
                            ' A child listing returns the path with no properties. For an Indi
                            ' with contains-prop, only children holding the named properties with
                            ' matching values are listed.
                            If message.Operation = SapMessage.Operations.Rfs Then

                                propertyReturn = New SapMessage(SapMessage.Operations.Sfr, returnedObjectitem.Key, New List(Of String), localLwcpSysItemList.ToList)

                            Else
                                If message.SystemItem_ContainsProp Then
                                    If CheckObjectForProperties(message, returnedObjectitem.Value, constructorRequested) Then
                                        propertyReturn = New SapMessage(SapMessage.Operations.Indi, returnedObjectitem.Key, New List(Of String), localLwcpSysItemList.ToList)

                                    End If
                                Else
                                    propertyReturn = New SapMessage(SapMessage.Operations.Indi, returnedObjectitem.Key, New List(Of String), localLwcpSysItemList.ToList)

                                End If

                            End If

                            If propertyReturn IsNot Nothing Then
                                If message.SystemItem_ClusterChanges Then
                                    InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                Else
                                    If Not propertyReturn.SystemItem_LastUpdate = String.Empty Then
                                        ' if hasclustureitem is not set, then replace the last-update value with "" and send it as-is.
                                        If hasClusterItem IsNot Nothing Then
                                            InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                        ElseIf hasClusterItemRemoval IsNot Nothing Then
                                            InsertLastUpdate(propertyReturn, returnedObjectitem.Value)
                                        Else
                                            propertyReturn.SystemItem_LastUpdate = String.Empty
                                        End If
                                    Else
                                        propertyReturn.SystemItem_LastUpdate = String.Empty
                                    End If
                                End If

                                returnMessage.Add(propertyReturn)
                            End If
                        End If
                    End If
                Next

                ' An empty result becomes a single NONE reply, so a local lookup that finds
                ' nothing still answers.
                If returnMessage.Count = 0 Then  ' one day, I should figure out a way to determine if an object exists but the program does not provide access to it.
                    returnMessage.Add(GetNoneResponse(message))
                End If


            End If
            ' For non-admin users, replies whose path has security below ReadOnly are removed, and
            ' a NONE reply is added if nothing is left. This also runs when the message was
            ' redirected and the list is empty, so such users get a NONE reply there.
            If client.Settings.UserSecurity IsNot Nothing AndAlso Not client.Settings.UserSecurity.IsAdmin Then

                For NDX As Integer = returnMessage.Count - 1 To 0 Step -1
                    If CType(client.Settings.UserSecurity.GetSecurity(returnMessage(NDX).ObjectPath), SapUserSecurityLevels) < SapUserSecurityLevels.ReadOnly Then
                        returnMessage.RemoveAt(NDX)
                    End If
                Next

                If returnMessage.Count = 0 Then
                    returnMessage.Add(GetNoneResponse(message))
                End If
            End If
            ' Done goes on the last reply only.
            If returnMessage.Count > 0 AndAlso message.SystemItem_Done Then
                returnMessage.Last.SystemItem_Done = True
            End If
            If message.SystemItem_Json Then
                returnMessage = ConvertResponsesToJson(message, returnMessage)

            End If
            Return returnMessage
        End Function
        ''' <summary>
        ''' Applies a Set; users below EditProperty on the path get no reply. The path local sets
        ''' the client's own locked system items. Otherwise the indexed object is used. A mount
        ''' entry sends the set to its mount point instead, and a diverted path may hand each
        ''' property to the diverting device. If neither completes the set, properties are applied
        ''' locally and change events raised. Paths not indexed are looked up through their parent.
        ''' An Ack is returned when something handled the set and the request asked for one.
        ''' </summary>
        Public Overridable Function SetObjectValue(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.SetObjectValue
            Dim returnMessage As New List(Of SapMessage)
            Dim hasClusterItem As Clustering.IClusterItem
            Dim returnedObject As ISapObject = Nothing
            Dim foundLookup As LookupPoint = Nothing
            Dim setOperationComplete As Boolean
            Dim isPathMounted As Boolean = False

            If client.Settings.UserSecurity IsNot Nothing AndAlso Not client.Settings.UserSecurity.IsAdmin AndAlso CType(client.Settings.UserSecurity.GetSecurity(message.ObjectPath), SapUserSecurityLevels) < SapUserSecurityLevels.EditProperty Then
                Return New List(Of SapMessage)
            End If

            If String.Equals(message.ObjectPath, "local", StringComparison.OrdinalIgnoreCase) Then
                If message.SystemItemList.Count > 0 Then
                    For Each setObject In message.SystemItemList
                        ' An existing system item is updated in place; a new one is added as a
                        ' copy, so later changes to the request do not touch the client's list.
                        If Not client.LockedSystemItems.TrySetSystemItemByName(setObject.Type, setObject.Value) Then
                            client.LockedSystemItems.SystemItemList.Add(setObject.ShallowCopy)
                        End If
                    Next
                End If
            Else

                If Me.m_PathToObjectDictionary.TryGetValue(message.ObjectPath, foundLookup) AndAlso foundLookup IsNot Nothing Then
                    setOperationComplete = False

                    ' A mount entry is not set locally, whether or not the change is sent on.
                    If Not foundLookup.MountPointPath = String.Empty Then
                        If Not message.SystemItem_ClusterChanges AndAlso Not message.SystemItem_ClusterQuiet AndAlso message.SystemItem_IncludeMounts Then
                            ' If this object is a mount point and we are setting the mount point, send the change to the mountpoint.
                            ' ClusterChanges messages and ClusterQuiet messages should not send their mount point changes home.

                            Dim mountmessage As New SapMessage(SapMessage.Operations.[Set], foundLookup.MountPointPath, message.PropertyList.ToList, Nothing)
                            mountmessage.SystemItem_IncludeMounts = True
                            ' Sent home with useLocal False and no sender, addressed to the mount
                            ' point path with include-mounts set.
                            Me.OnNeedSendSapMessageHome(mountmessage, False, Nothing)
                        End If

                        setOperationComplete = True
                    End If

                    If Not setOperationComplete Then
                        ' the below block was set to prevent rapid back and forth changes
                        If Not foundLookup.DiversionObjectPath = String.Empty Then
                            'we need to send the intended change home.
                            Dim diversionLookup As LookupPoint = Nothing
                            ' TryGetValue leaves diversionLookup as Nothing when the diverter is
                            ' not indexed, and the set then falls through to the local object.
                            Me.m_PathToObjectDictionary.TryGetValue(foundLookup.DiversionObjectPath, diversionLookup)
                            If diversionLookup IsNot Nothing AndAlso diversionLookup.LookupObject IsNot Nothing Then
                                Dim diversionMount As IDivertsToDeviceBranch
                                diversionMount = TryCast(diversionLookup.LookupObject, IDivertsToDeviceBranch)
                                Dim setProperty As SapMessageProperty
                                If diversionMount IsNot Nothing Then
                                    ' convert to the target name
                                    For Each sysString In message.PropertyList
                                        setProperty = SapMessageProperty.FromString(sysString)

                                        ' Quiet sets are not sent to the device and fall through
                                        ' to the local object. For other sets, each property is
                                        ' sent in turn, and only the last result decides whether
                                        ' the set counts as complete.
                                        If message.SystemItem_ClusterQuiet Then
                                            setOperationComplete = False
                                        Else
                                            setOperationComplete = diversionMount.TrySendChangeToDevice(message.ObjectPath, setProperty.Name, setProperty.Value, foundLookup.LookupObject, False)
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If

                    If Not setOperationComplete Then
                        returnedObject = foundLookup.LookupObject
                    End If
                Else
                    ' A path that is not indexed is resolved through its indexed parent by name.
                    returnedObject = FindUncachedObjectFromPath(message)
                End If
            End If


            If returnedObject IsNot Nothing Then
                hasClusterItem = TryCast(returnedObject, Clustering.IClusterItem)

                ' A mounted path does not stamp LastUpdate here.
                If CheckIfPathMounted(message.ObjectPath) = IsPathMountedOptions.IsMounted Then
                    isPathMounted = True
                Else
                    isPathMounted = False
                End If

                Dim checkLasUpdate As Boolean = False
                For Each ns In message.PropertyList
                    ' IF VERSIONED SET...
                    Dim setProperty As SapMessageProperty = SapMessageProperty.FromString(ns)

                    ' LastUpdate is checked per property until one check changes it; after that,
                    ' no further stamping happens for this message.
                    If hasClusterItem IsNot Nothing AndAlso Not isPathMounted AndAlso Not checkLasUpdate Then
                        checkLasUpdate = CheckAndUpdateClusterLastUpdate(hasClusterItem, message, setProperty.Name)
                    End If
                    ' SetPropertyValueByName returns the names of the properties it changed. Each
                    ' one is read back and, when not Nothing, raised as a change carrying this
                    ' message.
                    For Each setPropertyName In returnedObject.SetPropertyValueByName(setProperty.Name, setProperty.Value)
                        Dim objectValue As Object = returnedObject.GetPropertyValueByName(setProperty.Name)
                        If objectValue IsNot Nothing Then

                            ' Setting LastUpdate itself on cluster item data also announces the
                            ' new date for the parent path through ProcessLastUpdatedSingle.
                            If String.Equals(setProperty.Name, Clustering.ClusterItemData.sm_LastUpdate_PropertyName) Then
                                ProcessLastUpdatedSingle(message, objectValue, True)
                            End If

                            returnedObject.RaiseSapPropertyChanged(setPropertyName, message)
                        End If
                    Next
                Next

            Else
                If Not setOperationComplete Then
                    sm_Logger.Log(LogLevel.Debug, "SetObjectValue:Object not found:" & message.ToMessageString)
                End If
            End If

            ' The Ack is a copy of the request with operation Ack and the ack flag cleared.
            If returnedObject IsNot Nothing OrElse setOperationComplete Then
                If message.SystemItem_Ack Then
                    Dim ackMessage As SapMessage = message.ShallowCopy
                    ackMessage.Operation = SapMessage.Operations.Ack
                    ackMessage.SystemItem_Ack = False
                    returnMessage.Add(ackMessage)
                End If
            End If

            Return returnMessage


        End Function

        ''' <summary>
        ''' Creates an object under its parent; users below Create on the parent path get no reply.
        ''' The parent path drops the last two entries of the separator-including path list, with
        ''' the root standing in when there are too few. For each selected parent, the last path
        ''' element picks collection and type. The object is then built from the message and checked
        ''' for legality. It takes an id from the parent when needed and is added unless an object
        ''' at the same path already answers a Get.
        ''' </summary>
        Public Overridable Function InitObject(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.InitObject
            Dim returnValue As New List(Of SapMessage)
            Dim pendingCreateMessageObject As Object = Nothing
            If client.Settings.UserSecurity IsNot Nothing AndAlso Not client.Settings.UserSecurity.IsAdmin AndAlso CType(client.Settings.UserSecurity.GetSecurity(SapMessage.GetParentObjectPath(message.ObjectPath)), SapUserSecurityLevels) < SapUserSecurityLevels.Create Then
                Return New List(Of SapMessage)
            End If
            Dim addedObjectPaths As List(Of SapMessage)

            Dim testIClusterHide As Clustering.IClusterItem

            Dim messageMounted As Boolean
            Dim canMountCheck As ICheckCreationLegality

            ' Adds the created object to the host collection, unless the host object refuses it,
            ' and logs each failure. After a successful add, an Ack is returned when asked for.
            ' Otherwise, with the Indi flag, the created object's properties are read back at its
            ' actual path, whose last element becomes the new name with id.
            Dim stringText As Func(Of ISapObject, IEnumerable, Object, ISapClient, SapMessage, List(Of SapMessage)) =
                Function(targetHostObject As ISapObject, targetHostList As IEnumerable, createdObject As Object, sourceClient As ISapClient, sourceMessage As SapMessage) As List(Of SapMessage)
                    Dim addReturnMessages As New List(Of SapMessage)
                    Dim createdPathList As IList(Of String) = message.GetEnumeratedObjectPath(True)
                    Dim addBlocked As Boolean
                    Dim clientSettings As SapProtocolSettings
                    Dim wasAdded As Boolean = False
                    Dim createdSapObject As ISapObject = Nothing
                    clientSettings = sourceClient.Settings
                    If createdObject IsNot Nothing AndAlso targetHostObject IsNot Nothing Then
                        createdSapObject = TryCast(createdObject, ISapObject)
                        If createdSapObject IsNot Nothing Then
                            If targetHostList IsNot Nothing Then
                                Dim hostCollection As SeltaVo.Collections.Concurrent.IConcurrentCollection = TryCast(targetHostList, SeltaVo.Collections.Concurrent.IConcurrentCollection)
                                If hostCollection IsNot Nothing Then
                                    Dim customSafeToAdd As ICustomSafeToAdd = TryCast(targetHostObject, ICustomSafeToAdd)
                                    addBlocked = False
                                    If customSafeToAdd IsNot Nothing AndAlso Not customSafeToAdd.IsSafeToAdd(createdObject) Then
                                        addBlocked = True
                                    End If
                                    If Not addBlocked Then
                                        wasAdded = hostCollection.TryAdd(createdObject, message)
                                        If Not wasAdded Then
                                            sm_Logger.Log(LogLevel.Error, ".{0} could not add the newly created {1} to the host list {2}.", New StackTrace(0, False).GetFrame(0).GetMethod().Name, createdSapObject.GetSapObjectNameWithId, targetHostObject.GetSapObjectNameWithId)
                                        End If
                                    End If
                                Else
                                    sm_Logger.Log(LogLevel.Error, ".{0} could not cast the host list {1} to type {2}, it is of type {3}.", New StackTrace(0, False).GetFrame(0).GetMethod().Name, targetHostObject.GetSapObjectNameWithId, GetType(SeltaVo.Collections.Concurrent.IConcurrentCollection).FullName, targetHostList.GetType.FullName)
                                End If
                            End If
                        Else
                            sm_Logger.Log(LogLevel.Error, "Error: created object not SapObject")
                        End If
                    Else
                        sm_Logger.Log(LogLevel.Error, "Error: Object not created")
                    End If
                    If wasAdded Then
                        If sourceMessage.SystemItem_Ack Then
                            Dim ackMessage As SapMessage = sourceMessage.ShallowCopy
                            ackMessage.Operation = SapMessage.Operations.Ack
                            ackMessage.SystemItem_Ack = False
                            addReturnMessages.Add(ackMessage)
                        ElseIf createdSapObject IsNot Nothing AndAlso sourceMessage.SystemItem_Indi Then
                            Dim createdName As String = createdSapObject.GetSapObjectNameWithId
                            createdPathList(createdPathList.Count - 1) = createdName
                            Dim getMessage As SapMessage = message.ShallowCopy
                            With getMessage
                                .Operation = SapMessage.Operations.Get
                                ' The path list still contains its separators, so concatenating
                                ' the entries rebuilds the path text.
                                .ObjectPath = createdPathList.Aggregate(Function(firstPart, secondPart) firstPart & secondPart)
                                .PropertyList.Clear()
                                .SystemItem_Ack = False
                                .SystemItem_Indi = False
                            End With
                            addReturnMessages.AddRange(Me.GetObjectValue(sourceClient, getMessage))
                        End If
                    End If
                    Return addReturnMessages
                End Function
            Dim constructorParameters As New ConstructorParameterMatchList
            Dim selectedObjects As Dictionary(Of String, ISapObject)
            Dim objEnum As IEnumerable
            Dim foundType As System.Type = Nothing
            Dim parentGenerateID As ISupplyParentalId
            Dim needsParentId As INeedIdFromParent
            Dim addObjectPathList As IList(Of String) = message.GetEnumeratedObjectPath(True)

            Dim returnList As List(Of String) = addObjectPathList.ToList
            If returnList.Count > 2 Then
                returnList.RemoveRange(addObjectPathList.Count - 2, 2)
            Else
                returnList.Clear()
                returnList.Add(".")
            End If

            Dim joinedString As String = String.Join("", returnList)
            ' The parent query keeps show-cluster and cluster-changes so hidden or clustered
            ' parents are still found.
            Dim newString As New SapMessage(message.Operation, joinedString, Nothing, Nothing)
            If message.SystemItem_ShowCluster Then
                newString.SystemItem_ShowCluster = True
            End If
            If message.SystemItem_ClusterChanges Then
                newString.SystemItem_ClusterChanges = True
            End If

            selectedObjects = Me.GetSelectedObjects(newString)
            Dim clusterItemLastUpdate As DateTimeOffset


            For Each addObject In selectedObjects
                Dim priObject As ISapObject = addObject.Value
                ' The collection and type come from the last path element; GetListForType sets
                ' foundType only when it finds a match.
                objEnum = Me.GetListForType(addObject.Value, addObjectPathList.Last, foundType)
                constructorParameters = Nothing
                If foundType IsNot Nothing Then
                    ' AttemptCreate builds the object from the message for the found type; Nothing
                    ' means it could not be built.
                    pendingCreateMessageObject = ConstructorParameterMatchList.AttemptCreate(client, message, foundType)

                    ' An object that reports itself illegal to create is discarded here.
                    canMountCheck = TryCast(pendingCreateMessageObject, ICheckCreationLegality)
                    If canMountCheck IsNot Nothing AndAlso Not canMountCheck.CheckLegality Then
                        pendingCreateMessageObject = Nothing
                    End If
                    If pendingCreateMessageObject IsNot Nothing Then

                        ' Only objects whose id is still unset take one, and only from a parent
                        ' able to supply it.
                        needsParentId = TryCast(pendingCreateMessageObject, INeedIdFromParent)
                        If needsParentId IsNot Nothing AndAlso Not needsParentId.IsIdSet Then
                            parentGenerateID = TryCast(priObject, ISupplyParentalId)
                            If parentGenerateID IsNot Nothing Then
                                parentGenerateID.FillId(needsParentId)
                            End If
                        End If
                        messageMounted = False
                        Dim relatedInitSapObject As ISapObject = TryCast(pendingCreateMessageObject, ISapObject)

                        If relatedInitSapObject IsNot Nothing Then

                            Dim getNameList As IList(Of String) = message.GetEnumeratedObjectPath(False)
                            getNameList.Remove(getNameList.Last)
                            getNameList.Add(relatedInitSapObject.GetSapObjectNameWithId)
                            Dim getString As String = String.Join(SapMessage.GetObjectSeparator(), getNameList)
                            Dim mountTestMessage As New SapMessage(SapMessage.Operations.Get, getString, Nothing, Nothing)
                            ' Existence test: a Get at the parent path plus the new object's name
                            ' with id. An empty answer or a single NONE reply means nothing is
                            ' there, and any other answer blocks the create.
                            Dim messageTest As IList(Of SapMessage) = Me.GetObjectValue(client, mountTestMessage)
                            If messageTest.Count = 0 Then
                                'If nothing gets returned from the search, then it is probably not mounted.
                                messageMounted = False
                            ElseIf messageTest.Count = 1 AndAlso String.Equals(messageTest(0).ObjectPath, SapMessage.NONE_OBJECT_PATH, StringComparison.OrdinalIgnoreCase) Then
                                '(Since we are in NONE logic, there's no reason to differentiate between what is returned via an RFS and what is returned by an INDI.)
                                messageMounted = False
                            ElseIf messageTest.Count > 0 AndAlso Not String.Equals(messageTest(0).ObjectPath, SapMessage.NONE_OBJECT_PATH, StringComparison.OrdinalIgnoreCase) Then
                                'There may be something there, so will not overwrite it.
                                messageMounted = True
                            End If

                        End If
                        If Not messageMounted Then
                            ' if lastupdate was sent in with the pending create message, apply it to the pending create message object
                            If Not String.Equals(message.SystemItem_LastUpdate, String.Empty) Then
                                ' A LastUpdate on the request is applied to a cluster item before
                                ' it is added, so its version matches the sender's.
                                testIClusterHide = TryCast(pendingCreateMessageObject, Clustering.IClusterItem)
                                If testIClusterHide IsNot Nothing Then
                                    If SapMessage.TryParseDateTime(message.SystemItem_LastUpdate, True, False, clusterItemLastUpdate) Then
                                        testIClusterHide.ClusterData.LastUpdate = clusterItemLastUpdate
                                    End If
                                End If
                            End If

                            addedObjectPaths = stringText(priObject, objEnum, pendingCreateMessageObject, client, message)

                            returnValue.AddRange(addedObjectPaths)
                        Else
                            ' The duplicate is logged at Info for quiet cluster messages and at
                            ' Debug otherwise.
                            If message.SystemItem_ClusterQuiet Then
                                sm_Logger.Log(LogLevel.Info, "Tried to init an object that already exists:" & message.ObjectPath)
                            Else
                                sm_Logger.Log(LogLevel.Debug, "Tried to init an object that already exists:" & message.ObjectPath)
                            End If

                        End If

                    End If
                End If
            Next
            Return returnValue

        End Function

        ''' <summary>
        ''' Deletes the indexed object at the path. Users below Create get no reply; a path that is
        ''' not indexed, or is a mount entry, gets no reply and no log. An object implementing
        ''' ICustomNuke removes itself. Otherwise the parent is selected and the object is removed
        ''' from its concurrent sub-object lists and, if the parent is a list, from the parent. Any
        ''' successful removal counts, and an Ack is returned when requested; otherwise the failure
        ''' is logged.
        ''' </summary>
        Public Overridable Function NukeObject(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.NukeObject
            If client.Settings.UserSecurity IsNot Nothing AndAlso Not client.Settings.UserSecurity.IsAdmin AndAlso CType(client.Settings.UserSecurity.GetSecurity(message.ObjectPath), SapUserSecurityLevels) < SapUserSecurityLevels.Create Then
                Return New List(Of SapMessage)
            End If

            Dim nukeTarget As Object

            Dim keepFlag As Boolean

            Dim returnValue As IList(Of SapMessage) = New List(Of SapMessage)
            Dim existingObject As LookupPoint = Nothing
            Dim foundLookupPoint As Boolean = Me.m_PathToObjectDictionary.TryGetValue(message.ObjectPath, existingObject)
            If Not foundLookupPoint Then
                existingObject = Nothing
            End If


            If existingObject IsNot Nothing AndAlso existingObject.MountPointPath = String.Empty Then
                nukeTarget = existingObject.LookupObject
                Dim iNuke As ICustomNuke = TryCast(nukeTarget, ICustomNuke)
                If iNuke IsNot Nothing Then
                    keepFlag = iNuke.CustomNuke

                Else

                    ' START MULTIPLECHECK

                    existingObject = Nothing
                    ' Same parent-path derivation as in InitObject.
                    Dim objectPathList As IList(Of String) = message.GetEnumeratedObjectPath(True)
                    Dim controlledObjectPathList As List(Of String) = objectPathList.ToList
                    If controlledObjectPathList.Count > 2 Then
                        controlledObjectPathList.RemoveRange(objectPathList.Count - 2, 2)
                    Else
                        controlledObjectPathList.Clear()
                        controlledObjectPathList.Add(".")

                    End If

                    Dim joinedString As String = String.Join("", controlledObjectPathList)

                    Dim newString As New SapMessage(message.Operation, joinedString, Nothing, Nothing)
                    If message.SystemItem_ShowCluster Then
                        newString.SystemItem_ShowCluster = True
                    End If
                    If message.SystemItem_ClusterChanges Then
                        newString.SystemItem_ClusterChanges = True
                    End If
                    Dim selectedObjects As Dictionary(Of String, ISapObject) = Me.GetSelectedObjects(newString)
                    keepFlag = False
                    For Each addObject In selectedObjects

                        For Each subObjectList In addObject.Value.GetSapSubObjectLists.Values
                            Dim testList As SeltaVo.Collections.Concurrent.IConcurrentCollection = TryCast(subObjectList, SeltaVo.Collections.Concurrent.IConcurrentCollection)
                            If testList IsNot Nothing AndAlso testList.TryRemove(nukeTarget, message) Then
                                keepFlag = True
                            End If
                        Next
                        ' If the nuked object is also in a sapobjectlist off the root, then remove it from there too.
                        Dim rootList As ISapObjectList = TryCast(addObject.Value, ISapObjectList)
                        If rootList IsNot Nothing Then
                            Dim testList As SeltaVo.Collections.Concurrent.IConcurrentCollection = rootList
                            If testList IsNot Nothing AndAlso testList.TryRemove(nukeTarget, message) Then
                                keepFlag = True
                            End If
                        End If
                    Next
                    '  END OF MULTIPLECHECK
                End If

                If keepFlag Then

                    If message.SystemItem_Ack Then
                        Dim retMessage As SapMessage = message.ShallowCopy
                        retMessage.PropertyList.Clear()
                        retMessage.Operation = SapMessage.Operations.Ack
                        retMessage.SystemItem_Ack = False
                        returnValue.Add(retMessage)
                    End If

                Else
                    sm_Logger.Error("Nuke object could not find the item in any of the target's lists.  Nuke failed on " & message.ToMessageString)
                End If
            End If

            Return returnValue


        End Function
        ''' <summary>
        ''' Reconciles a clustered object with a peer's version. If a redirector takes the message,
        ''' processing ends there; otherwise only messages carrying a parseable LastUpdate are
        ''' processed. The local version is found, and if the incoming one is the same or newer the
        ''' local side is brought in line. A SyncLed or removal message deletes the local object
        ''' quietly or refreshes the removal record. Otherwise an existing object is set quietly
        ''' from the message, and a missing one is rebuilt from its constructor.
        ''' </summary>
        Public Overridable Function SyncObjectValue(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.SyncObjectValue
            ' Only admin clients may sync; a client with security settings and no admin rights
            ' gets an empty reply, while clients without security settings proceed.
            If client.Settings.UserSecurity IsNot Nothing AndAlso Not client.Settings.UserSecurity.IsAdmin Then
                Return New List(Of SapMessage)
            End If


            Dim returnMessage As IList(Of SapMessage) = New List(Of SapMessage)
            Dim checkObject As ISapObject
            Dim objectLastUpdate As DateTimeOffset
            Dim processedObjectPath As String
            Dim clusterItem As Clustering.IClusterItem
            Dim constructorProperty As SapMessageProperty = Nothing
            Dim deleteMessage As SapMessage
            Dim getMessage As SapMessage
            Dim redirectors As List(Of ISapRedirector) = Nothing
            Dim removedItem As Clustering.ClusterItemRemoval
            Dim clusterRemoved As Boolean = False

            If Me.IsRedirectObjectPath(message, redirectors) AndAlso redirectors IsNot Nothing AndAlso redirectors.Count > 0 Then
                For Each Redirector In redirectors
                    clusterRemoved = Redirector.RedirectMessage(message, client)
                Next
            End If

            If Not clusterRemoved Then

                Dim localLwcpSysItemList = message.SystemItemList.ToList
                For Each systItem In localLwcpSysItemList
                    If String.Equals(systItem.Type, SapMessageSystemItem.Types.Done, StringComparison.OrdinalIgnoreCase) Then
                        localLwcpSysItemList.Remove(systItem)
                        Exit For
                    End If
                Next
                Dim sendMessage As Boolean = False
                If message.SystemItem_LastUpdate <> String.Empty Then  ' A message with the last update is a sync request, process it.
                    If SapMessage.TryParseDateTime(message.SystemItem_LastUpdate, True, False, objectLastUpdate) Then

                        ' A SyncLed carries freshly synced data; its path is used as is, and an
                        ' existing object there is deleted quietly.
                        If String.Equals(message.Operation, SapMessage.Operations.SyncLed, StringComparison.OrdinalIgnoreCase) Then
                            ' The message is an originating response with the newly synced data.
                            ' just sync it!
                            processedObjectPath = message.ObjectPath
                            sendMessage = True
                        ElseIf message.ObjectPath.IndexOf(SapObject.GetSapObjectNameByType(GetType(Clustering.ClusterItemRemoval)), StringComparison.OrdinalIgnoreCase) > -1 Then 'If this object is a removal object, then get the parent object, send a request for the last update, and do not reply to the sending object.
                            ' A path naming a removal record is reduced to the id of the removed
                            ' object, and a SyncLed with the same LastUpdate is sent to the
                            ' redirectors of that id.
                            processedObjectPath = SapMessageExtensions.GetMessageObjectId(message)

                            sendMessage = True
                            getMessage = New SapMessage(SapMessage.Operations.SyncLed, processedObjectPath, Nothing, Nothing)
                            getMessage.SystemItem_LastUpdate = message.SystemItem_LastUpdate
                            If Me.IsRedirectObjectPath(getMessage, redirectors) AndAlso redirectors IsNot Nothing AndAlso redirectors.Count > 0 Then
                                For Each Redirector In redirectors
                                    clusterRemoved = Redirector.RedirectMessage(getMessage, client)
                                Next
                            End If
                        Else
                            processedObjectPath = message.ObjectPath
                        End If
                        '  Time to get an object or get a removed item
                        checkObject = Nothing
                        removedItem = Nothing

                        Dim foundObjects As Dictionary(Of String, ISapObject) = Me.GetSelectedObjects(New SapMessage(SapMessage.Operations.[Get], processedObjectPath, Nothing, Nothing))
                        Dim objLastUpdate As DateTimeOffset
                        ' The local version is a cluster item's LastUpdate, MaxValue for other
                        ' objects, a removal record's LastUpdate, or MinValue when nothing exists.
                        ' The incoming version acts when the same or later: 10:05 against a local
                        ' 10:00 acts, 09:55 does nothing. A non-cluster object, at MaxValue,
                        ' reacts only to an incoming MaxValue, and a missing object reacts to any
                        ' incoming date.
                        If foundObjects.Count > 0 Then
                            checkObject = foundObjects.First.Value
                            clusterItem = TryCast(checkObject, Clustering.IClusterItem)
                            If clusterItem IsNot Nothing Then
                                objLastUpdate = clusterItem.ClusterData.LastUpdate
                            Else
                                objLastUpdate = DateTimeOffset.MaxValue
                            End If
                        Else
                            removedItem = Me.FindSyncRemoval(message, processedObjectPath)
                            If removedItem IsNot Nothing Then
                                objLastUpdate = removedItem.LastUpdate
                            Else
                                objLastUpdate = DateTimeOffset.MinValue
                            End If
                        End If
                        ' Now, Either checkobject or RemovedItem is holding the value against which we are comparing the update sync message.

                        If objectLastUpdate.CompareTo(objLastUpdate) >= 0 Then
                            '= is still a co-update, but updating from all locations nets a faster sync.

                            If sendMessage Then
                                If checkObject IsNot Nothing Then

                                    ' Sent home quiet with useLocal True and the syncing client as
                                    ' sender.
                                    deleteMessage = New SapMessage(SapMessage.Operations.Del, processedObjectPath, Nothing, Nothing)
                                    deleteMessage.SystemItem_ClusterQuiet = True
                                    Me.OnNeedSendSapMessageHome(deleteMessage, True, client)
                                ElseIf removedItem IsNot Nothing Then

                                    ' THIS CODE SECTION CONTINUES STORING HTE REMOVE ITEMS ON THE SERVER LEVEL.
                                    removedItem.LastUpdate = objectLastUpdate

                                End If


                            ElseIf checkObject IsNot Nothing Then
                                Dim syncSetMessage As SapMessage = message.ShallowCopy()
                                ' Only the first constructor property is removed, and the loop
                                ' exits right after because the list is being enumerated.
                                For Each constructorProp In syncSetMessage.PropertyList
                                    If constructorProp.StartsWith(Clustering.ClusterItemBase.sm_Constructor_Request & "=", StringComparison.OrdinalIgnoreCase) Then
                                        syncSetMessage.PropertyList.Remove(constructorProp)
                                        Exit For
                                    End If
                                Next
                                ' For NumericMemorySlot paths, the first Increment and the first
                                ' Decrement property are removed the same way before the set is
                                ' sent.
                                If syncSetMessage.ObjectPath.IndexOf(".NumericMemorySlot#", 0, StringComparison.OrdinalIgnoreCase) > -1 Then

                                    For Each incprop In syncSetMessage.PropertyList
                                        If incprop.StartsWith("Increment=", StringComparison.OrdinalIgnoreCase) Then
                                            syncSetMessage.PropertyList.Remove(incprop)
                                            Exit For
                                        End If
                                    Next
                                    For Each decrement In syncSetMessage.PropertyList
                                        If decrement.StartsWith("Decrement=", StringComparison.OrdinalIgnoreCase) Then
                                            syncSetMessage.PropertyList.Remove(decrement)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Sent home as a quiet Set with useLocal True.
                                syncSetMessage.SystemItem_ClusterQuiet = True
                                syncSetMessage.Operation = SapMessage.Operations.[Set]
                                Me.OnNeedSendSapMessageHome(syncSetMessage, True, client)
                            ElseIf message.TryGetProperty(Clustering.ClusterItemBase.sm_Constructor_Request, constructorProperty) Then
                                Dim leftover As ParsingLeftover = Nothing
                                ' The constructor property holds message text; a CR LF completes
                                ' the last message for ParseMultiple.
                                Dim objectList As List(Of SapMessage) = SapMessage.ParseMultiple(constructorProperty.Value & ControlChars.CrLf, leftover)
                                For Each addmes In objectList
                                    If addmes IsNot Nothing Then
                                        addmes.SystemItem_ClusterQuiet = True

                                        ' DeviceEmulators#0.X#1.Y#2 becomes X#1.Y#2; a path of two
                                        ' elements or fewer keeps its prefix.
                                        If addmes.ObjectPath.StartsWith("DeviceEmulators#0.", StringComparison.OrdinalIgnoreCase) Then
                                            Dim tempList As IList(Of String) = addmes.GetEnumeratedObjectPath(False)
                                            If tempList.Count > 2 Then
                                                tempList.RemoveAt(0)
                                                processedObjectPath = String.Join(SapMessage.GetObjectSeparator(), tempList)
                                                addmes.ObjectPath = processedObjectPath

                                            End If

                                        End If
                                        Me.OnNeedSendSapMessageHome(addmes, True, client)
                                    End If

                                Next
                                ' The sender gets a SyncNew at the original path after the
                                ' constructor messages are sent home.
                                returnMessage.Add(New SapMessage(SapMessage.Operations.SyncNew, message.ObjectPath, Nothing, Nothing))

                            End If

                        End If


                    End If
                End If
            End If
            Return returnMessage

        End Function

        ''' <summary>
        ''' Adds a subscription unless an equivalent one exists, comparing stripped forms without
        ''' case; an existing one makes the call return nothing. With the Indi flag, current values
        ''' come back at once through GetObjectValue. When MaxDepth goes deeper, the subscription is
        ''' passed down with MaxDepth one lower. From the root it goes to each member redirector and
        ''' each redirector in member lists. A single-element path naming a redirector list sends it
        ''' to the redirectors of each listed child.
        ''' </summary>
        Public Overridable Function SubscribeToObject(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.SubscribeToObject
            ' The ExtraOps with the modifiers are going to need to be overridable functions so that subclasses can exchange a SapList for a CSapObjectList to precisely control them.
            Dim testObject As SapMessage = message
            Dim includeChildren As Boolean = True

            Dim returnMessages As List(Of SapMessage) = New List(Of SapMessage)

            Dim testMaxdepth As ILwcpMessageSystemItem = testObject.GetSystemItemByName(SapMessageSystemItem.Types.MaxDepth)
            includeChildren = True

            Dim strippedmessageText As String = testObject.StripForSubscriptionAddRemoveComparison
            For Each subscriptionItem As SapMessage In client.Settings.Subscriptions
                If String.Equals(subscriptionItem.StripForSubscriptionAddRemoveComparison, strippedmessageText, StringComparison.OrdinalIgnoreCase) Then
                    includeChildren = False
                End If
            Next

            If includeChildren Then
                ' Subscriptions is keyed by the message itself, with no value.
                client.Settings.Subscriptions.TryAdd(testObject, Nothing)
                sm_Logger.Log(LogLevel.Trace, "Adding Subscription: {0} to Client: {1}", testObject.ToString, client.GetRemoteEndpointUri)

                ' Do a direct get here and join the values into the returnList

                If message.SystemItem_Indi Then
                    Dim genValues As IList(Of SapMessage) = Me.GetObjectValue(client, message)
                    If genValues IsNot Nothing AndAlso genValues.Count > 0 Then
                        returnMessages.AddRange(genValues)
                    End If
                End If

                ' MaxDepth -1 passes the subscription down without limit; a value n above 0 passes
                ' n - 1.
                If message.SystemItem_MaxDepth = -1 OrElse message.SystemItem_MaxDepth > 0 Then

                    If message.ObjectPath = SapMessage.GetObjectSeparator() Then
                        Dim nestMessage As SapMessage
                        nestMessage = message.ShallowCopy
                        If nestMessage.SystemItem_MaxDepth > 0 Then
                            nestMessage.SystemItem_MaxDepth -= 1
                        End If

                        For Each childsapItem As IManager In Me
                            Dim childRedirector As ISapRedirector
                            childRedirector = TryCast(childsapItem, ISapRedirector)
                            If childRedirector IsNot Nothing Then
                                includeChildren = childRedirector.RedirectMessage(nestMessage, client)
                            Else
                                Dim testList As ISapRedirectorList

                                testList = TryCast(childsapItem, ISapRedirectorList)

                                If testList IsNot Nothing Then
                                    For Each redirector As ISapRedirector In testList
                                        includeChildren = redirector.RedirectMessage(nestMessage, client)
                                    Next
                                End If
                            End If
                        Next
                    Else
                        Dim objectPathList As IList(Of String)
                        objectPathList = message.GetEnumeratedObjectPath(False)

                        If objectPathList.Count = 1 AndAlso Me.IsRedirectObjectList(message) Then
                            Dim newMessage As SapMessage = message.ShallowCopy
                            If Not newMessage.ObjectPath.EndsWith(SapMessage.GetObjectSeparator) Then
                                newMessage.ObjectPath &= SapMessage.GetObjectSeparator()
                            End If
                            ' The trailing separator makes GetObjectValue list the list's children
                            ' as bare paths.
                            Dim redirectMessages As IList(Of SapMessage) = Me.GetObjectValue(client, newMessage)

                            For Each foundMessage In redirectMessages
                                objectPathList = foundMessage.GetEnumeratedObjectPath(False)
                                ' Only replies whose last element carries an id are children;
                                ' others, such as NONE, are skipped.
                                If objectPathList.Last.Contains(LwcpMessageBase.GetIdSeparator) Then
                                    Dim nestMessage As SapMessage
                                    nestMessage = message.ShallowCopy
                                    If nestMessage.SystemItem_MaxDepth > 0 Then
                                        nestMessage.SystemItem_MaxDepth -= 1
                                    End If
                                    nestMessage.ObjectPath = foundMessage.ObjectPath
                                    Dim foundRedirectors As List(Of ISapRedirector) = Nothing
                                    If Me.IsRedirectObjectPath(nestMessage, foundRedirectors) AndAlso foundRedirectors IsNot Nothing AndAlso foundRedirectors.Count > 0 Then
                                        For Each foundRedirector In foundRedirectors
                                            includeChildren = foundRedirector.RedirectMessage(nestMessage, client)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Else
                sm_Logger.Log(LogLevel.Trace, "Subscription not Added: {0} to Client: {1}", testObject.ToString, client.GetRemoteEndpointUri)
            End If
            Return returnMessages

        End Function


        ''' <summary>
        ''' Removes the stored subscription equivalent to the message, comparing stripped forms
        ''' without case, so the stored instance goes even if the request differs in unstripped
        ''' details. The path all first removes every other subscription. When MaxDepth goes deeper,
        ''' the removal is passed down as in SubscribeToObject, except that from the root only
        ''' direct member redirectors are told.
        ''' </summary>
        Public Overridable Function UnSubscribeFromObject(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.UnSubscribeFromObject
            Dim returnMessages As IList(Of SapMessage) = New List(Of SapMessage)

            If message.ObjectPath.ToLowerInvariant = "all" Then
                Me.UnsubscribeAll(client)
            End If


            Dim objectToRemove As SapMessage = message

            Dim testString As String = objectToRemove.StripForSubscriptionAddRemoveComparison
            Dim includeChildren As Boolean
            For Each subscriptionItem As SapMessage In client.Settings.Subscriptions
                If String.Equals(subscriptionItem.StripForSubscriptionAddRemoveComparison, testString, StringComparison.OrdinalIgnoreCase) Then
                    objectToRemove = subscriptionItem
                    Exit For
                End If
            Next

            If objectToRemove IsNot Nothing Then
                client.Settings.Subscriptions.TryRemove(objectToRemove, Nothing)
                sm_Logger.Log(LogLevel.Trace, "Subscription is Removed: {0} to Client: {1}", objectToRemove, client.GetRemoteEndpointUri)
                If message.SystemItem_MaxDepth = -1 OrElse message.SystemItem_MaxDepth > 0 Then

                    If message.ObjectPath = SapMessage.GetObjectSeparator() Then
                        Dim nestMessage As SapMessage
                        nestMessage = message.ShallowCopy
                        If nestMessage.SystemItem_MaxDepth > 0 Then
                            nestMessage.SystemItem_MaxDepth -= 1
                        End If

                        For Each childsapItem As IManager In Me
                            Dim childRedirector As ISapRedirector
                            childRedirector = TryCast(childsapItem, ISapRedirector)
                            If childRedirector IsNot Nothing Then
                                includeChildren = childRedirector.RedirectMessage(nestMessage, client)
                            End If
                        Next
                    Else
                        Dim objectPathList As IList(Of String)
                        objectPathList = message.GetEnumeratedObjectPath(False)

                        If objectPathList.Count = 1 AndAlso Me.IsRedirectObjectList(message) Then
                            Dim newMessage As SapMessage = message.ShallowCopy
                            If Not newMessage.ObjectPath.EndsWith(SapMessage.GetObjectSeparator) Then
                                newMessage.ObjectPath &= SapMessage.GetObjectSeparator()
                            End If
                            Dim redirectMessages As IList(Of SapMessage) = Me.GetObjectValue(client, newMessage)

                            For Each foundMessage In redirectMessages
                                objectPathList = foundMessage.GetEnumeratedObjectPath(False)
                                If objectPathList.Last.Contains(LwcpMessageBase.GetIdSeparator) Then
                                    Dim nestMessage As SapMessage
                                    nestMessage = message.ShallowCopy
                                    If nestMessage.SystemItem_MaxDepth > 0 Then
                                        nestMessage.SystemItem_MaxDepth -= 1
                                    End If
                                    nestMessage.ObjectPath = foundMessage.ObjectPath
                                    Dim foundRedirectors As List(Of ISapRedirector) = Nothing
                                    If Me.IsRedirectObjectPath(nestMessage, foundRedirectors) AndAlso foundRedirectors IsNot Nothing AndAlso foundRedirectors.Count > 0 Then
                                        For Each foundRedirector In foundRedirectors
                                            includeChildren = foundRedirector.RedirectMessage(nestMessage, client)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            Else
                sm_Logger.Log(LogLevel.Trace, "Subscription not found : {0} in Client: {1}", message.ToMessageString, client.GetRemoteEndpointUri)
            End If

            Return returnMessages
        End Function
        ''' <summary>
        ''' Format requests are Rfs messages, which GetObjectValue answers with Sfr replies built
        ''' from property metadata.
        ''' </summary>
        Public Overridable Function RequestPropertyFormats(client As ISapClient, message As SapMessage) As IList(Of SapMessage) Implements ISapRoot.RequestPropertyFormats
            Return Me.GetObjectValue(client, message)
        End Function
        ''' <summary>
        ''' With disposing set, clears the index, disposes every disposable member and clears the
        ''' member list through SilentClear; without it, only the flag is set.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

            Dim disp As IDisposable
            If Not Me.disposedValue Then
                If disposing Then
                    Me.m_PathToObjectDictionary.Clear()
                    For Each sapObjectItem In Me
                        Dim disposeItem As Object = sapObjectItem
                        If TypeOf disposeItem Is IDisposable Then
                            disp = CType(disposeItem, IDisposable)
                            disp.Dispose()
                        End If
                    Next

                    Me.SilentClear()
                End If

            End If

            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Runs the managed cleanup and then suppresses finalization for this instance.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)


        End Sub

        ' message container properties determine what the property says, not what the object says. May need to fix this later.
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            ' set value, if successfule return true
            Dim retVal As Boolean = False
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)
            Dim returnValue As New List(Of String)
            If retVal Then returnValue.Add(PropertyName)
            Return returnValue
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Return MyBase.GetPropertyValueByName(propertyName)

        End Function

    End Class


End Namespace
