Imports SeltaVo.ComponentModel


Namespace Lwcp
    ''' <summary>
    ''' These values don't really have anything to do with behavior they are various LwcpPollCommandItem classes used
    ''' for various common commands.
    ''' </summary>
    Public Class LwcpPollCommandItemTemplates
        Public Shared ReadOnly Empty As New LwcpPollCommandItem("", TimeSpan.FromSeconds(0))
    End Class
End Namespace
