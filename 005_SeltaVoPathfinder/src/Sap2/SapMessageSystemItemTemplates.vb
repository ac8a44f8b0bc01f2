' Holds one shared, read-only system item per keyword in SapMessageSystemItem.Types, most with an
' empty value and a few with fixed defaults. The fields are built once, when the class is first
' used, from the Types strings current at that moment. Every caller gets the same instance rather
' than a copy.
Imports NLog

Namespace Sap2
Public NotInheritable Class SapMessageSystemItemTemplates

    'General Accepted Commands

    Public Shared ReadOnly Ack As New SapMessageSystemItem(SapMessageSystemItem.Types.Ack, "")
    Public Shared ReadOnly Indi As New SapMessageSystemItem(SapMessageSystemItem.Types.Indi, "")

    Public Shared ReadOnly DateTimeStamp As New SapMessageSystemItem(SapMessageSystemItem.Types.DateTimeStamp, "")
    ''' <summary>
    ''' The defaults -1 and AND are set here, and each use of these fields returns the same object.
    ''' </summary>
    Public Shared ReadOnly MaxDepth As New SapMessageSystemItem(SapMessageSystemItem.Types.MaxDepth, "-1")
    Public Shared ReadOnly LongId As New SapMessageSystemItem(SapMessageSystemItem.Types.LongId, "")
    Public Shared ReadOnly PropAttribute As New SapMessageSystemItem(SapMessageSystemItem.Types.PropAttribute, "AND")
    Public Shared ReadOnly Done As New SapMessageSystemItem(SapMessageSystemItem.Types.Done, "")

    Public Shared ReadOnly ShowCluster As New SapMessageSystemItem(SapMessageSystemItem.Types.ShowCluster, "")
    Public Shared ReadOnly ClusterChanges As New SapMessageSystemItem(SapMessageSystemItem.Types.ClusterChanges, "")
    Public Shared ReadOnly ClusterQuiet As New SapMessageSystemItem(SapMessageSystemItem.Types.ClusterQuiet, "")
    Public Shared ReadOnly ClusterNoSync As New SapMessageSystemItem(SapMessageSystemItem.Types.ClusterNoSync, "")
    ''' <summary>
    ''' The timestamp is taken once, when the shared fields are initialised, and never advances. A
    ''' process that first uses this class at start-up keeps its start-up time here.
    ''' </summary>
    Public Shared ReadOnly LastUpdate As New SapMessageSystemItem(SapMessageSystemItem.Types.LastUpdate, DateTimeOffset.Now.ToSapDateTimeString())


    Public Shared ReadOnly Unsorted As New SapMessageSystemItem(SapMessageSystemItem.Types.Unsorted, "")
    Public Shared ReadOnly ContainsProp As New SapMessageSystemItem(SapMessageSystemItem.Types.ContainsProp, "")
    Public Shared ReadOnly ExcludeProps As New SapMessageSystemItem(SapMessageSystemItem.Types.ExcludeProps, "")
    Public Shared ReadOnly IncludeMounts As New SapMessageSystemItem(SapMessageSystemItem.Types.IncludeMounts, "")

    ''' <summary>
    ''' Like the listing templates above it, this carries an empty value and serves only as a
    ''' keyword marker.
    ''' </summary>
    Public Shared ReadOnly Json As New SapMessageSystemItem(SapMessageSystemItem.Types.Json, "")

    'INFI System Data
    Public Shared ReadOnly Trxi As New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, "")
    ''' <summary>
    ''' The transaction items also start with empty values; any value has to come from items built
    ''' elsewhere, since these shared instances are the same for all callers.
    ''' </summary>
    Public Shared ReadOnly Trxid As New SapMessageSystemItem(SapMessageSystemItem.Types.Trxid, "")
    Public Shared ReadOnly Txid As New SapMessageSystemItem(SapMessageSystemItem.Types.Txid, "")

End Class
End Namespace
