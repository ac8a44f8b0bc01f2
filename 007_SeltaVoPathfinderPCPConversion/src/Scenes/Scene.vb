' A Scene holds an ordered list of scene items, indexed on each item's OrderIndex, and exposes
' them as a Sap2 sub-object list. It reports item additions through SceneItemAdded. It keeps a
' synced flag under a reader-writer lock and raises IsSyncedChanged plus a property-changed notice
' only when that flag actually flips. SendSyncMessages asks NeedSendSapMessage listeners to send a
' subscription and then a Get for the scene's path. The shared GenerateSceneCreationSapMessages
' builds a delete-then-init sequence that recreates a scene and its numbered steps.
Namespace Scenes
<Sap2.SapObject()> _
Public Class Scene
    Inherits Sap2.SapObject
    Implements ISyncState

#Region "Members"
    ''' <summary>
    ''' Guards m_SceneName and m_IsSynced; every accessor enters with a timeout of -1, so TryEnter
    ''' waits for the lock instead of giving up on contention.
    ''' </summary>
    Private m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
    Public Shared SCENES_ROOT As String = "Scenes#0"
    ''' <summary>
    ''' The path prefixes are built from one another when the type is initialized, so
    ''' SCENE_ROOT_PLUS_ID_SEPERATOR followed by a scene name gives the id path used when generating
    ''' creation messages.
    ''' </summary>
    Public Shared SCENE_ROOT As String = SCENES_ROOT & Sap2.SapMessage.GetObjectSeparator & "Scene"
    Public Shared SCENE_ROOT_PLUS_ID_SEPERATOR As String = SCENE_ROOT & Lwcp.LwcpMessageBase.GetIdSeparator
    Public Shared ITEM_NAME As String = "SceneItem"
    Public Shared ORDER_PROPERTY_NAME As String = "order"
    Public Shared CHANGE_MESSAGE_PROPERTY_NAME As String = "changeMessage"
    Public Shared NAME_PROPERTY_NAME As String = "Name"
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the list's CollectionChanged,
    ''' SubObjectAdded and SubObjectRemoved events.
    ''' </summary>
    Private WithEvents cm_SceneItems As Sap2.SapObjectList(Of ISceneItem)
    Private m_SceneName As String
    Private m_IsSynced As Boolean
    Public Const SCENE_MAX_ITERATOR As Integer = 950
    Public Const SCENE_SYNC_ITERATOR_BASE As Integer = 17000
    Public Shared sm_SceneItems_PropertyName As String = "SceneItems"
    Public Shared sm_SceneName_PropertyName As String = "SceneName"
    Public Shared sm_IsSynced_PropertyName As String = "IsSynced"
    ''' <summary>
    ''' Being Shared, one generator instance serves every Scene, so all scenes draw their sync
    ''' transaction ids from the same source, built from the base and max constants above.
    ''' </summary>
    Shared sm_SyncIdGenerator As New SyncIdGenerator(SCENE_SYNC_ITERATOR_BASE, SCENE_MAX_ITERATOR)
#End Region

#Region "Properties"
    Public Property SyncItemSapPathMessage As Sap2.SapMessageAsSapObject Implements ISyncState.SyncItemSapPathMessage
        Get
            ' The path is the scenes root plus this object's name-with-id, the same path
            ' SendSyncMessages uses; each read builds a new Indi message, and assignments are
            ' ignored.
            Dim objectPath As String = SCENES_ROOT & Sap2.SapMessage.GetObjectSeparator & GetSapObjectNameWithId()
            Return New Sap2.SapMessageAsSapObject(Sap2.SapMessage.Operations.Indi, objectPath, Nothing, Nothing)
        End Get
        Set(value As Sap2.SapMessageAsSapObject)

        End Set
    End Property
    <Sap2.SapSubObjectList()> _
    Public ReadOnly Property SceneItems As Sap2.SapObjectList(Of ISceneItem)
        Get
            Return cm_SceneItems
        End Get
    End Property
    ''' <summary>
    ''' As the SapObjectId this is also what SapId returns; it is set only in the constructor, and
    ''' the getter returns an empty string only if the read lock is not taken.
    ''' </summary>
    <Sap2.SapObjectId()> _
    Public ReadOnly Property SceneName As String
        Get
            Dim name As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                name = m_SceneName
                m_ThreadLocker.ExitReadLock()
            End If
            Return name
        End Get
    End Property

    'IsSynced is a property from ISyncState
    Public Property IsSynced As Boolean Implements ISyncState.IsSynced
        Get
            Dim synced As Boolean = False
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                synced = m_IsSynced
                m_ThreadLocker.ExitReadLock()
            End If
            Return synced
        End Get
        Set(value As Boolean)
            ' The flag is compared and changed under the write lock, but the events are raised
            ' after the lock is released and only when the value changed, so setting the same
            ' value twice raises nothing.
            Dim fireEvent As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                If m_IsSynced <> value Then
                    fireEvent = True
                    m_IsSynced = value
                End If
                m_ThreadLocker.ExitWriteLock()

            End If
            If fireEvent Then
                OnIsSyncChanged(value)
                OnSapObjectPropertyChanged(sm_IsSynced_PropertyName, Nothing)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property SapId As String
        Get
            Return SceneName
        End Get
    End Property

#End Region

#Region "Events"
    Public Event SceneItemAdded As EventHandler(Of SceneItemAddedEventArgs)
    Public Event NeedSendSapMessage As ISyncState.NeedSendSapMessageEventHandler Implements ISyncState.NeedSendSapMessage
    Public Event IsSyncedChanged As ISyncState.IsSyncedChangedEventHandler Implements ISyncState.IsSyncedChanged


    Private Sub OnSceneItemAdded(e As SceneItemAddedEventArgs)
        RaiseEvent SceneItemAdded(Me, e)
    End Sub

    Private Sub OnNeedSendSapMessage(e As Sap2.SapMessage)
        RaiseEvent NeedSendSapMessage(Me, e)
    End Sub

    Private Sub OnIsSyncChanged(synced As Boolean)
        RaiseEvent IsSyncedChanged(Me, New IsSyncedChangedEventArgs(synced, Me))
    End Sub


#End Region

#Region "Constructor"
    ''' <summary>
    ''' The index on SceneItem's OrderIndex property is what GetSceneItem relies on through
    ''' FindItemByIndex.
    ''' </summary>
    Public Sub New(sceneName As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            cm_SceneItems = New Sap2.SapObjectList(Of ISceneItem)
            cm_SceneItems.AddIndex(SceneItem.sm_OrderIndex_PropertyName)
            m_SceneName = sceneName
            m_IsSynced = False
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
#End Region

#Region "Collection Changed Events"
    ''' <summary>
    ''' Only additions of non-null ISceneItem items raise SceneItemAdded; removals, other change
    ''' types, and items of other types are ignored here.
    ''' </summary>
    Private Sub cm_SceneItems_CollectionChanged(sender As Object, e As Collections.ISACollectionChangedEventArgs) Handles cm_SceneItems.CollectionChanged
        If e.ChangedItem Is Nothing = False Then
            Dim changedSceneItem As ISceneItem = TryCast(e.ChangedItem, ISceneItem)
            If changedSceneItem Is Nothing = False Then
                If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                    OnSceneItemAdded(New SceneItemAddedEventArgs(Me, changedSceneItem))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Add and remove notifications from the list are handed to the base class helpers with False
    ''' as the third argument.
    ''' </summary>
    Private Sub cm_SceneItems_SubObjectAdded(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles cm_SceneItems.SubObjectAdded
        _SubObjectAdded(sender, e, False)
    End Sub

    Private Sub cm_SceneItems_SubObjectRemoved(sender As Object, e As Sap2.SubObjectAddRemoveEventArgs) Handles cm_SceneItems.SubObjectRemoved
        _SubObjectRemoved(sender, e, False)
    End Sub
#End Region

#Region "Service Request Methods"
    Public Sub SendSyncMessages() Implements ISyncState.SendSyncMessages
        'Propagate sync messages to slaves
        Const depth As Integer = -1 'All subs of all subs of all subs

        Dim sapObjectId As String = GetSapObjectNameWithId()
        Dim sceneObjectPath As String = SCENES_ROOT & Sap2.SapMessage.GetObjectSeparator & sapObjectId
        ' The subscription is raised first and the Get second, so NeedSendSapMessage listeners
        ' receive them in that order.
        Dim sceneSubMessage As New Sap2.SapMessage(Sap2.SapMessage.Operations.Sub, sceneObjectPath, Nothing, Nothing)
        sceneSubMessage.SystemItem_MaxDepth = depth

        'Send subscription
        OnNeedSendSapMessage(sceneSubMessage)

        ' Each call takes a new transaction id from the shared generator; an existing Trxi system
        ' item on the Get is overwritten, otherwise a new one is appended.
        Dim syncTxid As Integer = sm_SyncIdGenerator.GetNewSyncTxid
        Dim sceneGetMessage As New Sap2.SapMessage(Sap2.SapMessage.Operations.Get, sceneObjectPath, Nothing, Nothing)
        sceneGetMessage.SystemItem_MaxDepth = depth
        sceneGetMessage.SystemItem_Done = True
        If sceneGetMessage.TrySetSystemItemByName(Sap2.SapMessageSystemItem.Types.Trxi, (syncTxid).ToString) = False Then
            sceneGetMessage.SystemItemList.Add(New Sap2.SapMessageSystemItem(Sap2.SapMessageSystemItem.Types.Trxi, (syncTxid).ToString))
        End If

        'Send first get
        OnNeedSendSapMessage(sceneGetMessage)

    End Sub
    ''' <summary>
    ''' Text that is not an integer yields Nothing: "3" looks up order index 3, while "x" returns
    ''' Nothing without touching the list.
    ''' </summary>
    Public Function GetSceneItem(orderIndex As String) As ISceneItem
        Dim foundItem As ISceneItem = Nothing
        Dim intOrderIndex As Integer
        If Integer.TryParse(orderIndex, intOrderIndex) Then
            foundItem = GetSceneItem(intOrderIndex)
        End If
        Return foundItem
    End Function
    Public Function GetSceneItem(orderIndex As Integer) As ISceneItem
        Dim foundItem As ISceneItem = Nothing
        ' The lookup goes through the OrderIndex index added in the constructor; a hit that is not
        ' an ISceneItem still returns Nothing.
        Dim sceneItemObj As Object = cm_SceneItems.FindItemByIndex(SceneItem.sm_OrderIndex_PropertyName, orderIndex)
        If sceneItemObj Is Nothing = False Then
            foundItem = TryCast(sceneItemObj, ISceneItem)
        End If
        Return foundItem
    End Function
    ''' <summary>
    ''' Returns False when no item has that order index or when the list's TryRemove fails.
    ''' </summary>
    Public Function TryRemoveSceneItem(orderIndex As String) As Boolean
        Dim removedFromScene As Boolean = False
        Dim itemToRemove As ISceneItem = GetSceneItem(orderIndex)
        If itemToRemove Is Nothing = False Then
            removedFromScene = cm_SceneItems.TryRemove(itemToRemove, Nothing)
        End If
        Return removedFromScene
    End Function
    Public Function TryRemoveSceneItem(orderIndex As Integer) As Boolean
        ' The integer is turned into text and parsed back, so both overloads share one path.
        Return TryRemoveSceneItem(orderIndex.ToString)
    End Function
    ''' <summary>
    ''' Walks the items in list order and returns the first positive RouterId among IRouteSceneItem
    ''' entries, skipping other item types and zero or negative ids; 0 means none was found.
    ''' </summary>
    Public Function GetRouterId() As Integer
        Dim routerId As Integer = 0
        For Each item As ISceneItem In SceneItems
            Dim routeSceneItem As IRouteSceneItem = TryCast(item, IRouteSceneItem)
            If routeSceneItem Is Nothing = False AndAlso routeSceneItem.RouterId > 0 Then
                routerId = routeSceneItem.RouterId
                Exit For
            End If
        Next
        Return routerId
    End Function
