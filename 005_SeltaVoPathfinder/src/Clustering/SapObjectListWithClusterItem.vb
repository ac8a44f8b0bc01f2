' Generic SAP object list that is also a cluster item, keeping its own ClusterItemData next to the
' list contents. Constructors default synchronization to ExistenceOnly. Overloads taking a
' synchronization type and timestamp replace that data with one carrying the given LastUpdate.
' Sub-object enumeration puts the cluster data ahead of the base list's entries, and init messages
' are empty unless a subclass overrides them.
Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering

    Public MustInherit Class SapObjectListWithClusterItem(Of T As {IClusterItem})
        Inherits SapObjectList(Of T)
        Implements IClusterItem

        Private m_ClusterData As ClusterItemData

        Public Overridable ReadOnly Property ClusterData As ClusterItemData Implements IClusterItem.ClusterData
            Get
                Return m_ClusterData
            End Get
        End Property

        Public Sub New()
            MyBase.New()
            m_ClusterData = New ClusterItemData(SynchronizationTypes.ExistenceOnly)
        End Sub

        Public Sub New(AppendSelf As Boolean)
            MyBase.New(AppendSelf)
            m_ClusterData = New ClusterItemData(SynchronizationTypes.ExistenceOnly)
        End Sub

        Public Sub New(synchronizationType As SynchronizationTypes, dateTime As DateTimeOffset)
            ' Chaining first builds a default ExistenceOnly instance, which the next line
            ' replaces.
            Me.New()
            m_ClusterData = New ClusterItemData(synchronizationType)
            m_ClusterData.LastUpdate = dateTime
        End Sub

        Public Sub New(AppendSelf As Boolean, synchronizationType As SynchronizationTypes, dateTime As DateTimeOffset)
            Me.New(AppendSelf)
            m_ClusterData = New ClusterItemData(synchronizationType)
            m_ClusterData.LastUpdate = dateTime
        End Sub

        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim response As New List(Of ISapObject)
            ' The cluster data always comes first, before the base class's sub-objects.
            response.Add(ClusterData)
            response.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))

            Return response
        End Function

        Public Overridable Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage) Implements IClusterItem.GenerateSap2InitMessages
            Return New List(Of SapMessage)
        End Function

    End Class

End Namespace
