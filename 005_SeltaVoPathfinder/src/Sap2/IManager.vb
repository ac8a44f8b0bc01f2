Namespace Sap2
    ''' <summary>
    ''' A member of the SAP root, such as "Devices" or "Users".
    ''' </summary>
    Public Interface IManager
        Inherits ISapObject
        Inherits ISapReadyStateChange
        Property Ready As Boolean
    End Interface
End Namespace
