' Stand-in for the CryptSharp package (not served by the registry): only the members that
' SeltaVo.Pathfinder calls. Blowfish.Crypt hands on to the BCrypt.Net-Next package for a bcrypt
' hash ($2y$, a form .htpasswd files take); CheckPassword checks a password against such a hash or
' against an MD5-crypt hash ($1$, or $apr1$ as .htpasswd files held before).
Imports System.Text

Public Enum BlowfishCrypterVariant
    Corrected
End Enum

Public NotInheritable Class CrypterOption
    Public Shared ReadOnly [Variant] As New CrypterOption("Variant")
    Public Shared ReadOnly Rounds As New CrypterOption("Rounds")
    Private ReadOnly m_Key As String
    Private Sub New(key As String)
        m_Key = key
    End Sub
    Public Overrides Function ToString() As String
        Return m_Key
    End Function
End Class

Public Class CrypterOptions
    Inherits Dictionary(Of CrypterOption, Object)
End Class

Public Class MD5Crypter
    Private Const ITOA64 As String = "./0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' The MD5-crypt hash of password with the given salt (at most 8 characters) and magic.
    ''' </summary>
    Public Shared Function Hash(password As String, salt As String, magic As String) As String
        If salt.Length > 8 Then salt = salt.Substring(0, 8)
        Dim pw() As Byte = Encoding.UTF8.GetBytes(password)
        Dim sl() As Byte = Encoding.ASCII.GetBytes(salt)
        Using md5 = System.Security.Cryptography.MD5.Create()
            Dim alt() As Byte = md5.ComputeHash(pw.Concat(sl).Concat(pw).ToArray())
            Dim ctx As New List(Of Byte)(pw)
            ctx.AddRange(Encoding.ASCII.GetBytes(magic))
            ctx.AddRange(sl)
            Dim i As Integer = pw.Length
            While i > 0
                ctx.AddRange(alt.Take(Math.Min(16, i)))
                i -= 16
            End While
            i = pw.Length
            While i > 0
                If (i And 1) = 1 Then ctx.Add(0) Else ctx.Add(If(pw.Length > 0, pw(0), CByte(0)))
                i >>= 1
            End While
            Dim final() As Byte = md5.ComputeHash(ctx.ToArray())
            For round As Integer = 0 To 999
                Dim c As New List(Of Byte)
                If (round And 1) = 1 Then c.AddRange(pw) Else c.AddRange(final)
                If round Mod 3 <> 0 Then c.AddRange(sl)
                If round Mod 7 <> 0 Then c.AddRange(pw)
                If (round And 1) = 1 Then c.AddRange(final) Else c.AddRange(pw)
                final = md5.ComputeHash(c.ToArray())
            Next
            Dim result As New StringBuilder(magic & salt & "$")
            For Each g In {New Integer() {0, 6, 12}, New Integer() {1, 7, 13}, New Integer() {2, 8, 14}, New Integer() {3, 9, 15}, New Integer() {4, 10, 5}}
                To64(result, (CInt(final(g(0))) << 16) Or (CInt(final(g(1))) << 8) Or final(g(2)), 4)
            Next
            To64(result, final(11), 2)
            Return result.ToString()
        End Using
    End Function

    Private Shared Sub To64(sb As StringBuilder, value As Integer, count As Integer)
        For n As Integer = 1 To count
            sb.Append(ITOA64(value And 63))
            value >>= 6
        Next
    End Sub
End Class

Public Class BlowfishCrypter
    ''' <summary>
    ''' The bcrypt hash of password with a random salt and 2^Rounds iterations. Corrected, the only
    ''' variant, writes the $2y$ prefix.
    ''' </summary>
    Public Function Crypt(password As String, options As CrypterOptions) As String
        Return Global.BCrypt.Net.BCrypt.HashPassword(password, Global.BCrypt.Net.BCrypt.GenerateSalt(CInt(options(CrypterOption.Rounds)), "y"c))
    End Function
End Class

Public NotInheritable Class Crypter
    Public Shared ReadOnly Property Blowfish As New BlowfishCrypter

    ''' <summary>
    ''' True when hash is the MD5-crypt ($1$ or $apr1$) or bcrypt ($2y$ and the other $2 forms) hash of password.
    ''' </summary>
    Public Shared Function CheckPassword(password As String, hash As String) As Boolean
        If hash Is Nothing Then Return False
        If hash.StartsWith("$2") Then Return Global.BCrypt.Net.BCrypt.Verify(password, hash)
        For Each magic In {"$apr1$", "$1$"}
            If hash.StartsWith(magic) Then
                Dim rest As String = hash.Substring(magic.Length)
                Dim saltEnd As Integer = rest.IndexOf("$"c)
                If saltEnd < 0 Then Return False
                Return String.Equals(MD5Crypter.Hash(password, rest.Substring(0, saltEnd), magic), hash, StringComparison.Ordinal)
            End If
        Next
        Return False
    End Function
End Class
