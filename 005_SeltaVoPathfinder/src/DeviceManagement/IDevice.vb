Namespace DeviceManagement
    ''' <summary>
    ''' A SAP object that also carries a settable Guid as DeviceId.
    ''' </summary>
    Public Interface IDevice
        Inherits Sap2.ISapObject
        Property DeviceId As Guid
    End Interface
End Namespace
