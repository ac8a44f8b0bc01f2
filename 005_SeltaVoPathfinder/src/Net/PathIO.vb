Namespace Net
    ''' <summary>
    ''' The address of one input or output: the control port of the host that has it, and the
    ''' level, direction, id and type of the IO, written as
    ''' tcp://127.0.0.1:93?l=SRC&amp;d=src&amp;i=undefined&amp;t=undefined (l level, d direction,
    ''' i host IO id, t IO type).
    ''' </summary>
    Public Class PathIO

        ''' <summary>
        ''' The only scheme TryFill accepts. The Enum parse of the URI scheme fails for anything
        ''' else.
        ''' </summary>
        Public Enum ConnectionTypes
            tcp
        End Enum

        ''' <summary>
        ''' TryFill accepts any of these names regardless of case. ToString writes the member name,
        ''' so a path with src and one with Source give different text and are not Equal.
        ''' </summary>
        Public Enum PathIODirectionType
            undefined
            src
            dst
            Source
            Destination
        End Enum

        Public Enum PathIOType
            undefined
            STREAM_PATH
        End Enum

        ''' <summary>
        ''' Written for an unset level, host IO id or IO type, so the text always carries all four
        ''' query values.
        ''' </summary>
        Private Const UNDEFINED_TEXT As String = "undefined"

        Public Property ConnectionType As ConnectionTypes = ConnectionTypes.tcp
        Public Property ControlPortHostIp As String = "127.0.0.1"
        Public Property ControlPort As Integer
        Public Property Level As String = UNDEFINED_TEXT
        Public Property Direction As PathIODirectionType = PathIODirectionType.undefined
        Public Property HostIOID As String = UNDEFINED_TEXT
        ''' <summary>
        ''' Null means no type and is printed as undefined.
        ''' </summary>
        Public Property IOType As SystemIoTypes = SystemIoTypes.Null

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Throws FormatException when the text is no PathIO.
        ''' </summary>
        Public Sub New(path As String)
            ' Parsing fills this very instance, and the property defaults stay for any query value
            ' the text leaves out.
            If Not TryFill(path, Me) Then Throw New FormatException("Not a PathIO: " & path)
        End Sub

        ''' <summary>
        ''' The host and port, as tcp://host:port.
        ''' </summary>
        Public ReadOnly Property ControlPortPath As String
            Get
                Return String.Format("{0}://{1}:{2}", ConnectionType, ControlPortHostIp, ControlPort)
            End Get
        End Property

        ''' <summary>
        ''' The same path with the host IP and the port zero-padded, so that an ordinal sort of
        ''' these texts follows the numbers.
        ''' </summary>
        Public ReadOnly Property Sortable As String
            Get
                Return String.Format("{0}://{1}:{2:D5}?l={3}&d={4}&i={5}&t={6}", ConnectionType, IpExtensions.GetSortableIp(ControlPortHostIp), ControlPort, Level, Direction, HostIOID, IOTypeText)
            End Get
        End Property

        Private ReadOnly Property IOTypeText As String
            Get
                Return If(IOType = SystemIoTypes.Null, UNDEFINED_TEXT, IOType.ToString())
            End Get
        End Property

        Public Function ShallowCopy() As PathIO
            ' Every property is a string, integer or enum value, so changing a property on the
            ' copy leaves the original as it was.
            Return DirectCast(Me.MemberwiseClone(), PathIO)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}?l={1}&d={2}&i={3}&t={4}", ControlPortPath, Level, Direction, HostIOID, IOTypeText)
        End Function

        ''' <summary>
        ''' Two paths are equal when their ToString texts match ignoring case, so equality covers
        ''' every property, including the host text exactly as stored.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As PathIO = TryCast(obj, PathIO)
            Return other IsNot Nothing AndAlso String.Equals(Me.ToString(), other.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes the same text with the same comparer that Equals uses, so equal paths hash
            ' equally.
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(Me.ToString())
        End Function

        Public Shared Function TryParse(path As String, ByRef result As PathIO) As Boolean
            ' Parses into a fresh instance, so result is left untouched when the text does not
            ' parse.
            Dim parsed As New PathIO
            If TryFill(path, parsed) Then
                result = parsed
                Return True
            End If
            Return False
        End Function

        Private Shared Function TryFill(path As String, target As PathIO) As Boolean
            Dim uri As Uri = Nothing
            ' Null or empty text fails at once, and so does text that is not an absolute URI.
            If String.IsNullOrEmpty(path) OrElse Not Uri.TryCreate(path, UriKind.Absolute, uri) Then Return False
            Dim connection As ConnectionTypes
            If Not [Enum].TryParse(uri.Scheme, True, connection) Then Return False
            target.ConnectionType = connection
            target.ControlPortHostIp = IpExtensions.CleanIpString(uri.Host)
            ' A path with no written port gives 0 rather than Uri's own value.
            target.ControlPort = If(uri.IsDefaultPort, 0, uri.Port)
            For Each pair In uri.Query.TrimStart("?"c).Split("&"c)
                ' Split into at most two parts, so a value may itself contain "=". A pair with no
                ' "=" is skipped.
                Dim kv() As String = pair.Split(New Char() {"="c}, 2)
                If kv.Length <> 2 Then Continue For
                Dim value As String = Uri.UnescapeDataString(kv(1))
                ' Keys match regardless of case, and unknown keys are ignored. A d or t value that
                ' does not parse keeps the value already there.
                Select Case kv(0).ToLowerInvariant()
                    Case "l"
                        target.Level = value
                    Case "d"
                        Dim d As PathIODirectionType
                        If [Enum].TryParse(value, True, d) Then target.Direction = d
                    Case "i"
                        target.HostIOID = value
                    Case "t"
                        Dim t As SystemIoTypes
                        If [Enum].TryParse(value, True, t) Then target.IOType = t
                End Select
            Next
            ' Succeeds once the scheme parses, whatever the query holds. An empty query leaves
            ' every default in place.
            Return True
        End Function
    End Class
End Namespace
