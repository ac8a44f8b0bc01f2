' Handler signature for cached get-list updates, carrying the sender and the update arguments.
Namespace Net.Sap
    Public Delegate Sub CachedGetListUpdateEventHandler(sender As Object, e As CachedGetListUpdateEventArgs)
End Namespace
