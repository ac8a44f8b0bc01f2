' Specific element template that adds nothing to the generic Element class it inherits.
Namespace Lwcp.Templates.Specific
    Public Class Element
        Inherits Generic.Element.Element

    End Class
End Namespace
