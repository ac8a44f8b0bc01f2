Imports System.Net
Imports System.Runtime.CompilerServices

Namespace Net
    ''' <summary>
    ''' IPv4 addresses as sortable text (each part padded to three digits) and back.
    ''' </summary>
    Public Module IpExtensions

        <Extension()>
        Public Function GetSortableIp(address As IPAddress) As String
            Return GetSortableIp(address.ToString())
        End Function

        ''' <summary>
        ''' "10.2.3.4" gives "010.002.003.004". Text that is no IPv4 address comes back unchanged.
        ''' </summary>
        <Extension()>
        Public Function GetSortableIp(address As String) As String
            Dim parts() As String = If(address, String.Empty).Split("."c)
            Dim n As Integer
            If parts.Length <> 4 OrElse Not parts.All(Function(p) Integer.TryParse(p, n)) Then Return address
            Return String.Join(".", parts.Select(Function(p) Integer.Parse(p).ToString("D3")))
        End Function

        ''' <summary>
        ''' The reverse of GetSortableIp: "010.002.003.004" gives "10.2.3.4".
        ''' </summary>
        <Extension()>
        Public Function CleanIpString(address As String) As String
            Dim parts() As String = If(address, String.Empty).Trim().Split("."c)
            Dim n As Integer
            If parts.Length <> 4 OrElse Not parts.All(Function(p) Integer.TryParse(p, n)) Then Return If(address, String.Empty).Trim()
            Return String.Join(".", parts.Select(Function(p) Integer.Parse(p).ToString()))
        End Function

        ''' <summary>
        ''' True for a loopback address or one of this host's own addresses.
        ''' </summary>
        <Extension()>
        Public Function IsIpLocal(address As IPAddress) As Boolean
            If address Is Nothing Then Return False
            If IPAddress.IsLoopback(address) Then Return True
            Try
                Return Dns.GetHostAddresses(Dns.GetHostName()).Contains(address)
            Catch ex As Sockets.SocketException
                Return False
            End Try
        End Function

        <Extension()>
        Public Function IsIpLocal(address As String) As Boolean
            Dim parsed As IPAddress = Nothing
            Return IPAddress.TryParse(CleanIpString(address), parsed) AndAlso IsIpLocal(parsed)
        End Function

    End Module
End Namespace
