''' <summary>
''' Pairs a string with a timestamp. Constructors chain: String defaults to empty, and Timestamp
''' defaults to DateTimeOffset.Now unless one is supplied; a Nothing source leaves String Nothing.
''' </summary>
Public Class TimestampedStringEventArgs
    Inherits EventArgs

    Public Property Timestamp() As DateTimeOffset
    Public Property [String]() As String

    Public Sub New()
        [String] = String.Empty
        Timestamp = DateTimeOffset.Now
    End Sub

    Public Sub New(ByVal source As String)
        Me.New()
        [String] = source
    End Sub

    Public Sub New(ByVal source As String, ByVal timeStamp As DateTimeOffset)
        Me.New(source)
        Me.Timestamp = timeStamp
    End Sub
End Class
