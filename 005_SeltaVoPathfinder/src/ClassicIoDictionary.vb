' Maps a router, classic I/O name and direction to an object path in a thread-safe,
' case-insensitive dictionary. ClassicIdAdded or ClassicIdRemoved is raised only after an entry is
' actually added or removed. Every public method builds its key through generateKey, so lookups,
' adds and removes agree on the key text. TryRemoveByRouter rebuilds the parts of each matching
' key and removes through TryRemove, so those removals raise events too.
Imports System.Collections.Concurrent
Public Class ClassicIoDictionary
    Private cm_ClassicIoDictionary As ConcurrentDictionary(Of String, String)

    Public Event ClassicIdAdded As EventHandler(Of ClassicIdAddedRemovedEventArgs)
    Public Event ClassicIdRemoved As EventHandler(Of ClassicIdAddedRemovedEventArgs)

    'Fires when a new Class Id gets added
    Private Sub OnClassicIdAdded(router As String, classicIo As String, isDest As Boolean, objecPath As String)
        OnClassicIdAdded(New ClassicIdAddedRemovedEventArgs(router, classicIo, isDest, objecPath))

    End Sub

    Private Sub OnClassicIdRemoved(router As String, classicIo As String, isDest As Boolean, objecPath As String)
        OnClassicIdRemoved(New ClassicIdAddedRemovedEventArgs(router, classicIo, isDest, objecPath))
    End Sub
    'Fires when a new Class Id gets added
    Private Sub OnClassicIdAdded(added As ClassicIdAddedRemovedEventArgs)
        RaiseEvent ClassicIdAdded(Me, added)
    End Sub

    Private Sub OnClassicIdRemoved(removed As ClassicIdAddedRemovedEventArgs)
        RaiseEvent ClassicIdRemoved(Me, removed)
    End Sub

    Public Sub New()
        cm_ClassicIoDictionary = New ConcurrentDictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Builds keys such as "R1_SRC_IN2" or "R1_DST_OUT3". Router and classicIo must not be Nothing,
    ''' because ToString is called on them.
    ''' </summary>
    Private Function generateKey(router As String, classicIo As String, isDest As Boolean) As String
        If isDest Then
            Return String.Format("{0}_DST_{1}", router.ToString(), classicIo.ToString())
        Else
            Return String.Format("{0}_SRC_{1}", router.ToString(), classicIo.ToString())
        End If
    End Function

    Public Function Contains(router As String, classicIo As String, isDest As Boolean) As Boolean
        Return cm_ClassicIoDictionary.ContainsKey(generateKey(router, classicIo, isDest))
    End Function

    Public Function GetItem(router As String, classicIo As String, isDest As Boolean) As String
        Dim value As String = String.Empty
        ' A missing key yields String.Empty, which a caller cannot tell apart from a stored empty
        ' path.
        If Not cm_ClassicIoDictionary.TryGetValue(generateKey(router, classicIo, isDest), value) Then
            value = String.Empty
        End If
        Return value
    End Function

    Public Sub TryAdd(router As String, classicIo As String, isDest As Boolean, objectPath As String)
        ' A duplicate key keeps the first path and raises no event.
        If cm_ClassicIoDictionary.TryAdd(generateKey(router, classicIo, isDest), objectPath) Then
            OnClassicIdAdded(router, classicIo, isDest, objectPath)
        End If
    End Sub

    Public Sub TryRemove(router As String, classicIo As String, isDest As Boolean)
        Dim storedObjectPath As String = String.Empty
        ' The event carries the path that was stored, since the caller supplies none.
        If cm_ClassicIoDictionary.TryRemove(generateKey(router, classicIo, isDest), storedObjectPath) Then
            OnClassicIdRemoved(router, classicIo, isDest, storedObjectPath)
        End If
    End Sub

    Public Sub TryRemoveByRouter(router As String)
        ' ToList takes a snapshot, so entries can be removed while looping.
        For Each classicIo As KeyValuePair(Of String, String) In cm_ClassicIoDictionary.ToList()
            If classicIo.Key.StartsWith(router + "_", System.StringComparison.OrdinalIgnoreCase) Then
                ' Splitting into at most three parts keeps underscores inside the I/O name:
                ' "R1_SRC_IN_2" gives R1, SRC and IN_2, which TryRemove turns back into the same
                ' key.
                Dim parts As String() = classicIo.Key.Split(New Char() {"_"c}, 3)
                If parts.Length = 3 Then
                    If parts(1) = "SRC" Then
                        TryRemove(parts(0), parts(2), False)
                    ElseIf parts(1) = "DST" Then
                        TryRemove(parts(0), parts(2), True)
                    End If
                End If
            End If
        Next
    End Sub
End Class
