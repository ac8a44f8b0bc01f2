Namespace MulticastGpio
    ''' <summary>
    ''' One pin of one Livewire channel in a multicast GPIO message: which side (GPI or GPO), the
    ''' pin (1-5), its state ("h"/"l") and, for a pulse, its length as sent on the wire
    ''' (MessagePulseLength 0-63 times PulseMultiplier 10 or 250 ms).
    ''' </summary>
    Public Class PinChange
        Public Enum Gpio_Type
            GPI_Type
            GPO_Type
        End Enum

        Private Const MAXMESSAGEPULSELENGTH As Integer = 63

        Public Property GpioType As Gpio_Type
        Public Property LivewireChannel As Short
        Public Property Pin As Integer
        Public Property PinState As String
        Public Property PulseMultiplier As Integer = 10
        Public Property MessagePulseLength As Integer

        ''' <summary>Pulse length in milliseconds; 0 for a plain state change.</summary>
        Public ReadOnly Property PulseLength As Long
            Get
                Return CLng(MessagePulseLength) * PulseMultiplier
            End Get
        End Property

        ''' <summary>
        ''' Takes the finer multiplier 10 when the length fits in 63 steps of 10 ms, else 250;
        ''' longer lengths are cut to 63 steps. For example 300 gives 30 x 10 and 2000 gives 8 x 250.
        ''' </summary>
        Public Sub SetPulseLength(ByVal milliseconds As Long)
            If milliseconds <= 0 Then
                PulseMultiplier = 10
                MessagePulseLength = 0
            ElseIf milliseconds \ 10 <= MAXMESSAGEPULSELENGTH Then
                PulseMultiplier = 10
                MessagePulseLength = CInt(milliseconds \ 10)
            Else
                PulseMultiplier = 250
                MessagePulseLength = CInt(Math.Min(milliseconds \ 250, MAXMESSAGEPULSELENGTH))
            End If
        End Sub
    End Class
End Namespace
