''' <summary>
''' This enum defines all messages the client uses to initiate control from the server.
''' </summary>
''' <remarks></remarks>
Public Enum PcpClientToServerCommands
    hdrCToS_None = 0
    ''' <summary>
    ''' Takes value 1.
    ''' </summary>
    hdrCToS_NeedPassword    'i dont know what password you use. Please listen to the next login approval message.

    ''' <summary>
    ''' Value 40 makes hdrCToS_GetPBayList 41, even though it is declared before the members
    ''' numbered from 4.
    ''' </summary>
    hdrCToS_RequestLogin = 40  'i think we know what, and if we send a password. Send it now.

    hdrCToS_GetPBayList

    ''' <summary>
    ''' Numbering restarts at 4 here and runs to hdrCToS_RemoveEvent as 28.
    ''' </summary>
    hdrCToS_RegisterRouterOpen = 4


    hdrCToS_RegisterRouterClose
    hdrCToS_GetPatchNames
    hdrCToS_GetPatchStat        'done with a path to the final point.
    hdrCToS_ChangeRoute         'a human changed a route
    hdrCToS_LockRoute
    hdrCToS_UnlockRoute
    hdrCToS_AddSceneChange
    hdrCToS_GetSceneRoutingInfo
    hdrCToS_DeleteScene
    hdrCToS_ActivateScene       'can only ask us to activate scenes from the clients web page
    hdrCToS_GetVirtRoutePoints
    hdrCToS_GetVirtFullRouterInfo
    hdrCToS_StoreVirtualRouter
    hdrCToS_ActivateSceneSilent
    hdrCToS_OpenMeter
    hdrCToS_CloseMeter
    hdrCToS_GetVirtPointDetails
    hdrCToS_GainChange
    hdrCToS_GetVirtMeterPoints
    hdrCToS_SetClearRouteFlag
    hdrCToS_SearchRouters
    hdrCToS_AddEditEvent
    hdrCToS_GetEvents
    hdrCToS_RemoveEvent

    ''' <summary>
    ''' Takes 42, so hdrCToS_OpenUserPanel is 43 and hdrCToS_PanelControlAction is 44.
    ''' </summary>
    hdrCToS_GetSceneList = 42
    hdrCToS_OpenUserPanel
    hdrCToS_PanelControlAction
    hdrCToS_getLocationDetails = 33
    hdrCToS_UserPanelButtonPress = 35
    hdrCToS_ChangeSilenceSubscrip = 36
    ''' <summary>
    ''' Follows 36, so it is 37, followed by 38 and 39.
    ''' </summary>
    hdrCToS_UserPanelPing
    hdrCToS_GetLicenseType
    hdrCToS_MeterFaderButton
    hdrCToS_StoreUserPanel = 45
    hdrCToS_IoAddress = 46
    hdrCToS_SendDeviceCommand = 47  'for now
End Enum
