' Specialises the Lwcp system item for this message format by limiting its operators to =, > and
' <. The nested Types class lists the system item type keywords, each a $-prefixed string held in
' a shared property.
Imports NLog

Namespace Sap2
Public Class SapMessageSystemItem
    Inherits SeltaVo.Pathfinder.Lwcp.LwcpMessageSystemItem

    'Operators = >  < =

    Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(Lwcp.LwcpMessageSystemItem).FullName)
    ''' <summary>
    ''' Runs after MyBase.New, so the three operator characters replace whatever set the base
    ''' constructor assigned; both constructors set the same set.
    ''' </summary>
    Public Sub New(ByVal itemType As String, ByVal itemValue As String)
        MyBase.New(itemType, itemValue)
        m_OperatorOptions = {"="c, ">"c, "<"c}
    End Sub
    Public Sub New(ByVal itemType As String, ByVal itemValue As String, ByVal itemOperator As String)
        MyBase.New(itemType, itemValue, itemOperator)
        m_OperatorOptions = {"="c, ">"c, "<"c}
    End Sub

    ''' <summary>
    ''' The keywords are shared properties with setters, so they can be changed at run time. Code
    ''' that has already copied a value, such as the templates, keeps the value it read.
    ''' </summary>
    Public NotInheritable Class Types

        Public Shared Property Ack As String = "$ACK"
        Public Shared Property Indi As String = "$INDI"
        Public Shared Property Trxi As String = "$TRXI"
        Public Shared Property Txid As String = "$TXID"
        Public Shared Property Trxid As String = "$TRXID"

        Public Shared Property Status As String = "$STATUS"
        Public Shared Property Count As String = "$COUNT"
        Public Shared Property Operation As String = "$OP"
        Public Shared Property MaxDepth As String = "$MAX_DEPTH"
        Public Shared Property DateTimeStamp As String = "$TSTAMP"
        Public Shared Property LongId As String = "$LONGID"
        Public Shared Property PropAttribute As String = "$PROPATTR"
        Public Shared Property Done As String = "$DONE"


        Public Shared Property ShowCluster As String = "$SHOW_CLUSTER"
        Public Shared Property ClusterChanges As String = "$CLUSTER_CHANGES"
        Public Shared Property ClusterQuiet As String = "$CLUSTER_QUIET"
        Public Shared Property ClusterNoSync As String = "$CLUSTER_NOSYNC"
        Public Shared Property LastUpdate As String = "$LAST_UPDATE"


        Public Shared Property Unsorted As String = "$UNSORTED"
        Public Shared Property ContainsProp As String = "$CONTAINS_PROP"
        Public Shared Property ExcludeProps As String = "$EXCLUDE_PROPS"
        Public Shared Property IncludeMounts As String = "$INCLUDE_MOUNTS"
        Public Shared Property Json As String = "$JSON"

    End Class


End Class
End Namespace
