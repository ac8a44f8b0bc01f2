' Adds case-insensitive membership tests for string lists, comparing each element to the match
' under the invariant culture and stopping at the first hit, with overloads for both a concrete
' List and any IList.
Namespace Database
Friend Module ListOfStringExtensions

    <System.Runtime.CompilerServices.Extension()> _
   Public Function InsensitiveContains(ByVal target As List(Of String), ByVal match As String) As Boolean
        Dim result As Boolean = False

        For Each value In target
            ' An empty list returns False, and a Nothing match equals only a Nothing element.
            If String.Equals(value, match, StringComparison.InvariantCultureIgnoreCase) Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function InsensitiveContains(ByVal target As IList(Of String), ByVal match As String) As Boolean
        Dim result As Boolean = False

        For Each value In target
            If String.Equals(value, match, StringComparison.InvariantCultureIgnoreCase) Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

End Module
End Namespace
