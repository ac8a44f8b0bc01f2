' Event data for ListThatRaisesChangeEvent; it carries nothing beyond the signal that the list
' changed.
Namespace Collections.Generic

    Public Class ListDataChangedEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub

    End Class

End Namespace
