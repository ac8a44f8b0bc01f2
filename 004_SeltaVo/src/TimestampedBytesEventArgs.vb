<Diagnostics.DebuggerStepThrough()>
Public Class TimestampedBytesEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The parameterless constructor sets an empty array, so Bytes is Nothing only when a
    ''' caller passes Nothing.
    ''' </summary>
    Private _Bytes() As Byte
    Private _Timestamp As DateTimeOffset

    Public Property Bytes() As Byte()
        Get
            Return _Bytes
        End Get
        Set(value As Byte())
            _Bytes = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the time in which this collection of bytes was received by the current process
    ''' </summary>
    Public Property Timestamp() As DateTimeOffset
        Get
            Return _Timestamp
        End Get
        Set(value As DateTimeOffset)
            _Timestamp = value
        End Set
    End Property

    Public Sub New()
        Bytes = New Byte() {}
        Timestamp = DateTimeOffset.Now
    End Sub

    ''' <summary>
    ''' The array reference is stored as given, with no copy. Later writes to the caller's array
    ''' show through Bytes.
    ''' </summary>
    Public Sub New(ByVal bytes() As Byte)
        Me.New()
        Me.Bytes = bytes
    End Sub

    ''' <summary>
    ''' A Byte() argument binds to this overload over the IEnumerable one, because it is more
    ''' specific.
    ''' </summary>
    Public Sub New(ByVal bytes() As Byte, ByVal timeStamp As DateTimeOffset)
        Me.New(bytes)
        Me.Timestamp = timeStamp
    End Sub

    ''' <summary>
    ''' Implicitly copies the specified IEnumerable to Me.Bytes.
    ''' <remarks>If the specified IEnumerable is not already (or implicitly convertible to) of type 
    ''' Byte(), than it will be converted to an array (Byte()).  Any modifications of the original
    ''' collection will not be reflected here, and changes to Me.Bytes will not be reflected by the original collection.
    ''' To avoid this, specify the original collection as type Byte().  This constructor should only 
    ''' be used for collections that are not naturally Byte() compatible.
    ''' </remarks>
    ''' </summary>
    Public Sub New(ByVal bytes As IEnumerable(Of Byte), ByVal timeStamp As DateTimeOffset)
        Me.New()
        ' ToArray always builds a new array, and it throws ArgumentNullException when bytes is
        ' Nothing.
        Me.Bytes = bytes.ToArray
        Me.Timestamp = timeStamp
    End Sub

End Class
