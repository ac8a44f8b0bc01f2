Imports System.IO.Ports

Namespace Serial
    ''' <summary>
    ''' The port name and line settings a SerialPortClient opens its port with (9600 8N1 unless set).
    ''' </summary>
    Public Class SerialPortSettings
        Public Property ComPortName As String
        Public Property BaudRate As Integer = 9600
        Public Property ParityBit As Parity = Parity.None
        Public Property DataBits As Integer = 8
        Public Property StopBit As StopBits = StopBits.One
    End Class
End Namespace
