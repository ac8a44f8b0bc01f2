' One control on a user panel: a named SAP object with a SAP path and a list of UserPanelProperty
' items, which GetPropertyValue reads by name. SAP messages for the control arrive through
' ProcessSapUserPanelMessage, and changes are announced through PanelControlChanged.
Imports SeltaVo.Pathfinder.PCPConversion.Command
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.Events

Namespace UserPanels.Controls

    Public Interface IUserControl
        Inherits ISapObject

        Event PanelControlChanged As EventHandler(Of PanelControlChangedEventArgs)

        Property SapPath() As SapMessageAsSapObject
        Property Name() As String

        ReadOnly Property Properties() As SapObjectList(Of UserPanelProperty)

        Sub ProcessSapUserPanelMessage(ByVal sapMessage As SapMessage)
        Function GetPropertyValue(ByVal propertyName As String) As String

    End Interface

End Namespace
