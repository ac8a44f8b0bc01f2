' Adds nothing to LivewireAudioDestination; each constructor only hands its arguments to the
' matching base constructor.
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs

    ''' <summary>A destination on a virtual mixing console.</summary>
    <SapObjectAttribute()>
    Public Class MixingDestination
        Inherits LivewireAudioDestination

        ''' <summary>
        ''' Relies on the implicit call to the base parameterless constructor, so no field is set
        ''' here.
        ''' </summary>
        Sub New()
        End Sub

        Sub New(id As Integer, name As String)
            MyBase.New(id, name)
        End Sub

        Sub New(id As Integer, name As String, description As String)
            MyBase.New(id, name, description)
        End Sub

    End Class
End Namespace
