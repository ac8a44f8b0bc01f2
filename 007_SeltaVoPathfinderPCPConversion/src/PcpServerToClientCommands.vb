''' <summary>
''' These are codes the server sends. Members without an explicit value are one more than the
''' previous member, so inserting or moving one renumbers those after it.
''' </summary>
Public Enum PcpServerToClientCommands

    hdrSToC_None = 0

    'commands for login
    hdrSToC_LoginApproval   'get a password from the server, or tell the client ok.
    hdrSToC_ClusterCList = 4
    ''' <summary>
    ''' Members from here to hdrSToC_EventList run from 5 to 27.
    ''' </summary>
    hdrSToC_PatchColNames   'column header names, text form.
    hdrSToC_PatchNames  'sources and dest names.
    hdrSToC_PatchStats  'routes.
    hdrSToC_PatchStatsMult  'multiple routes for multiple dest on each source.
    hdrSToC_SinglePointRtr  'gives the client control over all sources and dest.
    hdrSToC_AudioStats  'Audio routing.
    hdrSToC_GPIOStatsDests  'Summary stats for GPIO bytes.
    hdrSToC_SnapshotRoutes  'the routes in a snapshot.
    hdrSToC_MessageToDisplay    'any message server can give client (max 128 chars).
    hdrSToC_RtsMadeInScene  'Sources and dests in a scene... for highlighting purposes.
    hdrSToC_VirtRoutePoints 'gives pts in a virtual router.
    hdrSToC_FullPbayInfo    'all stats, names, gain, lock, route, etc. for a router.
    hdrSToC_VirtPBayList    'report what virtual patchbays are in the db. Now frames available
    hdrSToC_UnitStateChange 'broadcast to all connected clients, changed states on a router.

    '------meters---------
    hdrSToC_MeterInfo   'give all point names and other data for a meter.
    hdrSToC_MeterAddOns 'a client takes a meter (on or off).
    hdrSToC_VPPointDetails
    hdrSToC_MeterDataMultiple
    hdrSToC_VirtualMeter    'these are meters the end user created (from sources in different pbrs)
    hdrSToC_SceneChangeList 'sent to the clients when we need to update the scene display
    hdrSToC_SearchResults
    hdrSToC_EventUpdate 'updates clients when an event changes for any reason. Also triggers an event message
    hdrSToC_EventList

    ''' <summary>
    ''' Shares code 33 with hdrCToS_getLocationDetails.
    ''' </summary>
    hdrSToC_PointLocationData = 33

    hdrSToC_PanelProperty = 35
    hdrSToC_IsAliveResponse = 37
    ''' <summary>
    ''' Takes value 38.
    ''' </summary>
    hdrSToC_LicType

    hdrSToC_LoginLvl = 40
    ''' <summary>
    ''' Takes 41. hdrSToC_UserPanelOpenData and hdrSToC_UserPanelList follow as 43 and 44.
    ''' </summary>
    hdrSToC_PBayList ' now unique ip numbers, or servernames?
    hdrSToC_UserPanelListFriendly = 42
    hdrSToC_UserPanelOpenData ' all the actual data (num of conts, etc)
    hdrSToC_UserPanelList 'all client constructed panels, layout stored in the class
    hdrSToC_IoAddress = 46
End Enum
