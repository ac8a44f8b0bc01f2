' An interpreter over an Lwcp data root that also diverts to a device branch and takes notice of a
' changed property by name.
Namespace Lwcp
    Public Interface ILwcpInterpreter
        Inherits IInterpreter, Sap2.IDivertsToDeviceBranch

        ReadOnly Property LwcpDataRoot As ILwcpRoot

        Sub ChangedProperty(changedObject As Object, propertyName As String)

    End Interface
End Namespace
