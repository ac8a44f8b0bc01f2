' Describes an external process as a Sap2 object: the binary path, its command-line arguments and
' an active flag.
Imports SeltaVo.Pathfinder.Sap2

Namespace Diagnostics
    Public Interface IProcess
        Inherits ISapObject
        Property PathToBinary As String
        Property CommandLineArguments As String
        Property Active As Boolean

    End Interface
End Namespace
