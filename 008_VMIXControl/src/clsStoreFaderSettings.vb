''' <summary>
''' Serializable per-fader record holding two address strings and a visibility flag.
''' </summary>
<Serializable()>
Public Class clsStoreFaderSettings
    Public strFaderLWRPAddress
    Public strFaderLWCPAddress
    Public boolIsVisible As Boolean
End Class
