' Narrows any non-generic sequence to the items that implement ISapObject, keeping their order and
' skipping everything else, including Nothing entries.
Namespace Sap2

    Public Module SapObjectListExtensions

        <System.Runtime.CompilerServices.Extension()>
        Public Function GetSapObjectsFromList(target As IEnumerable) As List(Of ISapObject)
            Dim _Return As New List(Of ISapObject)
            Dim _SapObject As ISapObject
            Dim _Item As Object

            For Each _Item In target
                ' TryCast yields Nothing for a non-matching item instead of throwing.
                _SapObject = TryCast(_Item, ISapObject)
                If _SapObject IsNot Nothing Then
                    _Return.Add(_SapObject)
                End If
            Next

            Return _Return
        End Function

    End Module

End Namespace
