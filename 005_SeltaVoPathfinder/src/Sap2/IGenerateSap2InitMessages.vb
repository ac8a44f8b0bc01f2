' Produces an object's Sap2 init messages, with the same optional base path and last-update flag
' as ICustomConstructor.
Imports System.Collections.Generic

Namespace Sap2
    Public Interface IGenerateSap2InitMessages
        Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage)
    End Interface
End Namespace
