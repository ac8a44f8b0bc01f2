' Event data holding an AppControl with its fader list string before and after a change. The
' constructor takes the previous value first, then the new one.
Namespace Lwcp.DataRoot.Specific.ELEMENT

    Public Class FaderListStringChangedEventArgs : Inherits EventArgs

        Public Property AppControlObject As AppControl
        Public Property FaderListString As String
        Public Property PreviousFaderListString As String

        Public Sub New(appControlObject As AppControl, previousFaderListString As String, faderListString As String)
            Me.AppControlObject = appControlObject
            Me.PreviousFaderListString = previousFaderListString
            Me.FaderListString = faderListString

        End Sub

    End Class

End Namespace
