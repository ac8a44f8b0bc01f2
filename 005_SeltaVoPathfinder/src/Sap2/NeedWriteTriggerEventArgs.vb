' Carries no data, so raising the event is the whole signal.
Namespace Sap2
Public Class NeedWriteTriggerEventArgs
	Inherits EventArgs
End Class
End Namespace
