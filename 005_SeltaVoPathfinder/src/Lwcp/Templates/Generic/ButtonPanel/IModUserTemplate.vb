' A template that seeds updates and also holds a MOD_USER button panel object.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ButtonPanel

Namespace Lwcp.Templates.Generic.ButtonPanel


    Public Interface IModUserTemplate
        Inherits ILwcpTemplate

        Property ModUser As MOD_USER
    End Interface
End Namespace
