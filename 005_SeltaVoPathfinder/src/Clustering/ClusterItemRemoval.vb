Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering
    ''' <summary>
    ''' The record (tombstone) of a removed cluster item: which object went, and when. Its id is the
    ''' removed object's path.
    ''' </summary>
    <SapObject("ClusterItemRemoval", True)>
    Public Class ClusterItemRemoval
        Inherits SapObject
        Implements IClusterData, IGenerateSap2InitMessages

        ''' <summary>
        ''' The removed object's type and id; it is also this record's SapId.
        ''' </summary>
        Public Shared sm_ObjectTypeAndId_PropertyName As String = "ObjectTypeAndId"
        ''' <summary>
        ''' The wire name is "RemovalDateTime". It is used for the init message, for by-name access
        ''' and for change notifications, even though the property itself is LastUpdate.
        ''' </summary>
        Public Shared sm_RemovedDateTime_PropertyName As String = "RemovalDateTime"

        ''' <summary>
        ''' Set once in the constructor, with no setter.
        ''' </summary>
        Private m_ObjectTypeAndId As String
        ''' <summary>
        ''' The removal time, which doubles as the record's IClusterData LastUpdate.
        ''' </summary>
        Private m_LastUpdate As DateTimeOffset

        Public Sub New(objectTypeAndId As String)
            ' Without an explicit time, the removal is stamped with the current local time and
            ' offset.
            Me.New(objectTypeAndId, DateTimeOffset.Now)
        End Sub

        Public Sub New(objectTypeAndId As String, removalDateTime As DateTimeOffset)
            m_ObjectTypeAndId = objectTypeAndId
            m_LastUpdate = removalDateTime
        End Sub

        <SapObjectId()>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property ObjectTypeAndId As String
            Get
                Return m_ObjectTypeAndId
            End Get
        End Property

        ''' <summary>
        ''' The id is the removed object's path. Two records for the same object therefore share one
        ''' SapId.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return m_ObjectTypeAndId
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property LastUpdate As DateTimeOffset Implements IClusterData.LastUpdate
            Get
                Return m_LastUpdate
            End Get
            Set(value As DateTimeOffset)
                If m_LastUpdate <> value Then
                    m_LastUpdate = value
                    ' The change is announced under the RemovalDateTime name, the same key used in
                    ' messages, rather than as LastUpdate.
                    OnSapObjectPropertyChanged(sm_RemovedDateTime_PropertyName)
                End If
            End Set
        End Property

        Public Overrides Property PrimaryObjectPath As String Implements IClusterData.PrimaryObjectPath
            Get
                Return MyBase.PrimaryObjectPath
            End Get
            Set(value As String)
                MyBase.PrimaryObjectPath = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing when the message has no ObjectTypeAndId.
        ''' </summary>
        Public Shared Function FromSapMessage(message As SapMessage) As ClusterItemRemoval
            Dim idProp As SapMessageProperty = Nothing
            Dim timeProp As SapMessageProperty = Nothing
            ' A message without the id property yields Nothing, not a record.
            If Not message.TryGetProperty(sm_ObjectTypeAndId_PropertyName, idProp) Then Return Nothing
            ' If the message has no removal time, the record is dated now.
            Dim removed As DateTimeOffset = DateTimeOffset.Now
            Dim converted As Boolean
            If message.TryGetProperty(sm_RemovedDateTime_PropertyName, timeProp) Then
                SapMessage.TryParseDateTime(timeProp.Value, False, converted, removed)
            End If
            Return New ClusterItemRemoval(idProp.Value, removed)
        End Function

        Public Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage) Implements IGenerateSap2InitMessages.GenerateSap2InitMessages
            ' A separator is appended only when basePath lacks one, so it is never doubled. With
            ' the default empty basePath, the path is the separator followed by
            ' GetSapObjectNameWithId.
            Dim path As String = If(basePath.EndsWith(SapMessage.GetObjectSeparator), basePath, basePath & SapMessage.GetObjectSeparator) & GetSapObjectNameWithId()
            ' Both the id and the removal time travel as properties of the one Init message.
            Dim props As New List(Of String) From {
                New SapMessageProperty(sm_ObjectTypeAndId_PropertyName, ObjectTypeAndId).ToString(),
                New SapMessageProperty(sm_RemovedDateTime_PropertyName, LastUpdate.ToSapDateTimeString).ToString()}
            Dim init As New SapMessage(SapMessage.Operations.Init, path, props, Nothing)
            ' With includeLastUpdate True, the system LastUpdate field carries the same timestamp
            ' as the RemovalDateTime property.
            If includeLastUpdate Then init.SystemItem_LastUpdate = LastUpdate.ToSapDateTimeString
            Return New List(Of SapMessage) From {init}
        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim ret As New List(Of String)
            Dim parsed As DateTimeOffset
            Dim converted As Boolean
            ' Only the removal time can be set by name. The text is cleaned and parsed, and an
            ' unparsable or equal time returns an empty list with no change.
            If String.Equals(PropertyName, sm_RemovedDateTime_PropertyName, StringComparison.OrdinalIgnoreCase) AndAlso
                SapMessage.TryParseDateTime(Lwcp.LwcpMessageProperty.CleanString(value), False, converted, parsed) AndAlso parsed <> LastUpdate Then
                LastUpdate = parsed
                ret.Add(PropertyName)
            End If
            Return ret
        End Function

        Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(PropertyName, sm_ObjectTypeAndId_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ret = ObjectTypeAndId
            ElseIf String.Equals(PropertyName, sm_RemovedDateTime_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ' The time is returned as a SAP date-time string rather than the DateTimeOffset
                ' itself.
                ret = LastUpdate.ToSapDateTimeString
            End If
            If ret Is Nothing Then ret = GetBasePropertyValueByName(PropertyName)
            Return ret
        End Function
    End Class
End Namespace
