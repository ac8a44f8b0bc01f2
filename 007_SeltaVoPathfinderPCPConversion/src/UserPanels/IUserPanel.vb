' A user panel is a SAP object with sync state, a name, a caption and its own properties. It holds
' a list of IUserControl items that can be added, removed by object or by name, fetched singly or
' all at once. It raises events when a panel property or the panel definition changes. SAP
' messages for the panel enter through ProcessSapUserPanelMessage.
Imports SeltaVo.Pathfinder.PCPConversion.Command
Imports SeltaVo.Pathfinder.PCPConversion.UserPanels.Controls
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.PCPConversion.Events

Namespace UserPanels
    Public Interface IUserPanel

        Inherits ISapObject, ISyncState

        Event PanelPropertyChanged As EventHandler(Of PanelControlChangedEventArgs)

        Property Name() As String
        Property Caption() As String

        ReadOnly Property UserControls() As SapObjectList(Of IUserControl)
        ReadOnly Property Properties() As SapObjectList(Of UserPanelProperty)

        Event PanelDefinitionChanged As EventHandler(Of PanelDefinitionChangedEventArgs)

        Sub AddControl(ByVal control As IUserControl)

        Sub RemoveControl(ByVal control As IUserControl)
        Sub RemoveControl(ByVal controlName As String)

        Function GetControl(ByVal controlName As String) As IUserControl

        Function GetAllControls() As IList(Of IUserControl)
        Function GetPropertyValue(ByVal propertyName As String) As String

        ''' <summary>
        ''' CreatedNewControl is passed ByRef, so the method can write back to the caller whether
        ''' handling this message created a new control.
        ''' </summary>
        Sub ProcessSapUserPanelMessage(ByVal sapMessage As SapMessage, ByRef CreatedNewControl As Boolean)

    End Interface
End Namespace
