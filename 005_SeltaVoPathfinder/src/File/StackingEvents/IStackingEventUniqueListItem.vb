' Gives a list item a settable link back to the host that checks its name.
Namespace File.StackingEvents
    Public Interface IStackingEventUniqueListItem
        Property Parent As IStackingEventUniqueListHost
    End Interface
End Namespace
