Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering
    ''' <summary>
    ''' The root of the cluster (ClusterManager#0): it holds the cluster's nodes and the removal
    ''' records, kept in clusterremovals.txt in the data directory.
    ''' </summary>
    <SapObject("ClusterManager", False, False, False), SapSubObjectList(GetType(ClusterNode))>
    Public Class ClusterManager
        Inherits ClusterServiceManagerAsList(Of ClusterNode)

        Private ReadOnly m_RemovalDataStore As IStoreClusterRemovals

        Public Sub New()
            MyBase.New(True)
            m_RemovalDataStore = New RemovalSapMessageFlatFile(System.IO.Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, "clusterremovals.txt"))
        End Sub

        Public Overrides ReadOnly Property SapId As String
            Get
                Return "0"
            End Get
        End Property

        Public Overrides Function GetSapObjectName() As String
            Return "ClusterManager"
        End Function

        Protected Overrides ReadOnly Property RemovalDataStore As IStoreClusterRemovals
            Get
                Return m_RemovalDataStore
            End Get
        End Property

        Protected Overrides ReadOnly Property _IsLoading As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The ClusterAdmin password that the Users list writes to clusterpw.txt; empty when there
        ''' is none.
        ''' </summary>
        Public Shared Function GetClusterUserPassword() As String
            Dim passwordFile As String = System.IO.Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, "clusterpw.txt")
            If System.IO.File.Exists(passwordFile) Then Return System.IO.File.ReadAllText(passwordFile).Trim()
            Return String.Empty
        End Function
    End Class
End Namespace
