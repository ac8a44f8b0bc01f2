' Provides case-insensitive lookup of an object by full name in a sequence of LwcpObject or
' ILwcpObject. Both overloads scan in order and return the first match, or Nothing when there is
' none.
Imports System.Runtime.CompilerServices
Namespace Lwcp.DataRoot
Public Module LwcpObjectListExtensions

    <Extension()>
    Public Function FindChildObject(ByVal objectList As IEnumerable(Of LwcpObject), ByVal objectFullName As String) As LwcpObject
        Dim result As LwcpObject = Nothing

        For Each obj As LwcpObject In objectList
            ' FullName is compared through ToString with an ordinal case-insensitive test, so
            ' "Mod#1" matches "MOD#1". Only the first match in enumeration order is returned.
            If (String.Equals(obj.FullName.ToString, objectFullName, StringComparison.OrdinalIgnoreCase)) Then
                result = obj
                Exit For
            End If
        Next
        Return result

    End Function

    <Extension()>
    Public Function FindChildObject(ByVal objectList As IEnumerable(Of ILwcpObject), ByVal objectFullName As String) As ILwcpObject
        Dim result As ILwcpObject = Nothing

        For Each obj As ILwcpObject In objectList
            If (String.Equals(obj.FullName.ToString, objectFullName, StringComparison.OrdinalIgnoreCase)) Then
                result = obj
                Exit For
            End If
        Next
        Return result

    End Function


End Module
End Namespace
