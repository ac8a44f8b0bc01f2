Imports SeltaVo.Pathfinder.Net

Namespace Net.BootP
    ''' <summary>
    ''' A list of hardware types that might post a bootp request to this system
    ''' </summary>
    ''' <remarks>According to the online IANA list http://www.iana.org/assignments/arp-parameters/arp-parameters.xml</remarks>
    Public Enum HardwareType As Byte
        ''' <summary>
        ''' Numbering starts at 1 and each later member follows implicitly, so inserting one shifts
        ''' every later code. No member has value zero.
        ''' </summary>
        Ethernet = 1
        Experimental_Ethernet
        Amateur_Radio_AX25
        Proteon_ProNET_Token_Ring
        Chaos
        IEEE_802
        ARCNET
        Hyperchannel
        Lanstar
        Autonet_Short_Address
        LocalTalk
        LocalNet
        Ultra_link
        SMDS
        Frame_Relay
        ATM
        HDLC
        Fibre_Channel
        ATM2
        Serial_Line
        ATM3
        MIL_STD_188_220
        Metricom
        IEEE_1394_1995
        MAPOS
        Twinaxial
        EUI_64
        HIPARP
    End Enum
End Namespace
