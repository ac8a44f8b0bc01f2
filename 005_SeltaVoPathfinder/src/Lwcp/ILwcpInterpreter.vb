Namespace Lwcp
    ''' <summary>
    ''' Adds a read-only Lwcp data root to IInterpreter.
    ''' </summary>
    Public Interface ILwcpInterpreter
        Inherits IInterpreter

        ReadOnly Property LwcpDataRoot As ILwcpRoot

    End Interface
End Namespace
