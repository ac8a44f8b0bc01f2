' A SAP object inside a scene that supplies the SapMessage for its change and an index giving its
' order.
Imports SeltaVo.Pathfinder.Sap2

Namespace Scenes
    Public Interface ISceneItem
        Inherits ISapObject

        ReadOnly Property ChangeMessage() As SapMessage
        ReadOnly Property OrderIndex() As Integer
    End Interface
End Namespace
