Namespace Internal.Routing
    ''' <summary>
    ''' Gives a DeviceIoTypes value, which is separate from the RouterTypes value on IRoutableIO.
    ''' </summary>
    Public Interface IDeviceIo
        ReadOnly Property DeviceIoType As DeviceIoTypes
    End Interface

    ''' <summary>A device IO that gives signal (an input, a GPI).</summary>
    Public Interface IDeviceSource
        Inherits IDeviceIo
    End Interface

    ''' <summary>A device IO that takes signal (an output, a GPO).</summary>
    Public Interface IDeviceDestination
        Inherits IDeviceIo
    End Interface
End Namespace
