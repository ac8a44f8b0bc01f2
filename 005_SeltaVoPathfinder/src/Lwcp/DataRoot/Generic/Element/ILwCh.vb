Namespace Lwcp.DataRoot.Generic.Element
    ''' <summary>
    ''' A Livewire fader channel.
    ''' </summary>
    Public Interface ILwCh
        Inherits IFader
    End Interface
End Namespace
