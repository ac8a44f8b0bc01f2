Namespace Lwcp
    ''' <summary>
    ''' One named property of a message or of a device object, its value held as text.
    ''' </summary>
    Public Interface ILwcpMessageProperty
        Property Name As String
        Property Value As String
    End Interface
End Namespace
