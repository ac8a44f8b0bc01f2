' Two EventArgs types carry received data to event handlers, one holding a byte array and one a
' string. Each parameterless constructor sets an empty value, and the other constructors chain to
' it before assigning their argument.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Text.UTF8Encoding
<Diagnostics.DebuggerStepThrough()> Public Class ReceivedBytesEventArgs
    Inherits EventArgs

    Private _Bytes() As Byte
    Public Property Bytes As Byte()
        Get
            Return _Bytes
        End Get
        Set(value As Byte())
            _Bytes = value
        End Set
    End Property

    Public Sub New()
        MyBase.New
        ' Starts with an empty array so Bytes is not Nothing unless a caller passes or assigns
        ' Nothing.
        Me.Bytes = {}
    End Sub

    Public Sub New(bytes() As Byte)
		MyClass.New()
		Me.Bytes = bytes
	End Sub

	Public Sub New(bytes As IEnumerable(Of Byte))
		MyClass.New()
		Me.Bytes = bytes.ToArray
	End Sub

End Class


Public Class ReceivedStringEventArgs
	Inherits EventArgs

	Private _String As String
	Public Property [String] As String
		Get
			Return _String
		End Get
		Set(value As String)
			_String = value
		End Set
	End Property

	Public Sub New()
		MyBase.New
		Me.String = String.Empty
	End Sub

	Public Sub New(source As String)
		MyClass.New()
		Me.String = source
	End Sub


End Class
