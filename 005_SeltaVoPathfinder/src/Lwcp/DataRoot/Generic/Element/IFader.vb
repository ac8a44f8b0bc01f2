' Maps the Lwcp elements shared by faders onto string properties: on and off buttons, on and mute
' states, four program and one preview assignment, gain, source id and name, and further fields.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element

    Public Interface IFader
        Inherits ILwcpObject

#Region "IFader Lwcp Elements"
        ' The following are for ALL faders now

        Property OFF_But As String

        Property ON_But As String

        Property ON_State As String
        Property Mute_State As String

        Property Asg_PGM1 As String
        Property Asg_PGM2 As String

        Property Asg_PGM3 As String
        Property Asg_PGM4 As String

        Property Asg_PREV As String

        ''' <summary>
        ''' Gain is a string like every other member here, so any numeric conversion happens in the
        ''' implementation or the caller.
        ''' </summary>
        Property Fader_Gain As String

        Property src_id As String
        Property src_name As String

        Property tt_st As String
        Property tt_prev As String
        Property tt_cr As String

        Property talkback As String

#End Region
    End Interface

End Namespace
