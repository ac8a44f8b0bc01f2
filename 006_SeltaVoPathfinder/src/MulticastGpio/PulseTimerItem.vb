Imports SeltaVo.Pathfinder.Sap2

Namespace MulticastGpio
    ''' <summary>
    ''' One running pulse of the PulseTimer: it ends Duration milliseconds after InitTime, which is
    ''' set when the pulse is made and again when it is restarted.
    ''' </summary>
    <SapObject("pulse", False, False)>
    Public Class PulseTimerItem
        Inherits SapObject

        ''' <summary>
        ''' LwChannel, GpioType and Pin together make up SapId, so pulses on the same channel, side
        ''' and pin share one id.
        ''' </summary>
        Public Property LwChannel As Int16
        Public Property Pin As Int32
        ''' <summary>
        ''' Milliseconds; CompletionTime adds this to InitTime.
        ''' </summary>
        Public Property Duration As Int64
        Public Property PinState As String
        Public Property GpioType As PinChange.Gpio_Type
        Public Property Authoritative As Boolean
        Public Property InitTime As DateTimeOffset

        Public Sub New(ByVal lwChannel As Int16, ByVal pin As Int32, ByVal duration As Int64, ByVal pinState As String, ByVal gpioType As PinChange.Gpio_Type, ByVal authoritative As Boolean)
            Me.LwChannel = lwChannel
            Me.Pin = pin
            Me.Duration = duration
            Me.PinState = pinState
            Me.GpioType = gpioType
            Me.Authoritative = authoritative
            ' The clock is read here, so InitTime is the moment of construction until something
            ' assigns it again.
            Me.InitTime = DateTimeOffset.Now
        End Sub

        ''' <summary>
        ''' This is worked out on each read, so a new InitTime or Duration moves it at once; a
        ''' Duration of 1500 gives a time 1.5 seconds after InitTime.
        ''' </summary>
        Public ReadOnly Property CompletionTime As DateTimeOffset
            Get
                Return InitTime.AddMilliseconds(Duration)
            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                ' String.Format writes the enum by name, so channel 7, GPO_Type and pin 3 give
                ' "7_GPO_Type_3".
                Return String.Format("{0}_{1}_{2}", LwChannel, GpioType, Pin)
            End Get
        End Property

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Return GetBasePropertyValueByName(propertyName)
        End Function

        ''' <summary>
        ''' No property can be set by name here: the call changes nothing and returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal propertyName As String, ByVal value As String) As List(Of String)
            Return New List(Of String)
        End Function
    End Class

    ''' <summary>
    ''' Event data holding one pulse item, fixed at construction.
    ''' </summary>
    Public Class PinPulseEventArgs
        Inherits EventArgs

        Public Sub New(ByVal pulseItem As PulseTimerItem)
            Me.PulseItem = pulseItem
        End Sub

        Public ReadOnly Property PulseItem As PulseTimerItem
    End Class

    Public Class PortAddedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The port number is fixed at construction and can only be read afterwards.
        ''' </summary>
        Public Sub New(ByVal port As Short)
            PortNumber = port
        End Sub

        Public ReadOnly Property PortNumber As Short
    End Class
End Namespace
