' A Sap2 message built on the Lwcp message, with typed shortcuts for its system items, access to
' any system item by name, and helpers for comparing paths, copying, merging and writing text.
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2
    Public Interface ISapMessage
        Inherits ILwcpMessage


#Region "Boolean System items"

        '''<summary>
        ''' Gets or sets the sap message system item of type 'indi'
        ''' </summary>
        Property SystemItem_Indi As Boolean

        ''' <summary>
        ''' Gets or sets the sap message system item of type 'ack'
        ''' </summary>
        Property SystemItem_Ack As Boolean

        ''' <summary>
        ''' Gets or sets the sap message system item of type 'maxdepth'
        ''' </summary>
        Property SystemItem_MaxDepth As Integer

        ''' <summary>
        ''' Unlike the Boolean flags around it and the Integer depth, the property attribute item is
        ''' read and written as a string.
        ''' </summary>
        Property SystemItem_PropAttribute As String

        Property SystemItem_Done As Boolean
        Property SystemItem_Unsorted As Boolean
        Property SystemItem_ContainsProp As Boolean
        Property SystemItem_ExcludeProps As Boolean
        Property SystemItem_DateTimeStamp As Boolean

        Property SystemItem_LongId As Boolean

        Property SystemItem_ShowCluster As Boolean
        Property SystemItem_ClusterChanges As Boolean
        Property SystemItem_ClusterQuiet As Boolean
        Property SystemItem_ClusterNoSync As Boolean
#End Region

#Region "Other non-game changing items"


        Property SystemItem_LastUpdate As String

        Property SystemItem_Operation As String
        Property SystemItem_IncludeMounts As Boolean

        Property SystemItem_Json As Boolean

        ''' <summary>
        ''' Trxi, Txid and Trxid are three separate string properties; nothing in this interface
        ''' ties them together.
        ''' </summary>
        Property SystemItem_Trxi As String

        Property SystemItem_Txid As String
        Property SystemItem_Trxid As String

#End Region

        ''' <summary>
        ''' ShallowCopy returns the concrete SapMessage type, not the interface.
        ''' </summary>
        Function ShallowCopy() As SapMessage
        Function EquateObjectPaths(pathTwo As String) As Boolean
        Function GetSystemItemByName(name As String) As ILwcpMessageSystemItem

        Function RemoveSystemItemByName(name As String) As Boolean

        ''' <summary>
        ''' The generic setter lets a caller pass a typed value for any named system item, and its
        ''' Boolean reports whether the item was set.
        ''' </summary>
        Function TrySetSystemItemByName(Of T)(name As String, value As T) As Boolean

        ''' <summary>
        ''' This overload takes includeEOM, alongside the parameterless ToMessageString inherited
        ''' from ILwcpMessage.
        ''' </summary>
        Function ToMessageString(includeEOM As Boolean) As String
        ''' <summary>
        ''' GetPropertyList returns a dictionary keyed by string, unlike the inherited PropertyList,
        ''' which is a list of strings.
        ''' </summary>
        Function GetPropertyList() As Dictionary(Of String, SapMessageProperty)

        Function GetSortableObjectPath() As String
        Function StripForSubscriptionAddRemoveComparison() As String


        Function GetParentObjectPath() As String
        Function GetRootServiceObjectPath() As String

        ''' <summary>
        ''' Takes system items in the same ILwcpMessageSystemItem form as the inherited
        ''' SystemItemList.
        ''' </summary>
        Sub MergeAbsentSystemItems(systemItems As IList(Of ILwcpMessageSystemItem))
        ''' <summary>
        ''' IsEquivalentTo takes Object, so implementations have to handle arguments that are not
        ''' messages.
        ''' </summary>
        Function IsEquivalentTo(obj As Object) As Boolean
    End Interface
End Namespace
