' Kinds of advertisement held in one byte, with Unknown as 0.
Namespace Net.Aadv
    Public Enum AdvertisementType As Byte
        Unknown
        FullAdvertisement
        ShortAdvertisement
        SourceAllocationPeriodic
        SourceAllocationResponse
    End Enum
End Namespace
