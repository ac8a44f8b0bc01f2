' Adds two things to IRouter: looking up a single IIO by its PathIO, and removing a whole device
' given its path.
Imports SeltaVo.Pathfinder.PCPConversion.Routers.Livewire.IOs
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire

    Public Interface ILivewireRouter
        Inherits IRouter

        Function GetLwrpIo(path As PathIO) As IIO
        Sub RemoveDevice(devicePath As PathIO)
    End Interface

End Namespace