#End Region

#Region "Base Override"
    Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)
        ' Dictionary.Add throws if the base result already holds a "SceneItems" key.
        Dim subLists As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists

        subLists.Add(sm_SceneItems_PropertyName, SceneItems)

        Return subLists
    End Function
#End Region


#Region "Item 1 Request Methods"
    Public Function GenerateItemOneRequest() As Sap2.SapMessage
        ' Builds a Get for the item whose id is "1"; because SceneItem's SapId is its OrderIndex,
        ' this addresses the item at order index 1.
        Dim msgStr As String = SCENES_ROOT & Sap2.SapMessage.GetObjectSeparator & GetSapObjectNameWithId() & Sap2.SapMessage.GetObjectSeparator & Sap2.SapObject.GetSapObjectNameByType(GetType(SceneItem)) & Lwcp.LwcpMessageBase.GetIdSeparator & "1"
        Dim getMessage As New Sap2.SapMessage(Sap2.SapMessage.Operations.Get, msgStr, Nothing, Nothing)
        Return getMessage
    End Function
#End Region

#Region "Convert Scene to Sap"
    ''' <summary>
    ''' Example: scene "A" with two steps returns four messages: a Del on the scene id path, an Init
    ''' carrying the Name property, then two Inits on the item path with order 1 and 2, each
    ''' carrying its step's message string. An empty step list still yields the Del and the scene
    ''' Init.
    ''' </summary>
    Public Shared Function GenerateSceneCreationSapMessages(sceneName As String, sceneSteps As Generic.List(Of Sap2.SapMessage)) As Generic.List(Of Sap2.SapMessage)
        Dim messageList As New Generic.List(Of Sap2.SapMessage)

        Dim sceneIdPath As String = SCENE_ROOT_PLUS_ID_SEPERATOR & sceneName
        Dim sceneItemPath As String = sceneIdPath & Sap2.SapMessage.GetObjectSeparator & ITEM_NAME

        'Send a delete first
        Dim msg As New Sap2.SapMessage(Sap2.SapMessage.Operations.Del, sceneIdPath, Nothing, Nothing)
        messageList.Add(msg)

        'Send init for scene
        Dim sceneNameProperty As New Sap2.SapMessageProperty(NAME_PROPERTY_NAME, sceneName)
        msg = New Sap2.SapMessage(Sap2.SapMessage.Operations.Init, sceneIdPath, New Generic.List(Of String)({sceneNameProperty.ToString}), Nothing)
        messageList.Add(msg)

        'Now add all the steps as init messages
        Dim i As Integer = 0
        For Each sceneStep As Sap2.SapMessage In sceneSteps
            Dim propertyList As New Generic.List(Of String)
            i = i + 1
            Dim orderProperty As New Sap2.SapMessageProperty(ORDER_PROPERTY_NAME, i.ToString)
            Dim changeMessageProperty As New Sap2.SapMessageProperty(CHANGE_MESSAGE_PROPERTY_NAME, sceneStep.ToMessageString(False))

            propertyList.Add(orderProperty.ToString)
            propertyList.Add(changeMessageProperty.ToString)

            msg = New Sap2.SapMessage(Sap2.SapMessage.Operations.Init, sceneItemPath, propertyList, Nothing)
            messageList.Add(msg)
        Next

        Return messageList
    End Function
#End Region

#Region "ISapObjectPropertyValues"
    ''' <summary>
    ''' Ignores the name and value and returns a new empty list.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
        Return New List(Of String)
    End Function

    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
        Dim obj As Object = Nothing
        ' Names match case-insensitively. IsSynced is boxed and so never falls through, while an
        ' unmatched name leaves obj Nothing and defers to the base lookup.
        If String.Equals(PropertyName, sm_SceneName_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            obj = SceneName
        ElseIf String.Equals(PropertyName, Sap2.SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            obj = FriendlyName
        ElseIf String.Equals(PropertyName, sm_IsSynced_PropertyName, StringComparison.OrdinalIgnoreCase) Then
            obj = IsSynced
        End If

        If obj Is Nothing Then
            obj = MyBase.GetBasePropertyValueByName(PropertyName)
        End If
        Return obj
    End Function

#End Region
End Class
End Namespace
