' Holds the LWRP keywords as text in shared properties of a class nested inside the partial
' LwrpRoot, so the process keeps one copy of each keyword.
Namespace Lwrp
    Partial Public Class LwrpRoot
        ''' <summary>
        ''' These are settable shared properties, not constants, so assigning one anywhere changes
        ''' the keyword that every later reader in the process sees.
        ''' </summary>
        Public Class ElementNames
            Public Shared Property Lvl As String = "LVL"
            Public Shared Property [Set] As String = "SET"
            Public Shared Property Ver As String = "VER"
            Public Shared Property Ip As String = "IP"
            Public Shared Property Src As String = "SRC"
            Public Shared Property Dst As String = "DST"
            Public Shared Property Gpi As String = "GPI"
            Public Shared Property Gpo As String = "GPO"
            Public Shared Property Add As String = "ADD"
            Public Shared Property Del As String = "DEL"
            Public Shared Property Stat As String = "STAT"
            Public Shared Property Cfg As String = "CFG"
            Public Shared Property Icom As String = "ICOM"
            Public Shared Property Login As String = "LOGIN"
            ''' <summary>
            ''' Password holds PASSWD, so the property name and its keyword text differ here.
            ''' </summary>
            Public Shared Property Password As String = "PASSWD"
            Public Shared Property Save As String = "SAVE"
            Public Shared Property Begin As String = "BEGIN"
            Public Shared Property Exe As String = "EXE"
            Public Shared Property [End] As String = "END"
            Public Shared Property Mtr As String = "MTR"
            Public Shared Property [Error] As String = "ERROR"
            ''' <summary>
            ''' AddGpi and AddGpo hold two words separated by one space, which are the Add keyword
            ''' followed by the Gpi or Gpo keyword.
            ''' </summary>
            Public Shared Property AddGpi As String = "ADD GPI"
            Public Shared Property AddGpo As String = "ADD GPO"
            Public Shared Property Ich As String = "ICH"
            Public Shared Property Och As String = "OCH"
            Public Shared Property Inp As String = "INP"
            Public Shared Property Mix As String = "MIX"
        End Class
    End Class
End Namespace
