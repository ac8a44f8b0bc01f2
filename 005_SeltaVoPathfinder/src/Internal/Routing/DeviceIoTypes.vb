' Classifies device IO in source and destination pairs; implicit numbering runs from GenericSource
' at 0 to the last member at 7.
Imports SeltaVo.Pathfinder.Core

Namespace Internal.Routing
    Public Enum DeviceIoTypes As Integer

        GenericSource
        GenericDestination

        AxiaAudioSource
        AxiaAudioDestination

        AxiaGpiSource
        AxiaGpoDestination

        AxiaIportDecoder
        AxiaIportEncoder
    End Enum
End Namespace
