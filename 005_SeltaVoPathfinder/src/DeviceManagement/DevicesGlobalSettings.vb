Imports System.Security.Cryptography
Imports SeltaVo.Pathfinder.Sap2

Namespace DeviceManagement
''' <summary>
''' Process-wide flag that starts False; changing it affects every reader.
''' </summary>
Public Module DevicesGlobalSettings
    'Polling only enablement flag for LWRP version number parsers
    Public LwrpVerPollingOnly As Boolean = False
End Module
End Namespace
