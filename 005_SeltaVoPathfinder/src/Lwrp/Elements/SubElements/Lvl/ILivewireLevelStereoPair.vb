' An indexed LWRP element that is also a Livewire level, and that redeclares ToString with
' Overloads.
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.Pathfinder.Lwrp.Elements.SubElements


Namespace Lwrp.Elements.SubElements.Lvl

    Public Interface ILivewireLevelStereoPair
        Inherits ILwrpIndexedElement, ILivewireLevel

        Overloads Function ToString() As String
    End Interface

End Namespace
