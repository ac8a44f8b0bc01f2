' A SceneItem pairs an order index with the Sap2 message it represents, both set once in the
' constructor and read under a reader-writer lock. Its SapId is the order index as text, which is
' how a Scene finds and addresses its items. Property lookup by name is read-only.
Namespace Scenes
<Sap2.SapObject()> _
Public Class SceneItem
    Inherits Sap2.SapObject
    Implements ISceneItem

#Region "Members"
    Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
    Private m_ChangeMessage As Sap2.SapMessage
    Private m_OrderIndex As Integer
    Public Shared sm_ChangeMessage_PropertyName As String = "ChangeMessage"
    Public Shared sm_OrderIndex_PropertyName As String = "OrderIndex"
#End Region

#Region "Properties"

    ''' <summary>
    ''' If the read lock is not taken, a fresh empty SapMessage comes back; otherwise the stored
    ''' reference itself is returned.
    ''' </summary>
    Public ReadOnly Property ChangeMessage As Sap2.SapMessage Implements ISceneItem.ChangeMessage
        Get
            Dim message As Sap2.SapMessage = New Sap2.SapMessage
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                message = m_ChangeMessage
                m_ThreadLocker.ExitReadLock()
            End If
            Return message
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 if the read lock is not taken.
    ''' </summary>
    Public ReadOnly Property OrderIndex As Integer Implements ISceneItem.OrderIndex
        Get
            Dim index As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                index = m_OrderIndex
                m_ThreadLocker.ExitReadLock()
            End If
            Return index
        End Get
    End Property

    ''' <summary>
    ''' Order index 4 gives SapId "4", the id used in item paths such as the one
    ''' GenerateItemOneRequest builds.
    ''' </summary>
    Public Overrides ReadOnly Property SapId As String
        Get
            Return OrderIndex.ToString
        End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New(orderIndex As Integer, changeMessage As Sap2.SapMessage)
        If m_ThreadLocker.TryEnterReadLock(-1) Then
            m_ChangeMessage = changeMessage
            m_OrderIndex = orderIndex
            m_ThreadLocker.ExitReadLock()
        End If
    End Sub

#End Region

#Region "ISapObjectPropertyValues"

    ''' <summary>
    ''' Accepts no property changes and returns a new empty list.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' OrderIndex is boxed and never Nothing, so only an unmatched name, or a ChangeMessage or
    ''' FriendlyName that is Nothing, reaches the base lookup.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
        Dim obj As Object = Nothing
        If String.Equals(PropertyName, sm_ChangeMessage_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            obj = ChangeMessage
        ElseIf String.Equals(PropertyName, sm_OrderIndex_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            obj = OrderIndex
        ElseIf String.Equals(PropertyName, Sap2.SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            obj = FriendlyName
        End If

        If obj Is Nothing Then
            obj = MyBase.GetBasePropertyValueByName(PropertyName)
        End If
        Return obj
    End Function
#End Region

End Class
End Namespace
