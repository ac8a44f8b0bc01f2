''' <summary>
''' Holds IP strings, an engine host name and fader information: 80 faders, 16 submaster faders and
''' one main master.
''' </summary>
Public Class clsVMIXHost
    Friend strIP As String
    Friend strEngineIP As String
    Friend arrFaderInfo(79) As ClsFaderInfo
    Friend arrSubMasterFaderInfo(15) As ClsFaderInfo
    Friend MainMasterFaderInfo As ClsFaderInfo
    Friend strEngineHostName As String

End Class
