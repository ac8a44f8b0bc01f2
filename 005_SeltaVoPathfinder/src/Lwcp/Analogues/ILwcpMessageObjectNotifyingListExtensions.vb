Imports SeltaVo.ComponentModel

Namespace Lwcp.Analogues

    <Runtime.CompilerServices.Extension()>
    Public Module ILwcpMessageObjectNotifyingListExtensions

        ''' <summary>
        ''' Perform a list search for a Method analogue based on the FullName.  Case sensitivity is not a concern.
        ''' </summary>
        ''' <param name="objectFullName">FullName of an object or method.</param>
        <Runtime.CompilerServices.Extension()>
        Public Function Find(ByVal list As NotifyingList(Of ILwcpMessageObject), ByVal objectFullName As String) As ILwcpMessageObject
            Dim netPropAtom As ILwcpMessageObject = Nothing

            ' Every element must be an LwcpObjectAnalogue, or the loop throws
            ' InvalidCastException.
            For Each obj As LwcpObjectAnalogue In list
                ' Comparison uses the current culture and ignores case. The first match wins, and
                ' Nothing is returned when none matches.
                If String.Equals(obj.FullName.ToString, objectFullName, StringComparison.CurrentCultureIgnoreCase) Then
                    netPropAtom = obj
                    Exit For
                End If
            Next

            Return netPropAtom
        End Function
    End Module
End Namespace
