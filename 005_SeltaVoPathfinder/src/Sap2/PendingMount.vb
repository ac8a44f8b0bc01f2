' Records one requested object path along with the set of paths that requested it. Requesters are
' kept in a case-insensitive concurrent dictionary.
Imports System.Collections.Concurrent

Namespace Sap2
    Public Class PendingMount
        Public Property RequestedObjectPath As String
        Public Property RequestedBy As ConcurrentDictionary(Of String, String)

        Public Sub New(requestedObjectPath As String, requestedByObjectPath As String)
            Me.RequestedBy = New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The dictionary is new here, so this first requester is always added, using the same
            ' path as key and value.
            Me.RequestedBy.TryAdd(requestedByObjectPath, requestedByObjectPath)

            Me.RequestedObjectPath = requestedObjectPath
        End Sub
    End Class

End Namespace
