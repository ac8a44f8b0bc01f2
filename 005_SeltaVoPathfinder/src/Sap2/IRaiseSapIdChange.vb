' Objects that raise SapIdChanged with its own event argument type.
Namespace Sap2
    Public Interface IRaiseSapIdChange
        Event SapIdChanged As EventHandler(Of SapIdChangedEventArgs)
    End Interface
End Namespace
