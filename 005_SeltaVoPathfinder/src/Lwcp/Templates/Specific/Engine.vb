' Both constructors pass straight to the generic Engine, so this template builds and seeds exactly
' as that base does.
Namespace Lwcp.Templates.Specific
    Public Class Engine : Inherits Generic.Engine.Engine
#Region "Constructors"
        Sub New()
            MyBase.New()
        End Sub

        Sub New(vmixSubmixerCount As Integer, vmodeCount As Integer)
            MyBase.New(vmixSubmixerCount, vmodeCount)
        End Sub
#End Region
    End Class
End Namespace
