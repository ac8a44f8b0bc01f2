' A virtual I/O that keeps a reference string and a list of VirtualBaseIo items. AddReferenceList
' accepts a further reference.
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Virtual.IOs
    Public Interface IVirtualIo
        Inherits IIO

        ReadOnly Property Reference() As String
        ReadOnly Property BaseIos() As SapObjectList(Of VirtualBaseIo)

        Sub AddReferenceList(ByVal reference As String)
    End Interface
End Namespace
