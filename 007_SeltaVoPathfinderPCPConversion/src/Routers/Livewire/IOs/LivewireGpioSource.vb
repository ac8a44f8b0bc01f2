Imports SeltaVo.Pathfinder.Sap2
Namespace Routers.Livewire.IOs
    ''' <summary>
    ''' Represents as Livewire GPIO Source.  Either transmits data to a GPIO panel or trigers GPI events
    ''' </summary>
    <SapObject()>
    Public Class LivewireGpioSource
        Inherits LivewireSource

#Region "Constructor"
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' A GPIO source always reports channel 0, whatever the incoming messages contain.
        ''' </summary>
        Public Overrides Function GetLivewireChannel() As Integer
            Return 0
        End Function

        ''' <summary>
        ''' No GPIO-specific properties are read, so only the base handling applies.
        ''' </summary>
        Public Overrides Sub ProcessSapIoMessage(ByVal message As SapMessage)
            MyBase.ProcessSapIoMessage(message)
        End Sub
#End Region


    End Class
End Namespace
