' Handler signature for Response; the sender is typed as ISapRootObject, not Object.
Namespace Net.Sap
    Public Delegate Sub SapObjectResponseEventHandler(sender As ISapRootObject, e As SapObjectResponseEventArgs)
End Namespace
