Namespace Lwrp
    ''' <summary>
    ''' Device types known to LwrpInterpreter.GetDeviceType: the lower-case DEVN where it is a name,
    ''' the others mapped by hand.
    ''' </summary>
    Public Enum DeviceTypes
        unknown
        ziport
        zipone
        omnia_one
        vx_engine
        pdm257
        axiaxnode_combo
        axiaxnode_router
        axiaxnode_aes
        axiaxnode_gpio
        axiaxnode_analog
        axiaxnode_swps
        axiaxnode_mic
        axiaxnode_sdi
        axiarcp_xy
    End Enum
End Namespace
