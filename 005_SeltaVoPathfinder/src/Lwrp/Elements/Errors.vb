' Shared error reply strings, each a numeric code followed by text; being settable properties, a
' change anywhere affects every later reader.
Namespace Lwrp.Elements
    Public Class Errors
        Public Shared Property BadCommand As String = "1000 bad command"
        Public Shared Property SyntaxError As String = "1001 syntax error"
        Public Shared Property BadPortNumber As String = "1002 bad port number"
        Public Shared Property BadProgramNumber As String = "1003 bad program number"
        Public Shared Property InvalidPassword As String = "1004 invalid password"
    End Class
End Namespace
