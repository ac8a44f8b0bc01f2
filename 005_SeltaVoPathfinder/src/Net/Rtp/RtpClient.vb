Namespace Net.Rtp
''' <summary>
''' Declares no members, so instances carry no state or behavior.
''' </summary>
Public Class RtpClient

End Class
End Namespace
