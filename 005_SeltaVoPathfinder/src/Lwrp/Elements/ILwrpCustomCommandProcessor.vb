' Lets an element handle an Lwrp command itself, returning the property changes it produced, and
' build the command that sends one property change to equipment.
Namespace Lwrp.Elements
    Public Interface ILwrpCustomCommandProcessor


        Function ProcessCommand(ByVal command As LwrpCommand) As List(Of SapObjectPropertyChangedEventArgs)
        Function GenerateSendToEquipmentCommand(ByVal propertyName As String, ByVal propertyValue As String) As LwrpCommand
    End Interface

End Namespace
