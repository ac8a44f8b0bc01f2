' Carries the new version string to handlers of a system version change.
Namespace Lwrp.Elements
Public Class SystemVersionChangedEventArgs
    Inherits EventArgs

    Public Property Version As String
    Public Sub New(ByVal version As String)
        MyBase.New
        Me.Version = version
    End Sub
End Class
End Namespace
