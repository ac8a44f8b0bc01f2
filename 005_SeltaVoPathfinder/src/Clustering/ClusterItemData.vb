Imports System.Threading
Imports SeltaVo.Pathfinder.Sap2

Namespace Clustering
    ''' <summary>
    ''' The sync record of a cluster item: how it is synchronised and when it last changed.
    ''' A change of LastUpdate is raised as a SAP property change.
    ''' </summary>
    <SapObject()>
    Public Class ClusterItemData
        Inherits SapObject
        Implements IClusterData

        ''' <summary>
        ''' Key under which a changed LastUpdate is announced and looked up by name. By-name lookups
        ''' compare it case-insensitively.
        ''' </summary>
        Public Shared sm_LastUpdate_PropertyName As String = "LastUpdate"
        Public Shared sm_SynchronizeType_PropertyName As String = "SynchronizeType"

        ''' <summary>
        ''' Guards only m_LastUpdate. SynchronizeType is read and written without it.
        ''' </summary>
        Private m_ThreadLocker As New ReaderWriterLockSlim
        Private m_LastUpdate As DateTimeOffset
        Private m_SynchronizeType As SynchronizationTypes

        Public Sub New(synchronizeType As SynchronizationTypes)
            m_SynchronizeType = synchronizeType
            ' Starting at MinValue means the first real timestamp assigned differs and raises a
            ' property change.
            m_LastUpdate = DateTimeOffset.MinValue
        End Sub

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property LastUpdate As DateTimeOffset Implements IClusterData.LastUpdate
            Get
                Dim ret As DateTimeOffset = DateTimeOffset.MinValue
                ' A timeout of -1 waits without limit. If the lock is still not entered, the
                ' getter returns MinValue instead of the field.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_LastUpdate
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(value As DateTimeOffset)
                Dim changed As Boolean = False
                ' The compare and the assignment happen under one write lock, so two concurrent
                ' setters cannot both see a difference for the same value.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_LastUpdate <> value Then
                        m_LastUpdate = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' The change is raised only after the write lock is released. A handler that reads
                ' LastUpdate therefore does not re-enter a lock it already holds, which a
                ' ReaderWriterLockSlim created without recursion would reject.
                If changed Then OnSapObjectPropertyChanged(sm_LastUpdate_PropertyName)
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public Property SynchronizeType As SynchronizationTypes
            Get
                Return m_SynchronizeType
            End Get
            Set(value As SynchronizationTypes)
                ' Unlike LastUpdate, this setter raises no property change.
                m_SynchronizeType = value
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

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim ret As New List(Of String)
            Dim parsed As DateTimeOffset
            Dim converted As Boolean
            ' Only LastUpdate can be set by name; any other name, SynchronizeType included,
            ' returns an empty list. The text is cleaned before parsing. Unparsable text, or a
            ' time equal to the current one, leaves the object untouched and also returns an empty
            ' list.
            If String.Equals(PropertyName, sm_LastUpdate_PropertyName, StringComparison.OrdinalIgnoreCase) AndAlso
                SapMessage.TryParseDateTime(Lwcp.LwcpMessageProperty.CleanString(value), False, converted, parsed) AndAlso parsed <> LastUpdate Then
                LastUpdate = parsed
                ' The name is reported as the caller spelled it, not as the stored constant.
                ret.Add(PropertyName)
            End If
            Return ret
        End Function

        Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(PropertyName, sm_LastUpdate_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ret = LastUpdate.ToSapDateTimeString
            ElseIf String.Equals(PropertyName, sm_SynchronizeType_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ret = SynchronizeType
            End If
            ' Names not matched above go to the base lookup.
            If ret Is Nothing Then ret = GetBasePropertyValueByName(PropertyName)
            Return ret
        End Function
    End Class
End Namespace
