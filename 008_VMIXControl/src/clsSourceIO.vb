Public Class clsSourceIO
    Public lngPFSSourceNumber As Long
    Public strSourceName As String
    Public strSourceDescription As String
    Public strNodeAddress As String

    Private prvtStreamAddress As String
    Private prvtDBLStreamAddress As Double
    Private prvtLWChannel As Double
    Private prvtLWRPReported As String
    Public Property LWRPReported() As String
        Get
            Return prvtLWRPReported
        End Get
        Set(ByVal value As String)
            'When this is set, we parse from a string (presumably from LWRP),
            'can recognize a blank string meaning that the source is deleted, and a 255.255.255.255 address, 
            'meaning either a source "freeze" device with no source selected or a phantom/unbound fader
            'tries to get the name and address and application out of the string presumably delivered from
            'LWRP, so decimal address and channel are set appropriately
            'sample LWRP object value = "239.192.10.3 <BLANK>"
            'ALSO try to add name from LWRP if blank or same
            'update properties if changed
            Dim prvtstring As String
            Dim prvtlng As Long
            Dim prvtSourceName As String
            Dim NewStreamAddress As String
            prvtLWRPReported = value
            prvtstring = Trim(value)
            If prvtstring = Nothing Or prvtstring = "255.255.255.255" Then
                StreamAddress = Nothing
                strSourceName = " "
                strSourceDescription = " "
            Else
                prvtlng = prvtstring.IndexOf(" ")
                If prvtlng > 0 Then
                    NewStreamAddress = prvtstring.Substring(0, prvtlng)
                    If Not DataMod.IsIPAddress(NewStreamAddress) Then
                        prvtSourceName = prvtstring
                        NewStreamAddress = Nothing
                    Else
                        'Trim whitespaces and change <BLANK> to nothing for empty names
                        prvtSourceName = prvtstring.Substring(prvtlng + 1)
                    End If
                    prvtSourceName = prvtSourceName.Replace("""", Nothing)
                    prvtSourceName = prvtSourceName.Replace("<BLANK>", Nothing)
                    prvtSourceName = prvtSourceName.Replace("<", Nothing)
                    prvtSourceName = prvtSourceName.Replace(">", Nothing)
                    prvtSourceName = Trim(prvtSourceName)

                    ' A missing new address leaves the current one in place.
                    If StreamAddress <> NewStreamAddress And NewStreamAddress <> Nothing Then
                        StreamAddress = NewStreamAddress
                    End If
                    If strSourceName <> prvtSourceName Then
                        strSourceName = prvtSourceName
                    End If
                    If strSourceDescription <> prvtSourceName Then
                        strSourceDescription = prvtSourceName
                    End If
                Else
                    ' With no space, the whole text is taken as the address unchecked and both
                    ' names become "(No Name)".
                    StreamAddress = prvtstring
                    strSourceName = "(No Name)"
                    strSourceDescription = "(No Name)"
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property IsBackfeed() As Boolean
        Get
            ' Addresses starting 239.193. count as backfeed.
            Return prvtStreamAddress.StartsWith("239.193.")
        End Get
    End Property
    Public ReadOnly Property LivewireChannel() As Double
        Get
            Return prvtLWChannel
        End Get
    End Property
    Public ReadOnly Property StreamAddressAsDouble() As Double
        Get
            Return prvtDBLStreamAddress
        End Get
    End Property
    Public Property StreamAddress() As String
        Get
            Return prvtStreamAddress
        End Get
        Set(ByVal value As String)
            prvtStreamAddress = Trim(value)
            ' An empty address sets both derived numbers to 0.
            If prvtStreamAddress <> Nothing Then
                prvtDBLStreamAddress = IPAddressToDouble(value)
                prvtLWChannel = GetChannelFromIP(value)
            Else
                prvtDBLStreamAddress = 0
                prvtLWChannel = 0
            End If
        End Set
    End Property
    Private Function IPAddressToDouble(ByVal IPaddress As String) As Double
        Try
            If IPaddress = Nothing Then Return 0
            Dim dblRet As Long
            Dim octets() As String = IPaddress.Split(".")
            For I As Integer = octets.Length - 1 To 0 Step -1
                dblRet += (Int(octets(I)) Mod 256) * 256 ^ (3 - I)
            Next
            Return dblRet
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Private Function GetChannelFromIP(ByVal strIPAddress As String) As Double
        Try
            Dim octets() As String = Split(strIPAddress, ".")
            If UBound(octets) = 3 Then
                Return IPAddressToDouble("0.0." & octets(2) & "." & octets(3))
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
