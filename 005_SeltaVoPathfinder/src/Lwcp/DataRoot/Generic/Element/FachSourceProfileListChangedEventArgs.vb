' Event data that carries the one SourceProfile affected by a change to a profile list. The
' parameterless constructor leaves the profile as Nothing.
Namespace Lwcp.DataRoot.Generic.Element
Public Class FachSourceProfileListChangedEventArgs
    Inherits EventArgs

    Public Property Profile() As SourceProfile
    Public Sub New()
        Me.Profile = Nothing
    End Sub
    Public Sub New(ByVal profile As SourceProfile)
        MyBase.New()
        Me.Profile = profile
    End Sub


End Class
End Namespace
