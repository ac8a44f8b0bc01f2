' Declares an empty class whose only member is a parameterless constructor.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    Public Class Add
        Public Sub New()
        End Sub
    End Class
End Namespace
