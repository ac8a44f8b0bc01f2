' Defines event argument types for cluster notifications. Some carry no data and only signal an
' event. Others carry a join state, an IP address whose connections should be removed, a received
' change message with its origin, or a local loop client.
Imports System.Net

Public Class ClusterNodeNeedsWriteEventArgs
  Inherits EventArgs
End Class

Namespace Clustering
  Public Class NodeSyncTimeChangedEventArgs
    Inherits EventArgs
  End Class

  Public Class ConsolidatedNodeStatesChangedEventArgs
    Inherits EventArgs
  End Class

  Public Class JoinStateChangedEventArgs
    Inherits EventArgs
    Public Property State As JoinState
    Public Sub New(state As JoinState)
      Me.State = state
    End Sub
  End Class

  Public Class NeedRemoveConnectionsFromEventArgs
    Inherits EventArgs
    Public Property RemoveConnectionsFromIp As IPAddress
    Public Sub New(removeConnectionsFromIp As IPAddress)
      Me.RemoveConnectionsFromIp = removeConnectionsFromIp
    End Sub
  End Class

  Public Class ReceivedChangeMessageToProcessEventArgs
    Inherits EventArgs
    Public Property ChangeMessage As Sap2.SapMessage
    ''' <summary>
    ''' True when the change message came from the local side rather than another node.
    ''' </summary>
    Public Property SourceIsLocal As Boolean
    Public Sub New(changeMessage As Sap2.SapMessage, sourceIsLocal As Boolean)
      Me.ChangeMessage = changeMessage
      Me.SourceIsLocal = sourceIsLocal
    End Sub
  End Class


  Public Class AddRemoveLocalLoopClientEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' The same property carries the local loop client whether it is being added or removed.
    ''' </summary>
    Public Property AddedLocalLoopClient As Internal.LocalLoopClient
    Public Sub New(addedLocalLoopClient As Internal.LocalLoopClient)
      Me.AddedLocalLoopClient = addedLocalLoopClient
    End Sub
  End Class
End Namespace
