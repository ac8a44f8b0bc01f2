' A template that also carries a numeric element module id.
Namespace Lwcp.Templates.Generic.Element.Modules

    Public Interface IElementModule
        Inherits ILwcpTemplate

        Property ElementModuleId As Integer

    End Interface

End Namespace
