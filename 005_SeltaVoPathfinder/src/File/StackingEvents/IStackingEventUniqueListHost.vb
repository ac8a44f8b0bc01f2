' Lets a list owner receive list change notices and validate item names for uniqueness.
Imports System.ComponentModel

Namespace File.StackingEvents
    Public Interface IStackingEventUniqueListHost
        Sub OnListChanged(e As ListChangedEventArgs)
        ''' <summary>
        ''' conformedName is ByRef with an empty default, so the host can hand back an adjusted name
        ''' alongside the Boolean verdict.
        ''' </summary>
        Function UniqueItemName(ByRef sender As IStackingEventUniqueListItem, ByVal nameToValidate As String, Optional ByRef conformedName As String = "") As Boolean
    End Interface
End Namespace
