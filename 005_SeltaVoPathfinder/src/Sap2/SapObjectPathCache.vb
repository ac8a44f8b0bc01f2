' Keeps, for each full object path string, the entries that record which parent object the path
' was resolved against, which objects that resolution produced and which settings it used, plus a
' reverse index from each of those objects to the paths it appears in. AddLookup stores an entry
' under its path and indexes its objects, and the removal methods undo both maps together.
' RemoveObjectFromCache uses the reverse index to drop every entry that touches one object. A
' worker thread started by the constructor re-resolves one cached path per pass, at most every
' five seconds, and evicts entries whose result has changed; Dispose stops that thread.
Imports System.Threading
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Collections.Concurrent.Adapters.Reflection
Imports SeltaVo.Pathfinder.Lwcp
Namespace Sap2
  Public Class SapObjectPathCache
    Implements IDisposable
    ''' <summary>
    ''' Thread objects are foreground by default, so this worker keeps the process alive until
    ''' Dispose sets the abort flag and wakes it.
    ''' </summary>
    Private m_CacheGarbageCollectionThread As New Thread(AddressOf CacheGarbageCollector)
    ''' <summary>
    ''' Paces the worker: each pass waits on it for up to five seconds, and Dispose signals it to
    ''' cut that wait short.
    ''' </summary>
    Private m_CacheGarbageResetEvent As New AutoResetEvent(False)
    Private m_CacheGarbageCollectorAbort As Boolean = False
    ''' <summary>
    ''' Reverse index from an object to the path strings of every entry holding it as parent or
    ''' inside its object path; keys are matched with the objects' own Equals and GetHashCode.
    ''' </summary>
    Private m_ObjectIndex As New ConcurrentDictionary(Of Object, ConcurrentBindingCollection(Of String))
    ''' <summary>
    ''' Primary map from a full path string to all entries cached under it; lookups under one path
    ''' tell entries apart by the reference identity of their parent object.
    ''' </summary>
    Private m_Lookup As New ConcurrentDictionary(Of String, ConcurrentBindingCollection(Of LookupEntry))
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapObjectPathCache).FullName)

    Public Sub New()
      m_CacheGarbageCollectionThread.Start()
    End Sub
    ''' <summary>
    ''' TryGetValue handles an object that is already indexed, and GetOrAdd covers the race where
    ''' another thread inserts the same key between that check and the add.
    ''' </summary>
    Private Sub AddToObjectCache(ByVal objectToAdd As Object, ByVal path As String)

      Dim list As ConcurrentBindingCollection(Of String) = Nothing

      If (m_ObjectIndex.TryGetValue(objectToAdd, list)) Then
        list.TryAdd(path)
        If (sm_Logger.IsEnabled(NLog.LogLevel.Trace)) Then sm_Logger.Log(NLog.LogLevel.Trace, "Added Object Cache item " & path & "  Cache Count=" & m_ObjectIndex.Count & "Sub Cache Count=" & list.Count)
      Else
        list = m_ObjectIndex.GetOrAdd(objectToAdd, Function(key) New ConcurrentBindingCollection(Of String))
        list.TryAdd(path)
        sm_Logger.Log(NLog.LogLevel.Trace, "Added Object Cache item " & path & "  Cache Count=" & m_ObjectIndex.Count)
      End If

    End Sub
    ''' <summary>
    ''' Indexes the entry's parent and every object in every list of its object path under the same
    ''' path string, so RemoveObjectFromCache can later reach the entry from any of them.
    ''' </summary>
    Private Sub AddToObjectCache(ByVal lookup As LookupEntry, ByVal path As String)
      If (lookup.ParentObject IsNot Nothing) Then
        AddToObjectCache(lookup.ParentObject, path)
      End If
      For Each pathObjects As List(Of Object) In lookup.ObjectPath.Values
        For Each objectToAdd As Object In pathObjects
          AddToObjectCache(objectToAdd, path)
        Next
      Next
    End Sub
    ''' <summary>
    ''' Drops one path from an object's list and removes the object's key once the list is empty, so
    ''' the index holds no objects without paths.
    ''' </summary>
    Private Sub RemoveFromObjectCache(ByVal objectToRemove As Object, ByVal path As String)

      Dim list As ConcurrentBindingCollection(Of String) = Nothing
      Dim blankList As ConcurrentBindingCollection(Of String) = Nothing

      If (m_ObjectIndex.TryGetValue(objectToRemove, list)) Then
        list.TryRemove(path)
        If list.Count = 0 Then
          m_ObjectIndex.TryRemove(objectToRemove, blankList)
        End If
      End If

    End Sub
    ''' <summary>
    ''' Walks the same parent and object-path objects as the entry-level AddToObjectCache, so both
    ''' maps stay consistent.
    ''' </summary>
    Private Sub RemoveFromObjectCache(ByVal lookup As LookupEntry, ByVal path As String)
      If (lookup.ParentObject IsNot Nothing) Then
        RemoveFromObjectCache(lookup.ParentObject, path)
      End If
      For Each pathObjects As List(Of Object) In lookup.ObjectPath.Values
        For Each objectToRemove As Object In pathObjects
          RemoveFromObjectCache(objectToRemove, path)
        Next
      Next
    End Sub
    ''' <summary>
    ''' Returns the live index collection for the object, or a new empty one when the object is not
    ''' indexed, so callers can iterate without a null check.
    ''' </summary>
    Private Function GetObjectPathList(ByVal objectToSearch As Object) As IConcurrentCollection(Of String)

      Dim result As IConcurrentCollection(Of String)
      Dim list As ConcurrentBindingCollection(Of String) = Nothing

      If (m_ObjectIndex.TryGetValue(objectToSearch, list)) Then
        result = list
      Else
        result = New ConcurrentBindingCollection(Of String)
      End If

      Return result

    End Function
    ''' <summary>
    ''' Each pass checks every entry under one path, then advances a round-robin index.
    ''' </summary>
    Private Sub CacheGarbageCollector()

      ' The static local persists across passes: with three paths it visits index 0, 1, 2, then 3
      ' exceeds Count - 1 and resets to 0. The index still rises while the map is empty and is
      ' reset once it exceeds the count.
      Static currentItemIndex As Integer = 0

      Do

        Dim objectPathPair As KeyValuePair(Of String, ConcurrentBindingCollection(Of LookupEntry))
        Dim currentObjectPath As String = String.Empty
        Dim currentLookupList As List(Of LookupEntry) = Nothing
        Dim invalidLookups As New List(Of LookupEntry)

        ' Any exception in a pass is logged as a warning, so the worker keeps running.
        Try
        If m_Lookup.Count > 0 Then
          If currentItemIndex > m_Lookup.Count - 1 Then currentItemIndex = 0

          ' ElementAt walks the dictionary's enumeration to the index; ToList copies the entries
          ' so the checks below iterate a list that other threads do not modify.
          objectPathPair = m_Lookup.ElementAt(currentItemIndex)
          currentObjectPath = objectPathPair.Key
          currentLookupList = objectPathPair.Value.ToList
        End If


        If Not (currentLookupList Is Nothing) AndAlso currentObjectPath <> String.Empty Then
          For Each currentLookup In currentLookupList

            ' An entry is stale when resolving its path from its parent with its settings no
            ' longer gives the same objects.
            If Not DoesCacheMatchActual(currentObjectPath, currentLookup.ParentObject, currentLookup.ClientSettings) Then
              invalidLookups.Add(currentLookup)
            End If

          Next

          ' Removal runs after the scan over the copy, and removes every entry under this path
          ' with that parent.
          For Each invalidLookup In invalidLookups
            RemoveObjectPathFromCache(currentObjectPath, invalidLookup.ParentObject)
          Next
        End If
        Catch ex As Exception
          sm_Logger.Log(NLog.LogLevel.Warn, "Sap cache check failed: " & ex.Message)
        End Try

        If sm_Logger.IsEnabled(NLog.LogLevel.Trace) Then sm_Logger.Log(NLog.LogLevel.Trace, ".{0} Tested SapObject Cache Item (index: {1}) ", New StackTrace(0, False).GetFrame(0).GetMethod.Name, currentItemIndex)

        currentItemIndex += 1

        ' The wait is skipped once the abort flag is set, so the loop ends without another delay.
        If Not m_CacheGarbageCollectorAbort Then m_CacheGarbageResetEvent.WaitOne(5000)

      Loop Until m_CacheGarbageCollectorAbort
      ' Closed here, by the only thread that waits on it, after the loop has ended.
      m_CacheGarbageResetEvent.Close()
    End Sub
    Public Function ContainsPath(ByVal path As String) As Boolean
      Return m_Lookup.ContainsKey(path)
    End Function
    ''' <summary>
    ''' Returns a copy, or an empty list for an unknown path, so changes to the result do not touch
    ''' the cache.
    ''' </summary>
    Public Function GetLookupListByPath(ByVal path As String) As List(Of LookupEntry)
      Dim result As New List(Of LookupEntry)
      If (m_Lookup.ContainsKey(path)) Then
        result = m_Lookup(path).ToList
      End If
      Return result

    End Function
    ''' <summary>
    ''' Picks the first entry under the path whose parent is the same reference as the argument;
    ''' returns Nothing when the path or the parent is not found.
    ''' </summary>
    Public Function GetLookupByPath(ByVal path As String, ByVal parentObject As Object) As LookupEntry

      Dim result As LookupEntry = Nothing
      Dim searchList As List(Of LookupEntry)

      If (m_Lookup.ContainsKey(path)) Then
        searchList = m_Lookup(path).ToList
        For Each check In searchList
          If check.ParentObject Is parentObject Then
            result = check
            Exit For
          End If
        Next
      End If

      Return result

    End Function
    ''' <summary>
    ''' Uses the reverse index to find each path that involves the object, then removes every entry
    ''' under that path with the matching parent. Targets are collected first, so the index
    ''' collections are not changed while they are being enumerated.
    ''' </summary>
    Public Sub RemoveObjectFromCache(ByVal removeObject As Object)
      Dim targetRemovalList As New Dictionary(Of String, LookupEntry)
      For Each targetCachePath In GetObjectPathList(removeObject)
        Dim targetLookupList As ConcurrentBindingCollection(Of LookupEntry) = Nothing
        m_Lookup.TryGetValue(targetCachePath, targetLookupList)
        If Not targetLookupList Is Nothing Then
          For Each targetLookup As LookupEntry In targetLookupList
            If targetLookup.ParentObject Is removeObject Then
              ' Keyed by path, so at most one target per path is kept; its parent then drives
              ' removal of every same-parent entry under that path.
              If Not targetRemovalList.ContainsKey(targetCachePath) Then
                targetRemovalList.Add(targetCachePath, targetLookup)
              End If
            Else
              ' Entries whose parent is another object still qualify if any list in their object
              ' path holds this object.
              For Each targetList In targetLookup.ObjectPath.Values
                If targetList.Contains(removeObject) AndAlso Not targetRemovalList.ContainsKey(targetCachePath) Then
                  targetRemovalList.Add(targetCachePath, targetLookup)
                End If
              Next
            End If
          Next
        End If
      Next
      For Each target In targetRemovalList
        RemoveObjectPathFromCache(target.Key, target.Value.ParentObject)
      Next
    End Sub

    ''' <summary>
    ''' Joins the segments with no separator, so {"A", "B"} becomes "AB"; an empty list makes
    ''' Aggregate throw InvalidOperationException.
    ''' </summary>
    Public Sub RemoveObjectPathFromCache(ByVal fullObjectPath As IList(Of String), ByVal parentObject As Object)
      RemoveObjectPathFromCache(fullObjectPath.Aggregate(Function(pathA, pathB) pathA & pathB), parentObject)
    End Sub
    ''' <summary>
    ''' Matches entries by parent reference and collects them before removing any, then removes each
    ''' one from the path's collection and from the reverse index.
    ''' </summary>
    Public Sub RemoveObjectPathFromCache(ByVal fullObjectPath As String, ByVal parentObject As Object)
      Dim removeList As New List(Of String)
      If (m_Lookup.ContainsKey(fullObjectPath)) Then
        Dim objectList As ConcurrentBindingCollection(Of LookupEntry) = m_Lookup(fullObjectPath)
        Dim searchResults As New List(Of LookupEntry)
        For Each check As LookupEntry In objectList
          If check.ParentObject Is parentObject Then
            searchResults.Add(check)
          End If
        Next
        For Each result As LookupEntry In searchResults
          Try
            m_Lookup(fullObjectPath).TryRemove(result)
            RemoveFromObjectCache(result, fullObjectPath)
            If sm_Logger.IsEnabled(NLog.LogLevel.Trace) Then sm_Logger.Log(NLog.LogLevel.Trace, "Tested Removed Sap Cache Item - " & fullObjectPath & "  parent= " & parentObject.GetType.Name)
          Catch ex As Exception
            If sm_Logger.IsEnabled(NLog.LogLevel.Trace) Then sm_Logger.Log(NLog.LogLevel.Trace, "Could not remove Cache Path", fullObjectPath)
          End Try
        Next

        ' Once the path has no entries left, its key is dropped too, so ContainsPath then reports
        ' False for it.
        If (m_Lookup(fullObjectPath).Count = 0) Then
          removeList.Add(fullObjectPath)
        End If

      End If
      For Each removeItem In removeList
        Dim removalResult As ConcurrentBindingCollection(Of LookupEntry) = Nothing
        m_Lookup.TryRemove(removeItem, removalResult)
      Next

    End Sub
    ''' <summary>
    ''' Stores a new entry under the path, creating the path's collection on first use, then indexes
    ''' every object the entry holds. Cloning means later edits by the caller to the dictionary or
    ''' its lists do not alter the cached entry.
    ''' </summary>
    Public Sub AddLookup(ByVal fullPathToMatch As String, ByVal parentObject As Object, ByVal objectPath As Dictionary(Of String, List(Of Object)), ByVal clientSettings As SapProtocolSettings)

      Dim clonedPath As Dictionary(Of String, List(Of Object)) = CloneObjectPath(objectPath)
      Dim lookup As New LookupEntry(parentObject, clonedPath, clientSettings)

      Dim lookupList As ConcurrentBindingCollection(Of LookupEntry) = m_Lookup.GetOrAdd(fullPathToMatch, Function(key) New ConcurrentBindingCollection(Of LookupEntry))
      lookupList.Add(lookup)
      AddToObjectCache(lookup, fullPathToMatch)

      If sm_Logger.IsEnabled(NLog.LogLevel.Trace) Then sm_Logger.Log(NLog.LogLevel.Trace, "Added Sap Cache item " & fullPathToMatch & "  Cache Count=" & m_Lookup.Count)

    End Sub

    ''' <summary>
    ''' Resolves the path from the parent twice, once with both flags False and once with both True.
    ''' Returns True only when both results have the same count, the same key at each position and,
    ''' for each key, lists of equal length holding the same references in the same order.
    ''' </summary>
    Private Shared Function DoesCacheMatchActual(ByVal fullObjectPath As IList(Of String), ByVal parentObject As Object, ByVal clientSettings As SapProtocolSettings) As Boolean

      Dim result As Boolean = True

      ' Example: [a, b] against [a, b] gives True, while [a, b] against [b, a] or against [a]
      ' gives False. IsNot compares references, so equal but distinct objects count as different.
      Dim valuesToTest As Func(Of List(Of Object), List(Of Object), Boolean) = Function(listA, listB)
                                                                                 Dim result2 As Boolean = True
                                                                                 If listA.Count = listB.Count Then
                                                                                   Dim index As Integer = 0
                                                                                   For Each check In listA
                                                                                     If check IsNot listB(index) Then
                                                                                       result2 = False
                                                                                       Exit For
                                                                                     End If
                                                                                     index += 1
                                                                                   Next
                                                                                 Else
                                                                                   result2 = False
                                                                                 End If
                                                                                 Return result2
                                                                               End Function

      Dim objectFromMatch As Dictionary(Of String, List(Of Object))
      Dim objectFromCache As Dictionary(Of String, List(Of Object))
      Dim sapInfo As SapObjectInfo = SapObjectInfo.GetSapObjectInfo(parentObject)
      objectFromMatch = SapObjectInfo.GetObjectsByPath(sapInfo, clientSettings, parentObject, fullObjectPath, False, False)
      objectFromCache = SapObjectInfo.GetObjectsByPath(sapInfo, clientSettings, parentObject, fullObjectPath, True, True)
      ' Keys are compared by position in enumeration order, not looked up by name.
      If objectFromMatch.Count = objectFromCache.Count Then
        Dim indexB As Integer = 0
        For Each matchPathPair In objectFromMatch
          If matchPathPair.Key = objectFromCache.Keys(indexB) Then
            If Not valuesToTest(matchPathPair.Value, objectFromCache.Values(indexB)) Then
              result = False
            End If
          Else
            result = False
          End If
          If Not result Then Exit For
          indexB += 1
        Next
      Else
        result = False
      End If

      Return result

    End Function
    Private Shared Function DoesCacheMatchActual(ByVal sapMessage As SapMessage, ByVal sapObject As Object, ByVal clientSettings As SapProtocolSettings) As Boolean

      ' Compares through the message's enumerated object path.
      Return DoesCacheMatchActual(sapMessage.GetEnumeratedObjectPath(True), sapObject, clientSettings)

    End Function
    Private Shared Function DoesCacheMatchActual(ByVal fullObjectPath As String, ByVal sapObject As Object, ByVal clientSettings As SapProtocolSettings) As Boolean

      ' Wraps the path string in an Indi message only to obtain its enumerated path for the
      ' comparison.
      Return DoesCacheMatchActual(New SapMessage(SapMessage.Operations.Indi, fullObjectPath, Nothing, Nothing), sapObject, clientSettings)

    End Function
    ''' <summary>
    ''' Copies the dictionary and each list, but the objects inside are shared with the source.
    ''' </summary>
    Public Shared Function CloneObjectPath(ByVal path As Dictionary(Of String, List(Of Object))) As Dictionary(Of String, List(Of Object))

      Dim newPath As New Dictionary(Of String, List(Of Object))

      For Each objectPathLine In path
        Dim newLine As New List(Of Object)
        For Each objectPathItem In objectPathLine.Value
          newLine.Add(objectPathItem)
        Next
        newPath.Add(objectPathLine.Key, newLine)
      Next

      Return newPath

    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      ' Guarded by disposedValue, so repeat calls do nothing; a call with disposing False only
      ' marks the instance disposed and leaves the worker running.
      If Not Me.disposedValue Then
        If disposing Then
          'stop gc thread; the thread closes the event once it sees the flag, so Set comes first
          m_CacheGarbageResetEvent.Set()
          m_CacheGarbageCollectorAbort = True
        End If
      End If
      Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' One cached resolution: the parent it started from, the objects found per path key and the
    ''' settings used, which the worker reuses to check it again.
    ''' </summary>
    Public NotInheritable Class LookupEntry
      Public Property ParentObject As Object
      Public Property ObjectPath As Dictionary(Of String, List(Of Object))
      Public Property ClientSettings As SapProtocolSettings

      ''' <summary>
      ''' No parent, an empty object path and settings built from empty strings and a single default
      ''' message.
      ''' </summary>
      Public Sub New()

        Me.ParentObject = Nothing
        Me.ObjectPath = New Dictionary(Of String, List(Of Object))
        Me.ClientSettings = New SapProtocolSettings(False, String.Empty, String.Empty, String.Empty, {New SapMessage})

      End Sub
      Public Sub New(ByVal parentObject As Object, ByVal objectPath As Dictionary(Of String, List(Of Object)), ByVal clientSettings As SapProtocolSettings)

        Me.ParentObject = parentObject
        Me.ObjectPath = objectPath
        Me.ClientSettings = clientSettings

      End Sub
    End Class
  End Class
End Namespace
