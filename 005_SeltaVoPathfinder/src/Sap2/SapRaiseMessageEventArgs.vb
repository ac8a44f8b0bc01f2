' Wraps a raised SapMessage with the cluster item it came from; ClusterItem stays Nothing when the
' caller leaves it out.
Imports SeltaVo.Pathfinder.Clustering

Namespace Sap2
Public Class SapRaiseMessageEventArgs
	Inherits EventArgs

    Public Property RaisedMessage As SapMessage
    Public Property ClusterItem As IClusterItem

    Public Sub New(raisedMessage As SapMessage, Optional clusterItem As IClusterItem = Nothing)
        Me.RaisedMessage = raisedMessage
        Me.ClusterItem = clusterItem
    End Sub
End Class
End Namespace
