' Extends the SAP interpreter so selected messages from remote cluster nodes are also handed to a
' ClusterRedirection callback that the owner sets. ProcessMessage checks each incoming message,
' invokes the callback when it qualifies, and then passes the message on to the base interpreter's
' normal processing.
Namespace Clustering
    Public Class SapInterpreterWithClusterRedirect
        Inherits Sap2.SapInterpreter

        Public Property ClusterRedirection As Action(Of Sap2.ISapClient, Sap2.SapMessage)

        Public Sub New(Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            MyBase.New(authoritativeSource)
        End Sub

        Public Sub New(client As Sap2.ISapClient, Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            MyBase.New(client, authoritativeSource)
        End Sub

        Public Sub New(root As Sap2.ISapRoot, client As Sap2.ISapClient, Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            MyBase.New(root, client, authoritativeSource)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Drops the callback before base disposal so the delegate and its target are no longer
            ' referenced.
            ClusterRedirection = Nothing
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub ProcessMessage(sender As Sap2.ISapClient, e As Lwcp.MessageReceivedEventArgs(Of Sap2.SapMessage))
            Dim processNormally As Boolean = True
            ' A message qualifies only if it is marked ShowCluster or is a SyncAck, and its
            ' operation is Indi, New, Led or SyncAck.
            If e.TypedMessage.SystemItem_ShowCluster OrElse
                                String.Equals(e.Message.Operation, Sap2.SapMessage.Operations.SyncAck) Then
                If String.Equals(e.TypedMessage.Operation, Sap2.SapMessage.Operations.Indi) OrElse
                            String.Equals(e.TypedMessage.Operation, Sap2.SapMessage.Operations.[New]) OrElse
                            String.Equals(e.TypedMessage.Operation, Sap2.SapMessage.Operations.Led) OrElse
                            String.Equals(e.TypedMessage.Operation, Sap2.SapMessage.Operations.SyncAck) Then
                    Dim client As Internal.InternalConnection = TryCast(sender, Internal.InternalConnection)
                    ' Internal connections are passed over; only other senders whose local
                    ' endpoint host is a remote cluster node reach the callback.
                    If client Is Nothing Then
                        If Cluster.MasterCluster.IsRemoteClusterNode(sender.GetLocalEndpointUri.Host) Then
                            If ClusterRedirection IsNot Nothing Then
                                ClusterRedirection.Invoke(sender, e.TypedMessage)
                            End If
                        End If
                    End If
                End If
            End If
            ' processNormally is not cleared anywhere here, so base processing follows even after
            ' the callback runs.
            If processNormally Then
                MyBase.ProcessMessage(sender, e)
            End If
        End Sub
    End Class
End Namespace
