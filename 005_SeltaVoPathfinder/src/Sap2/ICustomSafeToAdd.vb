' Objects that decide whether another given object may be added to them.
Namespace Sap2
    Public Interface ICustomSafeToAdd
        Function IsSafeToAdd(objectToAdd As Object) As Boolean
    End Interface
End Namespace
