' Objects that report, as a Boolean, whether their creation is legal.
Namespace Sap2
    Public Interface ICheckCreationLegality
        Function CheckLegality() As Boolean
    End Interface
End Namespace
