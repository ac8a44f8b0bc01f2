Namespace Lwrp
''' <summary>
''' Fixed poll commands with their repeat intervals. Each field is one shared instance that every
''' user of the template receives.
''' </summary>
Public Class LwrpPollCommandItemTemplates

    ''' <summary>
    ''' Blank command with a zero interval; it carries no element name.
    ''' </summary>
    Public Shared ReadOnly Empty As New PollCommandItem("", TimeSpan.FromSeconds(0))

    ''' <summary>
    ''' Sanity Poll Command SRC to verify connection with the server
    ''' </summary>
    Public Shared ReadOnly SourceSanityCheck As New PollCommandItem(LwrpRoot.ElementNames.Src, TimeSpan.FromSeconds(240))

    ''' <summary>
    ''' Sanity Poll Command DST to verify connection with the server
    ''' </summary>
    Public Shared ReadOnly DestinationSanityCheck As New PollCommandItem(LwrpRoot.ElementNames.Dst, TimeSpan.FromSeconds(120))

    ''' <summary>
    ''' Sanity Poll Command GPI to verify connection with the server
    ''' </summary>
    Public Shared ReadOnly GpiSanityCheck As New PollCommandItem(LwrpRoot.ElementNames.Gpi, TimeSpan.FromSeconds(120))

    ''' <summary>
    ''' Sanity Poll Command GPO to verify connection with the server
    ''' </summary>
    Public Shared ReadOnly GpoSanityCheck As New PollCommandItem(LwrpRoot.ElementNames.Gpo, TimeSpan.FromSeconds(120))

    ''' <summary>
    ''' Polled every 15 seconds, far more often than the 120 to 240 second checks above.
    ''' </summary>
    Public Shared ReadOnly VerSanityCheck As New PollCommandItem(LwrpRoot.ElementNames.Ver, TimeSpan.FromSeconds(15))

    ''' <summary>
    ''' Two-word literal command, not taken from ElementNames like the others.
    ''' </summary>
    Public Shared ReadOnly CfgGpoSanityCheck As New PollCommandItem("CFG GPO", TimeSpan.FromSeconds(120))

End Class
End Namespace
