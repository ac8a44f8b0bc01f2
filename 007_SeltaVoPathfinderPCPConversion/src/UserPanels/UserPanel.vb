Imports SeltaVo.Pathfinder.PCPConversion.UserPanels.Controls
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports System.Xml
Imports System.Threading
Imports SeltaVo.Collections

Namespace UserPanels
    ''' <summary>
    ''' A panel is identified by its Name (SapId). Its scalar state sits behind one lock, while
    ''' controls and properties live in SapObjectLists whose add and remove events are forwarded as
    ''' panel events.
    ''' </summary>
    <SapObjectAttribute()> Public Class UserPanel
        Inherits SapObject
        Implements ISyncState
        Implements IUserPanel

        ''' <summary>
        ''' Together with PANEL_MAX_ITERATOR, this sets the Trxi range that
        ''' ProcessSapUserPanelMessage accepts as a sync reply.
        ''' </summary>
        Public Const PANEL_SYNC_ITERATOR_BASE As Integer = 16000
        Public Const PANEL_MAX_ITERATOR As Integer = 950
        Public Shared sm_Name_PropertyName As String = "Name"
        Public Shared sm_Caption_PropertyName As String = "Caption"
        Public Shared sm_PanelFileXMLPropertyName As String = "PanelFileXml"
        Public Shared sm_Panels_Root As String = "LegacyPanels#0"
        Public Shared sm_Panel_Request_Type As String = "LegacyPanel"
        Public Shared sm_IsSynced_PropertyName As String = "IsSynced"
        ''' <summary>
        ''' The generator is shared by all panels, so ids come from one sequence for the whole
        ''' process.
        ''' </summary>
        Private Shared sm_SyncIdGenerator As New SyncIdGenerator(PANEL_SYNC_ITERATOR_BASE, PANEL_MAX_ITERATOR)

        ' Event to notify that the object's internal definition (mostly controls) has changed and needs to be serialised/saved
        Public Event PanelDefinitionChanged(sender As Object, e As PanelDefinitionChangedEventArgs) Implements IUserPanel.PanelDefinitionChanged
        ' event that we expose to convert indirect control property changes into control property changes with the Control name.
        Public Event PanelPropertyChanged(sender As Object, e As PanelControlChangedEventArgs) Implements IUserPanel.PanelPropertyChanged
        Public Event IsSyncedChanged(sender As Object, e As IsSyncedChangedEventArgs) Implements ISyncState.IsSyncedChanged
        Public Event NeedSendSapMessage(sender As Object, message As Pathfinder.Sap2.SapMessage) Implements ISyncState.NeedSendSapMessage

        ''' <summary>
        ''' The lock guards only the scalar fields. The control and property lists are handed out
        ''' and changed without it.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim

        Private m_Caption As String
        Private m_Name As String
        Private m_SapPath As SapMessageAsSapObject

        Private WithEvents m_Controls As SapObjectList(Of Controls.IUserControl)
        Private WithEvents m_Properties As SapObjectList(Of UserPanelProperty)

        Private m_IsSynced As Boolean

        Public Property SyncItemSapPathMessage() As Pathfinder.Sap2.SapMessageAsSapObject Implements ISyncState.SyncItemSapPathMessage
            Get
                Dim retVal As New Pathfinder.Sap2.SapMessageAsSapObject
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ' This returns the stored instance itself, so changes made by the caller
                    ' change the panel's sync path without any event.
                    retVal = m_SapPath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retVal
            End Get
            Set(value As Pathfinder.Sap2.SapMessageAsSapObject)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' An equivalent but different instance is not stored and raises no event. The
                    ' panel keeps its existing path object.
                    If Not SapMessage.IsEquivalentTo(CType(m_SapPath, SapMessage), CType(value, SapMessage)) Then
                        m_SapPath = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' Events are raised only after the write lock is released. ReaderWriterLockSlim is
                ' created without recursion support, so a handler that reads a property while the
                ' lock is held would throw.
                If changed Then
                    OnSapObjectPropertyChanged("PanelSapPath", Nothing)
                    OnPanelPropertyChanged(New PanelControlChangedEventArgs(Me.Name, Nothing, "PanelSapPath"))
                End If
            End Set
        End Property
        Public Property Caption As String Implements IUserPanel.Caption
            Get
                Dim retVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_Caption
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retVal
            End Get
            Set(ByVal value As String)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not String.Equals(m_Caption, value) Then
                        m_Caption = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If changed Then
                    OnSapObjectPropertyChanged("Caption", Nothing)
                    OnPanelPropertyChanged(New PanelControlChangedEventArgs(Me.Name, Nothing, "Caption"))
                End If
            End Set
        End Property
        Public Property Name As String Implements IUserPanel.Name
            Get
                Dim retVal As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retVal
            End Get
            Set(ByVal value As String)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not (String.Equals(m_Name, value)) Then
                        m_Name = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If changed Then
                    OnSapObjectPropertyChanged("Name", Nothing)
                    ' Me.Name is read after the assignment, so a rename event carries the new
                    ' name, not the old one.
                    OnPanelPropertyChanged(New PanelControlChangedEventArgs(Me.Name, Nothing, "Name"))
                End If
            End Set
        End Property
        Public ReadOnly Property Properties As SapObjectList(Of UserPanelProperty) Implements IUserPanel.Properties
            Get
                Return m_Properties
            End Get
        End Property
        Public ReadOnly Property UserControls As SapObjectList(Of Controls.IUserControl) Implements IUserPanel.UserControls
            Get
                Return m_Controls
            End Get
        End Property

        Public Property IsSynced() As Boolean Implements ISyncState.IsSynced
            Get
                Dim retVal As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_IsSynced
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retVal
            End Get
            Set(ByVal value As Boolean)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' IsSyncedChanged is raised before the generic property change.
                    If (m_IsSynced <> value) Then
                        changed = True
                        m_IsSynced = value
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If changed Then
                    OnIsSyncChanged(value)
                    OnSapObjectPropertyChanged(sm_IsSynced_PropertyName, Nothing)
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                Return Me.Name
            End Get
        End Property
        Private Sub OnPanelDefinitionChanged(ByVal e As PanelDefinitionChangedEventArgs)
            RaiseEvent PanelDefinitionChanged(Me, e)
        End Sub
        Private Sub OnPanelPropertyChanged(ByVal e As PanelControlChangedEventArgs)
            RaiseEvent PanelPropertyChanged(Me, e)
        End Sub
        Private Sub OnIsSyncChanged(ByVal isSynced As Boolean)
            RaiseEvent IsSyncedChanged(Me, New IsSyncedChangedEventArgs(isSynced, Me))
        End Sub
        Private Sub OnNeedSendSapMessage(ByVal e As Pathfinder.Sap2.SapMessage)
            RaiseEvent NeedSendSapMessage(Me, e)
        End Sub

