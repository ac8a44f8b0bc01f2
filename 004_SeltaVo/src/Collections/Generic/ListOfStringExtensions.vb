' Case-insensitive membership test for string lists using ordinal comparison, so "Abc" matches
' "ABC" and an empty list gives False.
Namespace Collections.Generic

    Public Module ListOfStringExtensions

        <System.Runtime.CompilerServices.Extension()>
        Public Function InsensitiveContains(haystack As List(Of String), needle As String) As Boolean
            ' The cast makes the call bind to the IList overload instead of recursing into this
            ' one.
            Return InsensitiveContains(DirectCast(haystack, IList(Of String)), needle)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function InsensitiveContains(haystack As IList(Of String), needle As String) As Boolean
            Dim ContainsNeedle As Boolean = False
            Dim Comparison As Func(Of String, String, Boolean) = _
                Function(stringOne As String, stringTwo As String) As Boolean
                    Return String.Equals(stringOne, stringTwo, StringComparison.OrdinalIgnoreCase)
                End Function

            For Each Thing As String In haystack
                ' Stops at the first match; two Nothing strings compare equal, so a Nothing needle
                ' finds a Nothing element.
                If ContainsNeedle OrElse Comparison.Invoke(Thing, needle) Then
                    ContainsNeedle = True
                Else
                    ContainsNeedle = False
                End If
                If ContainsNeedle Then Exit For
            Next

            Return ContainsNeedle
        End Function
    End Module

End Namespace
