' Supplies an object's own constructor messages as a list of SapMessage; basePath defaults to
' empty and includeLastUpdate to False.
Imports System.Collections.Generic

Namespace Sap2
    Public Interface ICustomConstructor
        Function GetCustomConstructorMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage)
    End Interface
End Namespace
