Namespace Sap2
    ''' <summary>
    ''' An object whose branch mirrors a device: a change set over SAP is sent to the device
    ''' instead of being applied directly.
    ''' </summary>
    Public Interface IDivertsToDeviceBranch
        Inherits ISapObject
        Function TrySendChangeToDevice(objectPath As String, propertyName As String, propertyValue As String, targetObject As ISapObject, skipSend As Boolean) As Boolean
    End Interface
End Namespace
