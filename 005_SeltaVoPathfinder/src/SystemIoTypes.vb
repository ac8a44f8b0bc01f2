' Numbers the system IO types, each with a Description attribute for display; most values match
' the numbers used in RouterTypes.
Imports System.ComponentModel

Public Enum SystemIoTypes As Integer

    <Description("Undefined")>
    Null = 0

    ''' <summary>
    ''' &amp;H2712 to &amp;H2714 are 10010 to 10012 in decimal.
    ''' </summary>
    <Description("Axia Audio")> AAudio = &H2712 ' 10010 Values
    <Description("Axia GPIO")> AGPIO = &H2713 ' 10011 Values
    <Description("Axia Mpeg")> AMpeg = &H2714 ' 10012 Values


    <Description("Videoquip DS1224")> VQ1224 = 1
    <Description("ZSystems Detangler")> ZSys = 2
    <Description("Sigma")> Sigma = 4
    <Description("NTI")> NTI = 7
    <Description("SA Port Router")> SAPort = 8
    <Description("XI Audio")> XAudio = 9

    <Description("Evertz")> Evertz = 13
    <Description("Virtual")> Virtual = 999

    ''' <summary>
    ''' The last three members are aliases: the first two equal AAudio and AGPIO, and Unknown equals
    ''' Null, so ToString on such a value may return either name.
    ''' </summary>
    LivewireAudio = AAudio
    LivewireGpio = AGPIO
    Unknown = Null

End Enum
