Namespace Internal.Routing
    ''' <summary>
    ''' Gives a DeviceIoTypes value, which is separate from the RouterTypes value on IRoutableIO.
    ''' </summary>
    Public Interface IDeviceIo
        ReadOnly Property DeviceIoType As DeviceIoTypes
    End Interface
End Namespace
