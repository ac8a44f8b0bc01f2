Namespace Lwrp
    ''' <summary>
    ''' An element that shapes itself after the device type (VER's DEVN) when LwrpRoot creates it.
    ''' </summary>
    Public Interface ICustomizeByDeviceType
        Sub Customize(deviceTypeName As String)
    End Interface
End Namespace
