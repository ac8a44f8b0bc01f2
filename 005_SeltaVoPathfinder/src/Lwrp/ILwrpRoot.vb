' The root of an Lwrp data tree: single elements as settable properties, indexed element lists, a
' password and levels, and ExecuteUpdate to apply one command and return the resulting property
' changes.
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
    Public Interface ILwrpRoot
        Inherits IDataRoot
        Inherits ISapObject

        Property Ver As Ver
        Property Ip As Ip
        Property [Set] As [Set]
        ''' <summary>
        ''' The lists are read-only properties, so callers add or find items through each list
        ''' instead of replacing it.
        ''' </summary>
        ReadOnly Property Src As LwrpIndexedElementList(Of Src)
        ReadOnly Property Dst As LwrpIndexedElementList(Of Dst)
        ReadOnly Property Inp As LwrpIndexedElementList(Of Inp)
        ReadOnly Property Mix As LwrpIndexedElementList(Of Mix)
        Property Icom As Icom
        ReadOnly Property Gpo As LwrpIndexedElementList(Of Gpo)
        ReadOnly Property Gpi As LwrpIndexedElementList(Of Gpi)
        Property Cfg As Cfg

        Property Passwd As String

        Property Levels As Lvl

        Event _devNewDeviceName As EventHandler

        Function ExecuteUpdate(update As LwrpCommand) As IList(Of SapObjectPropertyChangedEventArgs)

    End Interface
End Namespace
