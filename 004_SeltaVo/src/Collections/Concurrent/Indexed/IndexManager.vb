Namespace Collections.Concurrent.Indexed

    ''' <summary>
    ''' Default Indexmanager type
    ''' </summary>
    Public Class IndexManager
        Inherits System.Collections.Concurrent.ConcurrentDictionary(Of String, IConcurrentIndex)

    End Class

End Namespace