#Region "constructors"
        Public Sub New()
            ' The lock must exist before any other constructor code runs, because every chained
            ' constructor takes it.
            m_ThreadLocker = New ReaderWriterLockSlim
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Caption = String.Empty
                m_Name = String.Empty

                m_SapPath = New SapMessageAsSapObject
                m_Controls = New SapObjectList(Of Controls.IUserControl)
                m_Properties = New SapObjectList(Of UserPanelProperty)
                m_IsSynced = False
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal name As String)
            Me.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_Name = name
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal name As String, ByVal sapPath As Pathfinder.Sap2.SapMessage)
            Me.New(name)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' An instance that is already a SapMessageAsSapObject is kept as given and shared
                ' with the caller. Any other message is converted.
                Dim sapMessAsObject = TryCast(sapPath, Pathfinder.Sap2.SapMessageAsSapObject)
                If sapMessAsObject IsNot Nothing Then
                    Me.m_SapPath = sapMessAsObject
                Else
                    Me.m_SapPath = SapMessageAsSapObject.FromSapMessage(sapPath)
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Private Sub m_Controls_SubObjectAdded(sender As Object, e As Pathfinder.Sap2.SubObjectAddRemoveEventArgs) Handles m_Controls.SubObjectAdded, m_Properties.SubObjectAdded
            _SubObjectAdded(sender, e, False)
        End Sub
        Private Sub m_Controls_SubObjectRemoved(sender As Object, e As Pathfinder.Sap2.SubObjectAddRemoveEventArgs) Handles m_Controls.SubObjectRemoved, m_Properties.SubObjectRemoved
            _SubObjectRemoved(sender, e, False)
        End Sub
        ''' <summary>
        ''' The handler is attached on add and detached on delete, so removed properties stop
        ''' forwarding changes.
        ''' </summary>
        Private Sub m_Properties_CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs) Handles m_Properties.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim uip As UserPanelProperty = TryCast(e.ChangedItem, UserPanelProperty)
                If uip IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler uip.PanelControlChanged, AddressOf m_Properties_PropertyChanged
                        ' This is an exact, case-sensitive match. Controls are built from the XML
                        ' only when the property is added. Later value changes to it are only
                        ' forwarded as PanelPropertyChanged and never reload controls.
                        If String.Equals(uip.Name, sm_PanelFileXMLPropertyName) Then
                            ' need to add each control in the xml string to this panel
                            SetInitialValuesFromXml(uip.Value)
                        End If
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler uip.PanelControlChanged, AddressOf m_Properties_PropertyChanged
                    End If
                End If
            End If
        End Sub
        Private Sub m_Controls_CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs) Handles m_Controls.CollectionChanged
            If e.ChangedItem IsNot Nothing Then
                Dim ic As Controls.IUserControl = TryCast(e.ChangedItem, Controls.IUserControl)
                If ic IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        ' trigger definition changed event so the owner of the module can serialise and snapshot the module
                        OnPanelDefinitionChanged(New PanelDefinitionChangedEventArgs(m_Name))
                        ' add the handler that chages the event parameters so that they contain the Module name and not the control name
                        AddHandler ic.PanelControlChanged, AddressOf ControlPropertyChanged
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        ' trigger definition changed event so the owner of the module can serialise and snapshot the module
                        OnPanelDefinitionChanged(New PanelDefinitionChangedEventArgs(Me.Name))
                        ' remove the handler that chages the event parameters so that they contain the Module name and not the control name
                        RemoveHandler ic.PanelControlChanged, AddressOf ControlPropertyChanged
                    End If
                End If
            End If
        End Sub
        Private Sub m_Properties_PropertyChanged(sender As Object, e As PanelControlChangedEventArgs)
            ' this is currently only for the xml panel definition property changes
            OnPanelPropertyChanged(New PanelControlChangedEventArgs(Me.Name, Nothing, e.PropertyName))
        End Sub
        Private Sub ControlPropertyChanged(ByVal sender As Object, ByVal e As PanelControlChangedEventArgs)
            ' alter the event data and pass it through
            OnPanelPropertyChanged(New PanelControlChangedEventArgs(Me.Name, e.PanelControl, e.PropertyName))
        End Sub

        ''' <summary>
        ''' External resources are not resolved because XmlResolver is Nothing. XML that fails to
        ''' load is ignored and leaves the controls unchanged.
        ''' </summary>
        Private Sub SetInitialValuesFromXml(ByRef xmlData As String)
            ' need to add each control in the xml string to this panel
            Dim xd As New XmlDocument
            xd.XmlResolver = Nothing
            Dim Sucess As Boolean = False
            Try
                xd.LoadXml(xmlData)
                Sucess = True
            Catch ex As Exception
                ' oh well, unable to load xml data
            End Try
            If Sucess Then
                ' This matches every Control element at any depth. A control whose name already
                ' exists is skipped, not updated. Each added control raises
                ' PanelDefinitionChanged.
                Dim ctrls As XmlNodeList = xd.GetElementsByTagName("Control")
                For Each ctrl As XmlElement In ctrls
                    Dim c As Controls.IUserControl = Controls.UserControl.FromXml(ctrl.OuterXml, Me.Name)
                    If c IsNot Nothing Then
                        If GetControl(c.Name) Is Nothing Then
                            Me.UserControls.Add(c)
                        End If
                    End If
                Next
            End If
        End Sub
