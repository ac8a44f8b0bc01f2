' Value type that names a stream by an IP address, with an optional attached name, and converts
' between that address and a 16-bit channel plus a stream type. GetStreamIp writes a fixed first
' octet, the type byte, then the channel's high and low bytes; GetChannel and GetStreamType read
' those octets back. Parse accepts a channel number or IP string with an optional "<name>" suffix
' and signals failure by returning Empty, which TryParse detects through the custom = operator.
Imports System.Net

Namespace Lwrp
    Public Structure LivewireStream

#Region "Constructors"
        Public Sub New(streamIp As IPAddress)
            Me.New()
            Me.StreamIp = streamIp
        End Sub

        Public Sub New(streamIp As String)
            Me.New()
            ' On an unparseable string StreamIp becomes IPAddress.None, which GetChannel maps to 0
            ' and GetStreamType to Invalid, since its second octet is 255.
            If Not IPAddress.TryParse(Net.IpExtensions.CleanIpString(streamIp), Me.StreamIp) Then
                Me.StreamIp = IPAddress.None
            End If
        End Sub

        Public Sub New(streamIp As IPAddress, attachedName As String)
            Me.New(streamIp)
            Me.AttachedName = attachedName
        End Sub

        Public Sub New(streamChannel As UInt16, Optional streamType As LivewireStreamType = LivewireStreamType.Normal)
            Me.New()

            StreamIp = GetStreamIp(streamChannel, streamType)
        End Sub

#End Region

#Region "Methods"

        Public Shared Function FromChannel(streamChannel As UInt16, Optional streamType As LivewireStreamType = LivewireStreamType.Normal) As Lwrp.LivewireStream
            Return New Lwrp.LivewireStream(streamChannel, streamType)
        End Function

        Public Shared Function FromIp(streamIp As IPAddress) As Lwrp.LivewireStream
            Return New Lwrp.LivewireStream(streamIp)
        End Function

        Public Shared Function FromIp(streamIp As String) As Lwrp.LivewireStream
            Return New Lwrp.LivewireStream(streamIp)
        End Function


        Public Overrides Function ToString() As String
            Return If(StreamIp Is Nothing, String.Empty, StreamIp.ToString)
        End Function

        Public Function ToInt() As UInt16
            Return Me.GetChannel
        End Function

        Public Function GetChannel() As UInt16
            ' A missing address gives Nothing, which as UInt16 is 0, the same as an unparseable or
            ' None address.
            Return If(StreamIp Is Nothing, Nothing, GetChannel(StreamIp))
        End Function

#End Region

#Region "Shared methods"


        Public Shared Function GetStreamIp(channel As UInt16, Optional streamType As LivewireStreamType = LivewireStreamType.Normal) As IPAddress
            Dim ipAddressByteArray As Byte() = New Byte(3) {}
            Dim streamIp As IPAddress = IPAddress.Any
            ' BitConverter follows platform byte order; on a little-endian machine 258 yields {2,
            ' 1}, so index 1 is the high byte and index 0 the low byte, written in that order into
            ' the last two octets.
            Dim channelByteArray As Byte() = BitConverter.GetBytes(channel)

            ipAddressByteArray(0) = &HEF
            ipAddressByteArray(1) = streamType
            ipAddressByteArray(2) = channelByteArray(1)
            ipAddressByteArray(3) = channelByteArray(0)

            streamIp = New IPAddress(ipAddressByteArray)
            Return streamIp
        End Function

        Public Shared Function GetChannel(livewireStream As Lwrp.LivewireStream) As UInt16
            Return GetChannel(livewireStream.StreamIp)
        End Function

        Public Shared Function GetChannel(streamIp As String) As UInt16
            Dim streamIPstr As String = streamIp.Split({" "c})(0)
            streamIPstr = streamIPstr.Split({":"c})(0)
            Dim streamIPval As System.Net.IPAddress = Nothing

            Return If(System.Net.IPAddress.TryParse(Net.IpExtensions.CleanIpString(streamIPstr), streamIPval), GetChannel(streamIPval), CUShort(0))
        End Function

        Public Shared Function GetChannel(streamIp As IPAddress) As UInt16
            Dim channel As UInt16 = 0

            ' IPAddress.None is the value the string constructor sets on failure and is reported
            ' as channel 0.
            If Not streamIp.Equals(IPAddress.Parse("255.255.255.255")) Then
                Dim channelByteArray As Byte() = New Byte(1) {}
                Dim ipAddressByteArray As Byte() = streamIp.GetAddressBytes
                ' Octets 2 and 3 hold the channel high byte first; reversing them lets
                ' BitConverter rebuild it on a little-endian machine, e.g. {1, 2} becomes {2, 1}
                ' and then 258.
                Array.ConstrainedCopy(ipAddressByteArray, 2, channelByteArray, 0, 2)
                Array.Reverse(channelByteArray)
                channel = BitConverter.ToUInt16(channelByteArray, 0)
            End If

            Return channel
        End Function

        Public Shared Function GetStreamType(livewireStream As Lwrp.LivewireStream) As LivewireStreamType
            Return GetStreamType(livewireStream.StreamIp)
        End Function

        Public Shared Function GetStreamType(streamIp As String) As LivewireStreamType
            Dim streamIPval As System.Net.IPAddress = Nothing

            Return If(System.Net.IPAddress.TryParse(Net.IpExtensions.CleanIpString(streamIp), streamIPval), GetStreamType(streamIPval), LivewireStreamType.Invalid)
        End Function

        Public Shared Function GetStreamType(streamIp As IPAddress) As LivewireStreamType
            Dim ipAddressByteArray As Byte() = streamIp.GetAddressBytes

            ' Only the three known type bytes map to themselves; any other second octet, such as
            ' 255 from IPAddress.None, returns Invalid.
            Select Case ipAddressByteArray(1)
                Case LivewireStreamType.Normal
                    Return LivewireStreamType.Normal
                Case LivewireStreamType.Backfeed
                    Return LivewireStreamType.Backfeed
                Case LivewireStreamType.Surround
                    Return LivewireStreamType.Surround
                Case Else
                    Return LivewireStreamType.Invalid
            End Select

        End Function

