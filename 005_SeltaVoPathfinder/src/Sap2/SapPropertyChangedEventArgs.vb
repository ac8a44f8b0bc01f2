Imports SeltaVo.Pathfinder.Clustering

Namespace Sap2
''' <summary>
''' Describes a changed property and the message that carries its value.
''' </summary>
Public Class SapPropertyChangedEventArgs
	Inherits EventArgs


    ''' <summary>
    ''' The SapMessage that contains the value 
    ''' </summary>
    ''' <remarks>If the PropertyChanged Event is raised due to a requester mount this will be the SapMessage of the requester object.</remarks>
    Public Property Message As SapMessage
    ''' <summary>
    ''' The SapProperty that changed
    ''' </summary>
    ''' <remarks>If the PropertyChanged Event is raised because of a requester mount this will the requesters path.</remarks>
    Public Property PropertyName As String
    ''' <summary>
    ''' The major object holding the recently changed property.
    ''' </summary>
    ''' <remarks>This is the original object that raised to Event.</remarks>
    Public Property ClusterItem As IClusterItem

    ''' <summary>
    ''' Contains information about whether this property is mounted or not
    ''' </summary>
    Public Property IsMounted As Boolean

    ''' <summary>
    ''' ClusterItem stays Nothing here, so handlers must allow for a missing item.
    ''' </summary>
    Public Sub New(message As SapMessage, propertyName As String, isMounted As Boolean)
        Me.Message = message
        Me.PropertyName = propertyName
        Me.ClusterItem = Nothing
        Me.IsMounted = isMounted
    End Sub

    ''' <summary>
    ''' Use this overload when the change comes from a known cluster item.
    ''' </summary>
    Public Sub New(message As SapMessage, propertyName As String, isMounted As Boolean, clusterItem As IClusterItem)
        Me.Message = message
        Me.PropertyName = propertyName
        Me.ClusterItem = clusterItem
        Me.IsMounted = isMounted
    End Sub
End Class
End Namespace