#End Region

#Region "public API"
        ''' <summary>
        ''' actually performs the act of requesting the panel definition from the server, this should rarely if ever be needed but can be useful to test the request or to reset the panel definition in the 
        ''' consumer should be exposed via some means on the consuming (not helper) client for general use
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SendSyncMessages() Implements ISyncState.SendSyncMessages
            Dim NonResetPropMessage As Pathfinder.Sap2.SapMessage
            Dim parent, ObjPath, id As String

            ' SapId is the panel Name, so renaming the panel changes the path that every sync
            ' message targets.
            id = Pathfinder.Sap2.SapMessage.EncapsulateObjectId(SapId)
            ObjPath = String.Format("{0}{1}{2}", sm_Panel_Request_Type, LwcpMessageBase.GetIdSeparator, id)
            parent = String.Concat(sm_Panels_Root, CStr(SapMessage.GetObjectSeparator), ObjPath)

            ' before sending a new-panel message, send a delete message to ensure that the loading client removes this panel so the new create message is actually treated as NEW!
            Dim RemovePanelSapObjectMessage As New Pathfinder.Sap2.SapMessage(SapMessage.Operations.Sub, parent, Nothing, Nothing)
            RemovePanelSapObjectMessage.SystemItem_MaxDepth = -1
            OnNeedSendSapMessage(RemovePanelSapObjectMessage)

            NonResetPropMessage = New Pathfinder.Sap2.SapMessage(SapMessage.Operations.Get, parent, Nothing, Nothing)
            ' set the system item to exclude the property list - note that the multistate clients will need to reset the value of this property when they receive properties from a server other than this one, or when they receive the one 
            ' from this server because they loaded a device version without doing the proper get and sync, or other reasons causing this property not to be requested... appologies in advance
            NonResetPropMessage.PropertyList.Add("PanelCurrentStateXml")
            NonResetPropMessage.SystemItem_ExcludeProps = True
            NonResetPropMessage.SystemItem_Done = True
            OnNeedSendSapMessage(NonResetPropMessage)
            ' This blocks the calling thread for 100 ms between the property-excluding Get and the
            ' full Get. Callers on a thread that must not stall should not call this method
            ' directly.
            System.Threading.Thread.Sleep(100)

            ' Only this last message carries the Trxi. Only its completed reply can flip IsSynced,
            ' so it has to stay after the Sub and the first Get.
            Dim PanelSapObjectMessage As New Pathfinder.Sap2.SapMessage(SapMessage.Operations.Get, parent, Nothing, Nothing)
            PanelSapObjectMessage.SystemItem_MaxDepth = -1
            PanelSapObjectMessage.SystemItem_Done = True
            ' add a sync Trxi value to this message so that the responce will generate an UserPanel.IsSynced property change event which will tell clients to do a Sync.Skip().
            Dim syncTxid As Integer = sm_SyncIdGenerator.GetNewSyncTxid()
            ' An existing Trxi item is overwritten; otherwise one is added. The message carries
            ' exactly the generated id.
            If Not PanelSapObjectMessage.TrySetSystemItemByName(SapMessageSystemItem.Types.Trxi, syncTxid.ToString) Then
                PanelSapObjectMessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.Trxi, syncTxid.ToString))
            End If
            OnNeedSendSapMessage(PanelSapObjectMessage)
        End Sub

        Public Sub AddControl(control As Controls.IUserControl) Implements IUserPanel.AddControl
            m_Controls.TryAdd(control, Nothing)
        End Sub
        Public Sub RemoveControl(controlName As String) Implements IUserPanel.RemoveControl
            Dim ctrl As Controls.IUserControl = Nothing
            ctrl = GetControl(controlName)
            If ctrl IsNot Nothing Then
                ' An unknown name does nothing.
                m_Controls.TryRemove(ctrl, Nothing)
            End If
        End Sub
        Public Sub RemoveControl(control As Controls.IUserControl) Implements IUserPanel.RemoveControl
            ' control must not be Nothing.
            RemoveControl(control.Name)
        End Sub
        Public Function GetControl(controlName As String) As Controls.IUserControl Implements IUserPanel.GetControl
            Return m_Controls.GetControl(controlName)
        End Function
        ''' <summary>
        ''' This returns a copy. Changes to the returned list do not affect the panel.
        ''' </summary>
        Public Function GetAllControls() As System.Collections.Generic.IList(Of Controls.IUserControl) Implements IUserPanel.GetAllControls
            Dim retVal As New List(Of Controls.IUserControl)
            For Each uc As Controls.IUserControl In m_Controls
                retVal.Add(uc)
            Next
            Return retVal
        End Function

        ''' <summary>
        ''' This keeps only the first two path elements and turns them into an Indi message. It
        ''' returns Nothing for fewer than two elements or a first element not starting with
        ''' "LegacyPanels" (case-insensitive).
        ''' </summary>
        Private Shared Function ToPanelSapMessage(ByVal message As Pathfinder.Sap2.SapMessage) As Pathfinder.Sap2.SapMessageAsSapObject
            Dim retVal As Pathfinder.Sap2.SapMessageAsSapObject = Nothing
            Dim pe As IList(Of String) = message.GetEnumeratedObjectPath(False)
            If (pe.Count > 1) AndAlso (pe(0).StartsWith("LegacyPanels", StringComparison.OrdinalIgnoreCase)) Then
                Dim p As String = String.Format("{1}{0}{2}", LwcpMessageBase.GetObjectSeparator, pe(0), pe(1))
                retVal = New SapMessageAsSapObject(Pathfinder.Sap2.SapMessage.Operations.Indi, p, Nothing, Nothing)
            End If
            Return retVal
        End Function

        ''' <summary>
        ''' This returns Nothing when the message is not under a LegacyPanels root or the second
        ''' element has an empty Id. The new panel is named by that Id and syncs on the trimmed
        ''' path.
        ''' </summary>
        Public Shared Function CreatePanel(ByVal message As Pathfinder.Sap2.SapMessage) As IUserPanel
            Dim retVal As IUserPanel = Nothing
            Dim panelMessage As Pathfinder.Sap2.SapMessage = ToPanelSapMessage(message)
            If panelMessage IsNot Nothing Then
                Dim pe As IList(Of String) = panelMessage.GetEnumeratedObjectPath(False)
                If (pe.Count > 1) AndAlso (pe(0).StartsWith("LegacyPanels", StringComparison.OrdinalIgnoreCase)) Then
                    Dim pn As Lwcp.LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(pe(1))
                    If (pn.Id <> String.Empty) Then
                        retVal = New UserPanel(pn.Id, panelMessage)
                    End If
                End If
            End If
            Return retVal
        End Function

        Public Sub ProcessSapUserPanelMessage(ByVal message As Pathfinder.Sap2.SapMessage, ByRef CreatedNewControl As Boolean) Implements IUserPanel.ProcessSapUserPanelMessage
            Dim pe As IList(Of String) = message.GetEnumeratedObjectPath(True)
            Dim pn As LwcpMessageObjectFullName = LwcpMessageObjectFullName.Parse(pe.Last)
            ' Here the element three from the end names the owner. For example, with 5 path
            ' elements, index 2 is used. Such a path must have at least three elements or Item
            ' throws.
            If String.Equals(pn.Name, "MeterFaderBuss", StringComparison.OrdinalIgnoreCase) Then
                pn = LwcpMessageObjectFullName.Parse(pe.Item(pe.Count - 3))
            End If
            ' IndexOf also matches "LegacyPanels". Panel-level messages whose path differs from
            ' SyncItemSapPathMessage leave Name, Caption and Properties untouched.
            If (pn.Name.IndexOf("LegacyPanel", StringComparison.OrdinalIgnoreCase) > -1) Then
                ' if this is the panel base
                If SapMessage.EquateObjectPaths(message.ObjectPath, SyncItemSapPathMessage.ObjectPath) Then
                    ' even tho this is part of the same panel, we need to only use properties that are targetted at the actual panel object
                    For Each prop As Pathfinder.Sap2.SapMessageProperty In message.GetPropertyList.Values
                        ' A Name property from the server renames the panel, which also changes
                        ' SapId and the sync path built by SendSyncMessages.
                        If String.Equals(prop.Name, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                            Me.Name = prop.Value
                        ElseIf String.Equals(prop.Name, sm_Caption_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                            Me.Caption = prop.Value
                        ElseIf Not (String.Equals(prop.Name, "PanelCurrentStateXml", StringComparison.OrdinalIgnoreCase)) Then
                            ' this property is not part of the panel reset and does not exist, so add it
                            Dim p As UserPanelProperty = GetProperty(m_Properties, prop.Name)
                            If p Is Nothing Then
                                p = New UserPanelProperty(prop.Name, prop.Value)
                                ' TryAdd raises CollectionChanged. When the name is PanelFileXml,
                                ' that event loads its controls from the value.
                                m_Properties.TryAdd(p, Nothing)
                            Else
                                ' Updating an existing PanelFileXml property here does not rebuild
                                ' the controls.
                                p.Value = prop.Value
                            End If
                        End If
                    Next
                End If
            Else
                ' Controls are looked up by the parsed Id. An unknown Id creates the control from
                ' this message before the message is applied to it.
                Dim ctrl As Controls.IUserControl = GetControl(pn.Id)
                If ctrl Is Nothing Then
                    ctrl = Controls.UserControl.CreateControl(message)
                    If ctrl IsNot Nothing Then
                        Me.AddControl(ctrl)
                        ' This is only ever set to True, so the caller must start with False.
                        CreatedNewControl = True
                    End If
                End If
                If ctrl IsNot Nothing Then
                    ctrl.ProcessSapUserPanelMessage(message)
                End If
            End If
            ' This check runs for panel-level and control-level messages alike. Any Done message
            ' carrying an in-range Trxi marks the panel as synced.
            Dim trxi As String = message.GetTrxi
            If (message.SystemItem_Done) AndAlso (trxi <> String.Empty) Then
                ' if a trxi value was included in a get message that was came back complete, then we will assume that it is the syncing completion message
                ' syncing messages must be get requests and have the done flag set, but also have this iterator to reliably indicate the response has 
                ' synced everything inside the target object
                Dim trxiNumber As Integer
                ' Any Trxi from 16000 to 16952 inclusive (16000 + 950 + 2) counts as a sync reply,
                ' whether or not this panel sent it. This is the only place in this class that
                ' sets IsSynced, and it only ever sets it to True.
                If (Integer.TryParse(trxi, trxiNumber)) AndAlso (trxiNumber >= PANEL_SYNC_ITERATOR_BASE) AndAlso (trxiNumber <= PANEL_SYNC_ITERATOR_BASE + PANEL_MAX_ITERATOR + 2) Then
                    IsSynced = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Name and Caption come first. Other names use the first stored property with a
        ''' case-insensitive match. An unknown name returns String.Empty.
        ''' </summary>
        Public Function GetPropertyValue(ByVal propertyName As String) As String Implements IUserPanel.GetPropertyValue
            Dim retVal As String = String.Empty
            If String.Equals(propertyName, sm_Name_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = Me.Name
            ElseIf String.Equals(propertyName, sm_Caption_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = Caption
            Else
                For Each p As UserPanelProperty In m_Properties
                    If String.Equals(propertyName, p.Name, StringComparison.OrdinalIgnoreCase) Then
                        retVal = p.Value
                        Exit For
                    End If
                Next
            End If
            Return retVal
        End Function

        ' override the GetSapSubObjectLists() to surface the control collection
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            ' Dictionary.Add throws if the base list already holds either key.
            Dim retVal As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists()
            retVal.Add("UserControls", UserControls)
            retVal.Add("Properties", Properties)
            Return retVal
        End Function
#End Region
        ' override SetPropertyValueByName to handle the panel-specific properies that are not already handled
        ' PanelSapPath (object path without the LegacyPanels#0$ type path items) property to store the original sublie path for this panel, could allow for final original path stripping
        ' DescName - creates the object path in the PC for the panels item included in this module, this gives the field an object path without forcing a {NewPath} prefix
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim retVal As New List(Of String)
            Dim changed As Boolean = False
            ' Values are cleaned before comparing, so a raw value that differs only in what
            ' CleanString strips counts as unchanged.
            Dim cleanString As String = Pathfinder.Lwcp.LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                If Me.Name <> cleanString Then
                    Me.Name = cleanString
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "Caption", StringComparison.OrdinalIgnoreCase) Then
                If Me.Caption <> cleanString Then
                    Me.Caption = cleanString
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "PanelSapPath", StringComparison.OrdinalIgnoreCase) Then
                Dim tempSapMessage As Pathfinder.Sap2.SapMessageAsSapObject = Nothing

                ' A value that does not parse leaves the path unchanged and is reported as
                ' unchanged.
                tempSapMessage = Pathfinder.Sap2.SapMessageAsSapObject.Parse(cleanString & vbCrLf)
                If tempSapMessage IsNot Nothing Then
                    If Not Pathfinder.Sap2.SapMessage.IsEquivalentTo(CType(SyncItemSapPathMessage, SapMessage), CType(tempSapMessage, SapMessage)) Then
                        SyncItemSapPathMessage = tempSapMessage
                        changed = True
                    End If
                End If
            End If
            If changed Then
                ' The name is returned in the caller's casing, and only when a value actually
                ' changed. Unknown names return an empty list and are not passed to the base
                ' class.
                retVal.Add(PropertyName)
            End If
            Return retVal
        End Function
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim retVal As Object = Nothing
            If String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                retVal = Me.Name
            ElseIf String.Equals(propertyName, "Caption", StringComparison.OrdinalIgnoreCase) Then
                retVal = Me.Caption
            ElseIf String.Equals(propertyName, "PanelSapPath", StringComparison.OrdinalIgnoreCase) Then
                ' This returns the message object, not a string.
                retVal = SyncItemSapPathMessage
            ElseIf String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = FriendlyName
            ElseIf String.Equals(propertyName, sm_IsSynced_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = IsSynced
            End If
            ' Name, Caption and IsSynced are never Nothing, so for them the base is never
            ' consulted.
            If retVal Is Nothing Then
                retVal = MyBase.GetBasePropertyValueByName(propertyName)
            End If
            Return retVal
        End Function
    End Class
End Namespace