#End Region

#Region "Parse"
        ''' <summary>
        ''' Never assigned, so it keeps the structure default with StreamIp and AttachedName both
        ''' Nothing; Parse returns it for every failure.
        ''' </summary>
        Public Shared ReadOnly Empty As LivewireStream

        Public Shared Function Parse(address As String) As Lwrp.LivewireStream
            Dim result As LivewireStream = Empty
            Dim newAddress As String
            Dim attachedName As String = String.Empty
            Dim ip As IPAddress = IPAddress.None

            If address.IsNullOrEmpty Then
                Return result
            Else
                ' Everything from the first "<" is the name with angle brackets and spaces
                ' trimmed, e.g. "258 <Studio>" gives name "Studio" and address "258 ".
                If address.Contains("<") Then
                    Dim index As Int32 = address.IndexOf("<"c)
                    attachedName = address.Substring(index)
                    attachedName = attachedName.Trim({"<"c, ">"c, " "c})
                    newAddress = address.Substring(0, index)
                Else
                    newAddress = address
                End If

                newAddress = newAddress.Trim
                ' A plain channel number is tried before the IP form.
                Dim channel As UInt16
                If UInt16.TryParse(newAddress, channel) Then
                    result = FromChannel(channel)
                ElseIf IPAddress.TryParse(Net.IpExtensions.CleanIpString(newAddress), ip) Then
                    result = FromIp(ip)
                End If

                ' A name is attached only to a successful result, so input such as "<name>" alone
                ' still returns Empty.
                If Not result = Empty AndAlso Not attachedName.IsNullOrEmpty Then
                    result.AttachedName = attachedName
                End If

                Return result
            End If
        End Function

        Public Shared Function TryParse(address As String, ByRef liveStream As LivewireStream) As Boolean
            liveStream = Parse(address)
            ' A result that parsed but carries no name still differs from Empty because its
            ' StreamIp is set.
            Return Not liveStream = Empty
        End Function

#End Region

#Region "Properties"
        Public Property StreamIp As IPAddress

        Public Property AttachedName As String


        Public Enum LivewireStreamType As Byte
            Invalid
            Normal = &HC0
            Backfeed = &HC1
            Surround = &HC4
        End Enum

#End Region

#Region "Equality Comparison"
        Public Shared Operator =(one As Lwrp.LivewireStream, two As Lwrp.LivewireStream) As Boolean
            Dim eq As Boolean = True
            ' VB string comparison treats Nothing and "" as equal, while a differing name alone
            ' makes two streams with the same address unequal.
            eq = eq AndAlso one.AttachedName = two.AttachedName
            ' Object.Equals copes with a Nothing address on either side and otherwise compares
            ' IPAddress values, not references.
            eq = eq AndAlso Object.Equals(one.StreamIp, two.StreamIp)

            Return eq
        End Operator

        Public Shared Operator <>(one As Lwrp.LivewireStream, two As Lwrp.LivewireStream) As Boolean
            Return Not one = two
        End Operator


#End Region

    End Structure
End Namespace
