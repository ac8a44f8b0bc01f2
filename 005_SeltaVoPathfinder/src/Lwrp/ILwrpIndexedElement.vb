' An Lwrp element addressed by a port id string, with an Equals overload that compares it to
' another indexed element.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
    Public Interface ILwrpIndexedElement
        Inherits ILwrpElement

        Property PortId As String

        Overloads Function Equals(target As ILwrpIndexedElement) As Boolean

    End Interface
End Namespace
