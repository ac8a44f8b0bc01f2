' Process-wide thread-safe dictionary of SapInternalListener objects keyed by string, reachable as
' InternalConnections.
Imports System.Collections.Concurrent

Namespace Sap2.InternalSap
Public Module SapInternalConnectionPool
    Public InternalConnections As ConcurrentDictionary(Of String, SapInternalListener) = New ConcurrentDictionary(Of String, SapInternalListener)
End Module
End Namespace
