' Holds the cluster's list of hidden items as a SAP object named RemovedItems, each entry a
' ClusterItemRemoval found by its ObjectTypeAndId. Additions come through AddRemoval, directly or
' via ProcessAdditionOfRemoval, and are recorded only while not all cluster nodes are online
' unless forced; a repeat of a known item only moves its LastUpdate forward. Add and remove events
' from the list are passed on to the base object's handlers, and GenerateSap2InitMessages rebuilds
' Init messages for every entry beneath this object's path.
Imports Newtonsoft.Json

Namespace Clustering
    <Sap2.SapObject("RemovedItems")>
    Public Class RemovedClusterItems
        Inherits Sap2.SapObject
        Implements IClusterHide, Sap2.IGenerateSap2InitMessages

        Public Shared sm_RemovedItems_PropertyName As String = "RemovedItems"
        ''' <summary>
        ''' WithEvents so the list's add and remove events reach the two handlers below.
        ''' </summary>
        Private WithEvents cm_RemovedItems As Sap2.SapObjectList(Of ClusterItemRemoval)
        <Sap2.SapSubObjectList(GetType(ClusterItemRemoval))>
        Public ReadOnly Property RemovedItems As Sap2.SapObjectList(Of ClusterItemRemoval)
            Get
                Return cm_RemovedItems
            End Get
        End Property

        Public Overrides ReadOnly Property SapId() As String
            Get
                Return "0"
            End Get
        End Property

        Public Sub New()
            cm_RemovedItems = New Sap2.SapObjectList(Of ClusterItemRemoval)
            ' Index on ObjectTypeAndId that AddRemoval and ProcessRemovalOfRemoval use to find
            ' existing entries.
            cm_RemovedItems.AddIndex(ClusterItemRemoval.sm_ObjectTypeAndId_PropertyName, True)
        End Sub

        Private Sub cm_RemovedItems_SubObjectAdded(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectAdded
            ' Forwards the list's event to the base SapObject handler; the removed event below
            ' does the same.
            _SubObjectAdded(sender, e)
        End Sub

        Private Sub cm_RemovedItems_SubObjectRemoved(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles cm_RemovedItems.SubObjectRemoved
            _SubObjectRemoved(sender, e)
        End Sub

        Public Sub AddRemoval(item As ClusterItemRemoval, force As Boolean) Implements Clustering.IClusterHide.AddRemoval
            ' While every node is online nothing is recorded unless force is True.
            If Not Cluster.MasterCluster.AreAllOnline OrElse force Then
                Dim foundItem As Object = Nothing
                foundItem = RemovedItems.FindItemByIndex(ClusterItemRemoval.sm_ObjectTypeAndId_PropertyName, item.ObjectTypeAndId)
                If foundItem Is Nothing Then
                    RemovedItems.Add(item)
                Else
                    Dim castItem As ClusterItemRemoval = TryCast(foundItem, ClusterItemRemoval)
                    ' Keeps the newest time: a stored 10:00 entry becomes 10:05 when an item
                    ' stamped 10:05 arrives, but stays 10:00 for one stamped 09:00.
                    If castItem IsNot Nothing AndAlso
                            item.LastUpdate > castItem.LastUpdate Then
                        castItem.LastUpdate = item.LastUpdate
                    End If
                End If
            End If
        End Sub

        Public Sub ProcessAdditionOfRemoval(ObjectPath As String) Implements Clustering.IClusterHide.ProcessAdditionOfRemoval
            ' Passes force False, so this call has no effect while all nodes are online.
            Me.AddRemoval(New ClusterItemRemoval(ObjectPath), False)
        End Sub

        Public Sub ProcessRemovalOfRemoval(ObjectPath As String) Implements Clustering.IClusterHide.ProcessRemovalOfRemoval
            Dim foundItem As Object = Nothing
            ' The object path is looked up in the ObjectTypeAndId index; with no match nothing is
            ' removed.
            foundItem = Me.RemovedItems.FindItemByIndex(ClusterItemRemoval.sm_ObjectTypeAndId_PropertyName, ObjectPath)
            If foundItem IsNot Nothing Then
                Me.RemovedItems.TryRemove(foundItem, Nothing)
            End If
        End Sub

        Public Function GenerateSap2InitMessages(Optional ByVal basePath As String = "", Optional includeLastUpdate As Boolean = False) As System.Collections.Generic.List(Of Sap2.SapMessage) Implements Sap2.IGenerateSap2InitMessages.GenerateSap2InitMessages
            Dim returnVal As New List(Of Sap2.SapMessage)
            Dim thisBasePath As String
            ' Path examples: basePath "Cluster" becomes "Cluster" + separator + name-with-id +
            ' separator; a basePath already ending in the separator gets no second one; an empty
            ' basePath starts at this object's name-with-id.
            If Not String.Equals(basePath, String.Empty) Then
                If basePath.EndsWith(Sap2.SapMessage.GetObjectSeparator()) Then
                    thisBasePath = basePath + Me.GetSapObjectNameWithId + Sap2.SapMessage.GetObjectSeparator()
                Else
                    thisBasePath = basePath + Sap2.SapMessage.GetObjectSeparator + Me.GetSapObjectNameWithId + Sap2.SapMessage.GetObjectSeparator()
                End If
            Else
                thisBasePath = Me.GetSapObjectNameWithId + Sap2.SapMessage.GetObjectSeparator()
            End If

            For Each removedItem As ClusterItemRemoval In Me.RemovedItems
                ' Each entry builds its own messages beneath the path assembled above.
                returnVal.AddRange(removedItem.GenerateSap2InitMessages(thisBasePath, includeLastUpdate))
            Next

            Return returnVal
        End Function

        Public Overrides Function GetSapObjectName() As String
            Return "RemovedItems"
        End Function

        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
            Dim returnVal As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists()
            returnVal.Add(sm_RemovedItems_PropertyName, Me.RemovedItems)
            Return returnVal
        End Function

        Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
            Dim returnVal As Object = Nothing
            ' FriendlyName is matched ignoring case; any other name, or a FriendlyName that is
            ' Nothing, falls through to the base lookup.
            If String.Equals(PropertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                returnVal = FriendlyName
            End If
            If returnVal Is Nothing Then
                returnVal = GetBasePropertyValueByName(PropertyName)
            End If
            Return returnVal
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            ' Accepts no property changes: nothing is set and an empty list is returned.
            Return New List(Of String)
        End Function
    End Class
End Namespace
