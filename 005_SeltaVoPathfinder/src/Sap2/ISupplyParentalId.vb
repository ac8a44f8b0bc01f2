' A parent that assigns ids through FillId to children implementing INeedIdFromParent.
Namespace Sap2
    Public Interface ISupplyParentalId
        Sub FillId(ByVal objectToId As INeedIdFromParent)
    End Interface
End Namespace
