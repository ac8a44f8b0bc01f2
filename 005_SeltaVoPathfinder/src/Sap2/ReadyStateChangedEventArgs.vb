' Carries the new flag, which DeviceManager's Ready setter raises only when the value actually
' changes.
Namespace Sap2
Public Class ReadyStateChangedEventArgs
	Inherits EventArgs

    Public Property ReadyState As Boolean

    Public Sub New(readyState As Boolean)
        Me.ReadyState = readyState
    End Sub
End Class
End Namespace
