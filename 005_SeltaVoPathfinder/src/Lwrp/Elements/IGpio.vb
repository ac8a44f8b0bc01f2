' An indexed Lwrp element that is also a Sap2 object, holding its pin states as one string.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements
    Public Interface [IGpio]
        Inherits ILwrpIndexedElement
        Inherits ISapObject

        Property PinStates As String

    End Interface

End Namespace
