' Numbers the kinds of router the system can work with; each member carries a Description
' attribute with a readable name for display.
Imports System.ComponentModel
Imports SeltaVo.Pathfinder.Internal.Routing

Namespace Internal.Routing
    ''' <summary>
    ''' Types of Routers.
    ''' </summary>
    ''' <remarks>According to the internal enumerations.</remarks>
    Public Enum RouterTypes As Integer
        ''' <summary>
        ''' These hex values equal 10010, 10011 and 10012 in decimal, far above the small numbers
        ''' used by most other members.
        ''' </summary>
        <Description("Axia Audio")> AxiaAudio = &H2712 ' 10010 Values
        <Description("Axia GPIO")> AxiaGPIO = &H2713 ' 10011 Values
        <Description("Axia Mpeg")> AxiaMpeg = &H2714 ' 10012 Values

        ''' <summary>
        ''' Numbers 5 and 6 are not assigned; casting them to this enum still succeeds but gives a
        ''' value with no named member.
        ''' </summary>
        <Description("Videoquip DS 1224")> VideoQuipDS1224 = 1
        <Description("ZSystems 64x64 Detangler")> ZSystems64 = 2
        <Description("ZSystems 128x128 Detangler")> ZSystems128 = 3
        <Description("Sigma")> Sigma = 4

        <Description("NTI")> NTI = 7
        <Description("SA Port")> SAPort = 8
        <Description("XI Audio")> XIAudio = 9
        <Description("Pathfinder Remote")> PFRemote = 10

        <Description("Pathfinder Remote GPIO Port")> PFRemoteGPIOPort = 11
        <Description("Pathfinder Remote GPIO Pin")> PFRemoteGPIOPin = 12

        <Description("Evertz")> Evertz = 13
        ''' <summary>
        ''' Gateway and Virtual take 998 and 999 and Unknown takes 99999, keeping them clear of the
        ''' small device numbers.
        ''' </summary>
        <Description("Gateway")> Gateway = 998
        <Description("Virtual")> Virtual = 999

        <Description("Unknown")> Unknown = 99999
    End Enum
End Namespace
