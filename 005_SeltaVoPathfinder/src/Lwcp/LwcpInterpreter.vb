' Bridges a tree of LWCP data objects and one or more LwcpClient connections: replies from clients
' are applied to the root, and local property changes become LWCP Set messages sent to every
' client. Sync clears the sync flags, starts level one by asking each connected client for supv
' state, and pushes properties flagged PushOnReconnect. When a supv reply carries state,
' device_type and version, m_Client_MessageRx marks level one complete and starts level two on a
' background task, which sends Get requests for every unverified object and property. Later
' replies call Check_IsLevelTwoSyncComplete, which either finishes level two or rearms a one-shot
' timer to check again.
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic
Imports System.Threading.Tasks
Imports NLog

Namespace Lwcp
    <Sap2.SapObjectAttribute()> _
    Public Class LwcpInterpreter
        Inherits InterpreterBase
        Implements ILwcpInterpreter
        Implements Sap2.IDivertsToDeviceBranch

        ''' <summary>
        ''' Raised with empty args whenever the data root reports a new device name, so listeners
        ''' must read the name from the root themselves.
        ''' </summary>
        Public Event _devNewDeviceName As EventHandler
        ''' <summary>
        ''' Called from the root's handler with the supv device_type value; only the sender and
        ''' EventArgs.Empty reach subscribers.
        ''' </summary>
        Private Sub On_devNewDeviceName(ByVal deviceName As String)
            RaiseEvent _devNewDeviceName(Me, EventArgs.Empty)
        End Sub


#Region "Fields"

        ''' <summary>
        ''' One logger shared by all instances, named after this class's full type name; used for
        ''' replies that carry no object path.
        ''' </summary>
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(LwcpInterpreter).FullName)
        ''' <summary>
        ''' The SAP name of the write-only command property, compared case-insensitively in
        ''' SetPropertyValueByName and GetPropertyValueByName, and exactly in the private
        ''' TrySendChangeToDevice.
        ''' </summary>
        Public Shared sm_SendLwcpCommand_PropertyName As String = "SendLwcpCommand"
        ''' <summary>
        ''' Created once on the first collection change, and the same delegate instance is used for
        ''' both AddHandler and RemoveHandler so a removed client is unhooked from the very handler
        ''' it was given.
        ''' </summary>
        Private m_Client_MessageRx_EventHandler As MessageReceivedEventHandler

#End Region

#Region "Properties"

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below attach the new-device-name and
        ''' sub-object add/remove handlers whenever this field is assigned; the constructor sets it
        ''' under the write lock.
        ''' </summary>
        Private WithEvents m_LwcpRoot As ILwcpRoot
        ''' <summary>
        ''' Exposed as a SAP sub-object, so the LWCP tree appears beneath this interpreter in the
        ''' object hierarchy.
        ''' </summary>
        <Sap2.SapSubObject()> _
        Public ReadOnly Property LwcpDataRoot As ILwcpRoot Implements ILwcpInterpreter.LwcpDataRoot
            Get
                Return Me.m_LwcpRoot
            End Get
        End Property
        ''' <summary>
        ''' Hands the same root to the base class, and m_Client_MessageRx reads it back through this
        ''' property to apply updates.
        ''' </summary>
        Protected Overrides ReadOnly Property DataRoot As IDataRoot
            Get
                Return Me.m_LwcpRoot
            End Get
        End Property

        ''' <summary>
        ''' Write-only for SAP: the getter always returns an empty string, and the setter sends the
        ''' text as a raw LWCP line to every client.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.WO)> _
        Public Property SendLwcpCommand As String
            Get
                Return String.Empty
            End Get
            Set(ByVal value As String)
                Dim command As String = value
                'Replace all escape characters.
                command = StringCleaning.ReplaceEscapeChars(command)
                ' Appends CRLF only when it is missing, so "get supv\r\n" is sent as is rather
                ' than ending in two line breaks.
                If Not command.EndsWith(ControlChars.CrLf) Then
                    command = command & ControlChars.CrLf
                End If
                Dim ThisClient As LwcpClient
                ' The same string goes to every client in the list; nothing is written to the
                ' local tree.
                For Each ThisClient In Me.Clients
                    ThisClient.Submit_String(command)
                Next
            End Set
        End Property
#End Region  ' #Region "Properties"

#Region "Contructors"

        ''' <summary>
        ''' Builds a default root and a client with no arguments; see the three-argument
        ''' constructor.
        ''' </summary>
        Public Sub New(Optional ByVal authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            Me.New(Nothing, Nothing, authoritativeSource)
        End Sub

        ''' <summary>
        ''' Uses the given client with a newly created root.
        ''' </summary>
        Public Sub New(ByVal client As LwcpClient, Optional ByVal authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            Me.New(Nothing, client, authoritativeSource)
        End Sub

        ''' <summary>
        ''' A Nothing root is replaced by a new LwcpRoot, and a Nothing client by a new
        ''' LwcpClient(Nothing), so the interpreter always starts with a root and exactly one
        ''' client.
        ''' </summary>
        Public Sub New(ByVal root As ILwcpRoot, ByVal client As LwcpClient, Optional ByVal authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            MyBase.New(authoritativeSource)
            ' A timeout of -1 waits indefinitely, so the root, the empty client list and the empty
            ' ShortId are set together under the lock.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                If root IsNot Nothing Then
                    Me.m_LwcpRoot = root
                Else
                    Me.m_LwcpRoot = New DataRoot.LwcpRoot
                End If
                Me.cm_Clients = New Sap2.SapObjectList(Of IProtocolClient)
                Me.m_ShortId = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
            ' Clients are added after the lock is released; the add goes through the client list,
            ' so its change notification can reach the handler that hooks MessageRx and
            ' Connection_Established.
            If client IsNot Nothing Then
                MyBase.cm_Clients.TryAdd(client, Nothing)
            Else
                MyBase.cm_Clients.TryAdd(New LwcpClient(Nothing), Nothing)
            End If
        End Sub

#End Region

#Region "Subroutines"

#Region "Private"

        ''' <summary>
        ''' Level one for a single client only sets the flag, raises the start event and requests
        ''' supv state; completion is detected later in m_Client_MessageRx when the supv reply
        ''' arrives.
        ''' </summary>
        Protected Overridable Sub SyncLwcpRoot_LevelOne(ByVal client As IProtocolClient)
            If client IsNot Nothing Then
                Dim client_CastedToLwcpClient As LwcpClient = TryCast(client, LwcpClient)
                If client_CastedToLwcpClient IsNot Nothing Then
                    ' The client must belong to this interpreter's list and be connected;
                    ' otherwise nothing is sent and no flags or events change.
                    Dim l_ClientConnected As Boolean = Me.cm_Clients.Contains(client_CastedToLwcpClient) AndAlso client_CastedToLwcpClient.Connected

                    If l_ClientConnected Then
                        If m_ThreadLocker.TryEnterWriteLock(-1) Then
                            m_LevelOne_Syncing = True
                            m_ThreadLocker.ExitWriteLock()
                        End If
                        OnLevelOne_SyncStarted(EventArgs.Empty)
                        'Attempt to load supv to determine if we are a pathfinder unit or a zihs unit.
                        client_CastedToLwcpClient.Submit_Message(LwcpMessage.CommonMessages.Get_Supv_State)
                    End If
                End If
            Else
                ' A Nothing client means every connected client in the list is synced, each
                ' through the single-client branch above.
                Dim l_Clients = From c In Me.Clients Where c.Connected
                For Each l_Client As LwcpClient In l_Clients
                    Me.SyncLwcpRoot_LevelOne(l_Client)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns at once: the Get requests are sent on a thread-pool task, so callers such as
        ''' m_Client_MessageRx never wait for them.
        ''' </summary>
        Protected Sub SyncLwcpRoot_LevelTwo(ByVal client As LwcpClient)
            Dim LevelTwoSync_Task As System.Threading.Tasks.Task = Task.Factory.StartNew(Sub() Me._SyncLwcpRoot_LevelTwo(client))
        End Sub

        ''' <summary>
        ''' This should only be called from the backend of SyncLwcpRoot_LevelTwo(client as LwcpClient).
        ''' </summary>
        ''' <param name="discoveredObject"></param>
        ''' <returns></returns>
        Private Function ShouldInclude_InSelect_Property(ByVal discoveredObject As ILwcpMessageObject) As Boolean
            ' Decides whether the IN-select property is requested during level two: VMODE objects
            ' always include it, IN objects only when supv reports a usable version at or above
            ' 3.1.5 and a device_type other than "ZiPort", and every other object never does.
            Dim bShouldInclude As Boolean = False
            Dim castedAsEngineIn As Engine.IN = TryCast(discoveredObject, Engine.IN)
            Dim castedAsEngineVMode As Engine.VMODE = TryCast(discoveredObject, Engine.VMODE)
            If castedAsEngineVMode IsNot Nothing Then
                bShouldInclude = True
            ElseIf castedAsEngineIn IsNot Nothing Then
                ' Reads the supv object already loaded by level one; if supv has not been loaded,
                ' IN objects are left out.
                Dim l_SupvObject As ILwcpMessageObject = Me.m_LwcpRoot.GetLwcpObject(GetType(supv).Name)
                If l_SupvObject IsNot Nothing Then
                    Dim castedAsSupv As supv = TryCast(l_SupvObject, supv)
                    If castedAsSupv IsNot Nothing AndAlso
                    Not castedAsSupv.version.IsNullOrEmpty AndAlso
                    Not String.Equals(castedAsSupv.device_type, "ZiPort", StringComparison.OrdinalIgnoreCase) Then
                        Try
                            ' Strips everything but digits and dots before parsing, e.g. "v3.2.0"
                            ' becomes "3.2.0", which is at least 3.1.5, so the property is
                            ' included; "3.1.4" gives False.
                            Dim l_VersionText As String = System.Text.RegularExpressions.Regex.Replace(castedAsSupv.version, "[^0-9.]", "")
                            Dim deviceVersion As New System.Version(l_VersionText)
                            Dim comparedToVersion As New System.Version("3.1.5")
                            If deviceVersion >= comparedToVersion Then
                                bShouldInclude = True
                            End If
                        Catch ex As Exception
                            ' A version that cannot be parsed, such as text with no digits, which
                            ' leaves an empty string, excludes the property instead of failing the
                            ' whole level-two walk.
                            bShouldInclude = False
                        End Try
                    End If
                End If
            End If
            Return bShouldInclude
        End Function

        ''' <summary>
        ''' Walks the whole LWCP tree depth-first, collecting one request line per unverified object
        ''' and one line per object listing its unverified properties, then sends each as a Get
        ''' command to the given client.
        ''' </summary>
        Private Sub _SyncLwcpRoot_LevelTwo(ByVal client As LwcpClient)
            Dim sb As New System.Collections.Generic.List(Of String)
            Dim RecursiveFunction As System.Action(Of System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), String) =
                Sub(ByVal sourceList As System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), ByVal prefix As String)
                    For Each thisChild As ILwcpMessageObject In sourceList
                        ' Builds the dotted path from the ancestors' FullNames, e.g. a child "3"
                        ' under "ctl" gives "ctl.3"; top-level objects get no leading dot.
                        Dim currentPrefix As String = If(prefix.IsNullOrEmpty, "", prefix & ".")
                        currentPrefix = currentPrefix & thisChild.FullName.ToString
                        Dim objectAsLwcpObject As DataRoot.LwcpObject = TryCast(thisChild, DataRoot.LwcpObject)
                        ' An unverified object is requested by path alone; the line is added
                        ' before its property line, so the object request is sent first.
                        If objectAsLwcpObject IsNot Nothing AndAlso Not objectAsLwcpObject.Verified Then
                            sb.Add(currentPrefix)
                        End If
                        Dim PropertyList As New List(Of String)
                        For Each thisProperty As ILwcpMessageProperty In thisChild.GetProperties
                            ' The friendly-name property is local SAP metadata and is never asked
                            ' of the device.
                            If Not String.Equals(thisProperty.Name, Sap2.SapObject.sm_FriendlyName, System.StringComparison.OrdinalIgnoreCase) Then
                                'Begin commit 300, on legacy device details page, VMODE was not populated or sending correctly
                                Dim ShouldInclude As Boolean = True
                                If String.Equals(thisProperty.Name, Engine.IN.sm_InSelect_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                                    ShouldInclude = Me.ShouldInclude_InSelect_Property(thisChild)
                                End If
                                'End commit 300
                                If ShouldInclude Then
                                    ' Properties that are not LwcpProperty have no Verified flag,
                                    ' so they are always requested.
                                    Dim objectPropertyAsLwcpProperty As DataRoot.LwcpProperty = TryCast(thisProperty, DataRoot.LwcpProperty)
                                    If objectPropertyAsLwcpProperty IsNot Nothing Then
                                        If Not objectPropertyAsLwcpProperty.Verified Then
                                            PropertyList.Add(objectPropertyAsLwcpProperty.Name)
                                        End If
                                    Else
                                        PropertyList.Add(thisProperty.Name)
                                    End If
                                End If
                            End If
                        Next
                        ' The SAP id and type names are also removed, so these properties are
                        ' never requested even when unverified.
                        PropertyList.Remove(Sap2.SapObject.sm_FriendlyName)
                        PropertyList.Remove(Sap2.SapObject.sm_SapId_PropertyName)
                        PropertyList.Remove(Sap2.SapObject.sm_SapObjectType_PropertyName)
                        If PropertyList.Count > 0 Then
                            ' Joins the property names with commas after a space, e.g. "ctl.3
                            ' a,b", so one Get covers all of an object's outstanding properties.
                            sb.Add(String.Concat(currentPrefix, " ", String.Join(",", PropertyList)))
                        End If
                        ' Children are visited after their parent's lines are added, so parent
                        ' requests always precede child requests.
                        RecursiveFunction(thisChild.Children, currentPrefix)
                    Next
                End Sub

            'Instance the m_Level*_Syncing
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' The flag is set under the lock before any request is sent, so replies arriving
                ' meanwhile are checked by Check_IsLevelTwoSyncComplete.
                m_LevelTwo_Syncing = True
                m_ThreadLocker.ExitWriteLock()
            End If

            ' Raised before the tree walk, so listeners see the start before any Get is sent.
            OnLevelTwo_SyncStarted(EventArgs.Empty)

            'Set all of the sb string.
            RecursiveFunction.Invoke(Me.LwcpDataRoot.Children, "")

            ' Each line is sent as its own Get message ending in CRLF, with a 10 ms pause between
            ' lines, so a tree producing 50 lines takes at least half a second to send.
            For Each command As String In sb
                client.Submit_String(LwcpMessage.Operations.Get & " " & command & ControlChars.CrLf)
                System.Threading.Thread.Sleep(10)
            Next
        End Sub

        ''' <summary>
        ''' This function will check if SyncLwcpRoot_LevelTwo has completed adding all of the possible properties.
        ''' If nothing in the tree remains unverified, then the level two sync is marked complete and Sync_LevelTwo_Complete will be raised.
        ''' If properties remain unverified, then the timer will be set to fire again to call Check_IsLevelTwoSyncComplete().
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub Check_IsLevelTwoSyncComplete()
            ' The flag is copied under a read lock and the check is skipped entirely unless level
            ' two is running.
            Dim l_LevelTwo_Syncing As Boolean
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                l_LevelTwo_Syncing = m_LevelTwo_Syncing
                m_ThreadLocker.ExitReadLock()
            End If
            If l_LevelTwo_Syncing Then
                Dim sb As New System.Collections.Generic.List(Of String)

                'define recursive function
                Dim RecursiveFunction As System.Func(Of System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), String, Boolean) =
                    Function(ByVal sourceList As System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), ByVal prefix As String) As Boolean
                        ' Result starts True and becomes False for any unverified LwcpObject or
                        ' LwcpProperty at this level or in any descendant; objects and properties
                        ' of other types never block completion.
                        Dim Result As Boolean = True
                        For Each thisChild As ILwcpMessageObject In sourceList
                            Dim currentPrefix As String = If(prefix.IsNullOrEmpty, "", prefix & ".")
                            currentPrefix = currentPrefix & thisChild.FullName.ToString
                            Dim objectAsLwcpObject As DataRoot.LwcpObject = TryCast(thisChild, DataRoot.LwcpObject)
                            If objectAsLwcpObject IsNot Nothing Then
                                If Not objectAsLwcpObject.Verified Then
                                    Result = False
                                    sb.Add(currentPrefix)
                                End If
                            End If
                            'Check all of the properties for unverified ones.
                            For Each thisProperty As ILwcpMessageProperty In thisChild.GetProperties
                                Dim objectPropertyAsLwcpProperty As DataRoot.LwcpProperty = TryCast(thisProperty, DataRoot.LwcpProperty)
                                If objectPropertyAsLwcpProperty IsNot Nothing AndAlso Not objectPropertyAsLwcpProperty.Verified Then
                                    Result = False
                                    sb.Add(currentPrefix & " " & thisProperty.Name)
                                End If
                            Next
                            'Return the Result of this recursive function.
                            Result = RecursiveFunction.Invoke(thisChild.Children, currentPrefix) And Result

                        Next
                        Return Result
                    End Function

                'call the recursive function
                If RecursiveFunction.Invoke(Me.LwcpDataRoot.Children, "") Then
                    'If result is true, then nothing in the IProperty tree needs to be verified.
                    If m_ThreadLocker.TryEnterWriteLock(-1) Then
                        ' Completion stops the timer, clears the running flag and sets the
                        ' complete flag under one write lock before the complete event is raised
                        ' outside it.
                        Me.m_LevelTwo_SyncCompleteTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                        m_LevelTwo_SyncCompleteTimer_Set = False
                        m_LevelTwo_Syncing = False
                        m_LevelTwo_SyncComplete = True

                        m_ThreadLocker.ExitWriteLock()
                    End If
                    OnLevelTwo_SyncComplete(EventArgs.Empty)
                Else
                    'If result is false, then something needs to be verified... so lets set a timer which will fire again to see if we are complete.
                    If m_ThreadLocker.TryEnterWriteLock(-1) Then
                        ' A period of -1 ms makes the timer fire once after the check delay; each
                        ' incomplete check rearms it, so checks repeat until everything is
                        ' verified or the sync is reset.
                        Me.m_LevelTwo_SyncCompleteTimer.Change(Me.m_LevelTwo_SyncCompleteTimer_CheckDelay, TimeSpan.FromMilliseconds(-1))
                        m_LevelTwo_SyncCompleteTimer_Set = True
                        m_ThreadLocker.ExitWriteLock()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Forwards the root's new-device-name signal, passing the current supv device_type read
        ''' from the tree.
        ''' </summary>
        Private Sub m_LwcpRoot__devNewDeviceName(sender As Object, e As EventArgs) Handles m_LwcpRoot._devNewDeviceName
            Me.On_devNewDeviceName(Me.m_LwcpRoot.GetLwcpPropertyValue("supv", "device_type"))
        End Sub

        ''' <summary>
        ''' Resends every PushOnReconnect property that has a non-empty value in the local tree,
        ''' walking the tree depth-first with the same dotted path scheme as level two.
        ''' </summary>
        Protected Overridable Sub ProcessPushOnReconnectProperties()
            'define recursive function
            Dim sb As New List(Of String)
            Dim RecursiveFunction As System.Action(Of System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), String) =
                Sub(ByVal sourceList As System.Collections.Generic.IEnumerable(Of ILwcpMessageObject), ByVal prefix As String)
                    For Each thisChild As ILwcpMessageObject In sourceList
                        Dim currentPrefix As String = If(prefix.IsNullOrEmpty, "", prefix & ".")
                        currentPrefix = currentPrefix & thisChild.FullName.ToString
                        Dim CastedAsSapObject As Sap2.SapObject = TryCast(thisChild, Sap2.SapObject)
                        If CastedAsSapObject IsNot Nothing Then
                            Dim PropertyNames As New List(Of String)
                            ' The flag is read from each type's SAP property metadata, so which
                            ' properties are pushed depends only on the object's type.
                            For Each thisPropertyName As String In Sap2.SapObject.GetPropertyNames(CastedAsSapObject.GetType)
                                Dim thisPropertyMetaData As Sap2.SapPropertyMetaData = Sap2.SapObject.GetPropertyMetaData(CastedAsSapObject.GetType, thisPropertyName)
                                If thisPropertyMetaData.PushOnReconnect Then
                                    PropertyNames.Add(thisPropertyName)
                                End If
                            Next
                            For Each thisPropertyName As String In PropertyNames
                                Dim propertyValue As String = CastedAsSapObject.GetPropertyValueByName(thisPropertyName).ToString
                                ' Empty values are skipped, so a property never set locally does
                                ' not overwrite the device's value.
                                If Not String.Equals(propertyValue, String.Empty) Then
                                    ' skipSend is False, so each value is really sent to every
                                    ' client and, for properties marked AssumeSuccessfulSet,
                                    ' written back locally with change events.
                                    Me.TrySendChangeToDevice(currentPrefix, CastedAsSapObject, thisPropertyName, propertyValue, False)
                                End If
                            Next
                        End If
                        RecursiveFunction(thisChild.Children, currentPrefix)
                    Next
                End Sub
            'call the recursive function
            RecursiveFunction.Invoke(Me.LwcpDataRoot.Children, "")
        End Sub

#End Region ' #Region Private

#Region "Protected"


        ''' <summary>
        ''' After the base handling, hooks a newly added LwcpClient's MessageRx and
        ''' Connection_Established to this interpreter and unhooks them when the client is deleted;
        ''' other change types and non-LwcpClient items are ignored.
        ''' </summary>
        Protected Overrides Sub m_Clients_CollectionChanged(ByVal sender As Object, ByVal e As Collections.ISACollectionChangedEventArgs)
            MyBase.m_Clients_CollectionChanged(sender, e)
            If Me.m_Client_MessageRx_EventHandler Is Nothing Then
                Me.m_Client_MessageRx_EventHandler = AddressOf Me.m_Client_MessageRx
            End If
            If e.ChangedItem IsNot Nothing Then
                Dim ThisChangedItemAsClient As LwcpClient
                ThisChangedItemAsClient = TryCast(e.ChangedItem, LwcpClient)
                If ThisChangedItemAsClient IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        AddHandler ThisChangedItemAsClient.MessageRx, Me.m_Client_MessageRx_EventHandler
                        AddHandler ThisChangedItemAsClient.Connection_Established, AddressOf Me.ConnectionEstablished
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler ThisChangedItemAsClient.MessageRx, Me.m_Client_MessageRx_EventHandler
                        RemoveHandler ThisChangedItemAsClient.Connection_Established, AddressOf Me.ConnectionEstablished
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Applies each received LWCP message to the data root, raises a SAP property change for
        ''' each property the update reports as changed, and advances the two sync stages from what
        ''' arrived.
        ''' </summary>
        Protected Overridable Sub m_Client_MessageRx(ByVal sender As Object, ByVal e As IMessageReceivedEventArgs)
            'Cast the Message to a MessageReceivedEventArgs(Of LwcpMessage).
            Dim castedSender As MessageReceivedEventArgs(Of LwcpMessage) = TryCast(e, MessageReceivedEventArgs(Of LwcpMessage))
            'Cast this.DataRoot as ILwcpRoot so we can get the list of changed devices.
            Dim castedDataRoot As ILwcpRoot = TryCast(Me.DataRoot, ILwcpRoot)
            Dim l_PathHasChangedProperties As Boolean = False
            Dim l_SupvSyncComplete As Boolean = False
            If castedDataRoot IsNot Nothing AndAlso castedSender IsNot Nothing Then
                ' Messages whose object path is blank are only logged at debug level and change no
                ' state.
                If Not castedSender.Message.ObjectPath.Trim.IsNullOrEmpty Then
                    Dim _changedObjectDelegate As IList(Of SapObjectPropertyChangedEventArgs)

                    'First, submit the update and get back a list of changed devices.
                    _changedObjectDelegate = castedDataRoot.ExecuteUpdate(castedSender)

                    'Signal any that have changed.
                    For Each _propertyChangedEventArgs As SapObjectPropertyChangedEventArgs In _changedObjectDelegate
                        ' Each change is raised on the object that changed, carrying the
                        ' originating message so listeners can tell device replies from local
                        ' changes.
                        _propertyChangedEventArgs.ChangedObject.RaiseSapPropertyChanged(_propertyChangedEventArgs.ChangedPropertyName, _propertyChangedEventArgs.OriginatingMessage)
                    Next
                    ' Only replies for "supv", matched case-insensitively, can complete level one;
                    ' replies for any other path count as level-two progress.
                    If String.Equals(castedSender.Message.ObjectPath, "supv", StringComparison.OrdinalIgnoreCase) Then
                        If m_LevelOne_Syncing Then
                            'After this response to supv state is received during LevelOne(Initial) synching, conditionally set the following flag
                            l_SupvSyncComplete = True

                            ' Level one needs all three supv values non-empty: a reply that sets
                            ' state and device_type but leaves version empty keeps level one open
                            ' until a later supv reply fills it.
                            l_SupvSyncComplete = l_SupvSyncComplete AndAlso Not LwcpDataRoot.GetLwcpPropertyValue(castedSender.Message.ObjectPath, "state").IsNullOrEmpty
                            l_SupvSyncComplete = l_SupvSyncComplete AndAlso Not LwcpDataRoot.GetLwcpPropertyValue(castedSender.Message.ObjectPath, "device_type").IsNullOrEmpty
                            l_SupvSyncComplete = l_SupvSyncComplete AndAlso Not LwcpDataRoot.GetLwcpPropertyValue(castedSender.Message.ObjectPath, "version").IsNullOrEmpty
                        End If
                    Else
                        l_PathHasChangedProperties = True

                    End If
                Else
                    sm_Logger.Log(NLog.LogLevel.Debug, String.Concat("Lwcp error received or no object path:", castedSender.Message.ToMessageString))
                End If
            End If
            ' The complete flag makes this branch run once per sync; Sync clears it, so the next
            ' Sync can run level one again.
            If l_SupvSyncComplete AndAlso Not Me.m_LevelOne_SyncComplete Then
                Me.m_LevelOne_Syncing = False
                Me.m_LevelOne_SyncComplete = True
                Me.OnLevelOne_SyncComplete(EventArgs.Empty)

                Dim CastedClient As LwcpClient = TryCast(sender, LwcpClient)
                If CastedClient IsNot Nothing Then
                    ' Level two starts only if it is neither running nor complete, and only when
                    ' the sender is an LwcpClient, which then receives all the Get requests.
                    If Not Me.m_LevelTwo_SyncComplete AndAlso Not Me.m_LevelTwo_Syncing Then
                        Me.m_LevelTwo_Syncing = True
                        Me.SyncLwcpRoot_LevelTwo(CastedClient)
                    End If
                End If
            ElseIf l_PathHasChangedProperties AndAlso Not Me.m_LevelTwo_SyncComplete Then
                ' Replies for non-supv paths re-run the completeness check until level two is
                ' complete.
                Me.Check_IsLevelTwoSyncComplete()
            End If
        End Sub

        'We need to be pretty specific about how the parent of a diverted object is going to change its objectpath when successful to look like 
        'it's local.
        Protected Sub m_LwcpRoot_SubObjectAdded(ByVal sender As Object, ByVal e As Sap2.SubObjectAddRemoveEventArgs) Handles m_LwcpRoot.SubObjectAdded, cm_Clients.SubObjectAdded
            ' The event args are copied with this interpreter appended to the object path and
            ' marked as diverted through it, so objects added under the root or the client list
            ' appear to listeners as paths under this interpreter.
            Dim newEventArgs As Sap2.SubObjectAddRemoveEventArgs = Sap2.SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            newEventArgs.DiversionObject = Me
            Me._SubObjectAdded(sender, newEventArgs, True)
        End Sub

        Private Sub m_LwcpRoot_SubObjectRemoved(ByVal sender As Object, ByVal e As Sap2.SubObjectAddRemoveEventArgs) Handles m_LwcpRoot.SubObjectRemoved, cm_Clients.SubObjectRemoved
            Dim newEventArgs As Sap2.SubObjectAddRemoveEventArgs = Sap2.SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            ' Mirrors the add handler so removals report the same extended path and diversion
            ' object as the matching add.
            newEventArgs.DiversionObject = Me
            Me._SubObjectRemoved(sender, newEventArgs, True)
        End Sub

#End Region ' #Region Protected

#Region "Overrides"

        ''' <summary>
        ''' Clears all four sync flags under the write lock, starts level one for the given client
        ''' (or all connected ones when Nothing), then pushes PushOnReconnect values; the push does
        ''' not wait for level one to finish.
        ''' </summary>
        Public Overrides Sub Sync(client As IProtocolClient)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_LevelTwo_Syncing = False
                Me.m_LevelTwo_SyncComplete = False
                Me.m_LevelOne_Syncing = False
                Me.m_LevelOne_SyncComplete = False
                m_ThreadLocker.ExitWriteLock()
            End If
            Me.SyncLwcpRoot_LevelOne(client)
            Me.ProcessPushOnReconnectProperties()
        End Sub

#End Region ' #Region "Sub"

#End Region  'End Subroutines 

#Region "Functions"

#Region "Overrides"

        'commit 381 - remove sapdata.  multiple sap data objects allowed.
        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, System.Collections.IEnumerable)
            ' Adds the client list under the key "Clients" to whatever lists the base class
            ' already reports.
            Dim l_SapSubObjects As Dictionary(Of String, System.Collections.IEnumerable) = MyBase.GetSapSubObjectLists
            l_SapSubObjects.Add("Clients", Me.Clients)
            Return l_SapSubObjects
        End Function

        'commit 381 - remove sapdata.  multiple sap data objects allowed.
        Public Overrides Function GetSapSubObjects(ByVal includeSubObjectLists As Boolean, ByVal includeMounts As Boolean) As List(Of Sap2.ISapObject)
            ' The data root is always first in the returned list, ahead of the base class's
            ' sub-objects.
            Dim l_SapSubObjects As New List(Of Sap2.ISapObject)
            l_SapSubObjects.Add(Me.LwcpDataRoot)
            l_SapSubObjects.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return l_SapSubObjects
        End Function

#End Region ' #Region "Overrides"

#Region "Interface Implementations"

        ''' <summary>
        ''' Raises the SAP change with no originating message; objects that are not ISapObject are
        ''' ignored.
        ''' </summary>
        Public Sub ChangedProperty(ByVal changedObject As Object, ByVal propertyName As String) Implements ILwcpInterpreter.ChangedProperty
            Dim objectAsLwcpPropertyChanged As Sap2.ISapObject = TryCast(changedObject, Sap2.ISapObject)
            If objectAsLwcpPropertyChanged IsNot Nothing Then
                objectAsLwcpPropertyChanged.RaiseSapPropertyChanged(propertyName, Nothing)
            End If
        End Sub

        ' property is changed on an object and we need to send it to the device
        Private Function TrySendChangeToDevice(ByVal lwcpObjectPath As String, ByVal lastObject As Sap2.ISapObject, ByVal propertyName As String, ByVal propertyValue As String, ByVal skipSend As Boolean) As Boolean
            ' Picks the LWCP property to set from the target: the target itself when it is a
            ' message property, the named property of an LWCP object, or this interpreter's
            ' command property, which is sent as a raw line instead of a Set message.
            Dim l_LwcpMessageProperty As ILwcpMessageProperty = Nothing
            Dim l_LwcpMessage As ILwcpMessage = Nothing
            Dim l_LiveLwcpObject As DataRoot.ILwcpObject = Nothing
            Dim l_Type As Type
            Dim l_LwcpPropertyMetaData As Sap2.SapPropertyMetaData
            Dim l_SapObject As Sap2.ISapObject = Nothing
            Dim l_NewValue As String = String.Empty
            Dim bIsLwcpInterpreterCaseMatched As Boolean = False
            l_Type = lastObject.GetType()
            If l_Type.GetInterfaces.Contains(GetType(ILwcpMessageProperty)) Then
                l_LwcpMessageProperty = CType(lastObject, ILwcpMessageProperty)
            ElseIf l_Type.GetInterfaces.Contains(GetType(Lwcp.DataRoot.ILwcpObject)) Then
                l_LiveLwcpObject = CType(lastObject, DataRoot.ILwcpObject)
                l_LwcpMessageProperty = l_LiveLwcpObject.GetProperty(propertyName)
            ElseIf l_Type Is GetType(LwcpInterpreter) AndAlso propertyName = LwcpInterpreter.sm_SendLwcpCommand_PropertyName Then
                bIsLwcpInterpreterCaseMatched = True
                ' With skipSend the command is not sent, and because this case matched, no Set
                ' message is built either.
                If Not skipSend Then Me.SendLwcpCommand = propertyValue
            End If
            If bIsLwcpInterpreterCaseMatched Then
                'Do nothing.
            Else
                If l_LwcpMessageProperty IsNot Nothing Then
                    l_NewValue = propertyValue

                    If l_LiveLwcpObject IsNot Nothing Then
                        l_SapObject = TryCast(l_LiveLwcpObject, Sap2.ISapObject)
                        ' Only the LWCP-object case lets the object convert the value before it
                        ' leaves; a property passed directly is sent unchanged.
                        If l_SapObject IsNot Nothing Then l_NewValue = l_SapObject.ConvertPropertyValueBeforeDivertToDevice(l_LwcpMessageProperty.Name, l_NewValue)
                    End If

                    ' Builds a Set message for the path with one property carrying the new value;
                    ' if no property was found the message stays Nothing and nothing is sent.
                    l_LwcpMessage = New LwcpMessage(LwcpMessage.Operations.Set, lwcpObjectPath, New String() {New LwcpMessageProperty(l_LwcpMessageProperty.Name, l_NewValue).ToString}, Nothing)
                End If
                If l_LwcpMessage IsNot Nothing Then
                    Dim _clients As Sap2.SapObjectList(Of IProtocolClient) = Me.cm_Clients
                    ' A path starting "VMIX#0" is rewritten to start "VMIX", so "VMIX#0.x" goes
                    ' out as "VMIX.x".
                    If l_LwcpMessage.ObjectPath.StartsWith("VMIX#0") Then
                        l_LwcpMessage.ObjectPath = l_LwcpMessage.ObjectPath.Replace("VMIX#0", "VMIX")
                    End If
                    For Each Client As LwcpClient In _clients
                        ' skipSend suppresses only the sending; the message is still built and the
                        ' local write below still happens.
                        If Not skipSend Then Client.Submit_Message(l_LwcpMessage)
                    Next
                    If l_SapObject IsNot Nothing Then
                        l_LwcpPropertyMetaData = Sap2.SapObject.GetPropertyMetaData(l_SapObject.GetType, l_LwcpMessageProperty.Name)
                        ' Properties marked AssumeSuccessfulSet are written locally right away
                        ' without waiting for a reply, and each property the write reports as
                        ' affected gets a change event unless skipSend is set.
                        If l_LwcpPropertyMetaData IsNot Nothing AndAlso l_LwcpPropertyMetaData.AssumeSuccessfulSet Then
                            For Each affectedPropertyName As String In l_SapObject.SetPropertyValueByName(l_LwcpMessageProperty.Name, l_NewValue)
                                If Not skipSend Then l_SapObject.RaiseSapPropertyChanged(affectedPropertyName, Nothing)
                            Next
                        End If
                    End If
                End If
            End If
            ' Always returns True, whether or not a message was built or sent.
            Return True
        End Function

        Public Function TrySendChangeToDevice(a_objectPath As String, propertyName As String, propertyValue As String, targetObject As Sap2.ISapObject, skipSend As Boolean) As Boolean Implements ILwcpInterpreter.TrySendChangeToDevice
            Dim AdjustedLwcpObjectPath As String = String.Empty
            ' Splits the SAP object path on dots into its segments.
            Dim l_objectPath As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(a_objectPath, False, "."c)
            Dim messagePath As String = String.Empty
            Dim thisPath As String
            Dim StartIndex As Integer = 1

            ' Segments are taken only after this interpreter's name-with-id; if that name is
            ' absent, IndexOf gives -1 and every segment is considered from the first.
            StartIndex = l_objectPath.IndexOf(Me.GetSapObjectNameWithId)
            ' E.g. segments [this interpreter, LWCP root, "ctl", "3", "tcs"] give "ctl.3.tcs": the
            ' root segment is dropped, and a last segment is dropped only when it names an
            ' LwcpProperty.
            For index As Integer = StartIndex + 1 To l_objectPath.Count - 1
                thisPath = l_objectPath(index)
                'If this is not the last index, then append the path.  If it IS the last index
                'but it is an object, then append the path.  If it is the last index and it is
                'a property, then just ignore it
                If index < l_objectPath.Count - 1 OrElse Not thisPath.StartsWith(Sap2.SapObject.GetSapObjectNameByType(GetType(DataRoot.LwcpProperty))) Then
                    ' And lwcp structure has the root of 'lwcp' that we do not need in lwcp strings.
                    If Not thisPath.StartsWith(Sap2.SapObject.GetSapObjectNameByType(GetType(DataRoot.LwcpRoot))) Then
                        messagePath &= l_objectPath(index)
                        messagePath &= "."
                    End If
                End If
            Next
            ' Removes the trailing dot left by the loop, and an empty result stays empty.
            AdjustedLwcpObjectPath = messagePath.Trim("."c) 'trims look like this 'ctl.3.tcs'
            'Commit 387:
            If AdjustedLwcpObjectPath.StartsWith("VMIX#0") Then
                AdjustedLwcpObjectPath = AdjustedLwcpObjectPath.Replace("VMIX#0", "VMIX")
            End If
            ' Note the different argument order of the private overload: target object before
            ' property name.
            Return TrySendChangeToDevice(AdjustedLwcpObjectPath, targetObject, propertyName, propertyValue, skipSend)
        End Function

        ''' <summary>
        ''' Returns a list holding the property name only when the value actually changed, and an
        ''' empty list otherwise, including for AuthoritativeSource and any unknown name, which are
        ''' not passed to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As Generic.List(Of String)
            Dim lb_SetSuccess As Boolean = False
            ' Both supported properties compare and store the cleaned value, not the raw one.
            Dim CleanedValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then
                If Me.ShortId <> CleanedValue Then
                    Me.ShortId = CleanedValue
                    lb_SetSuccess = True
                End If
            ElseIf String.Equals(PropertyName, "AuthoritativeSource", StringComparison.OrdinalIgnoreCase) Then
                'This is read only.
            ElseIf String.Equals(PropertyName, sm_SendLwcpCommand_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ' The getter always returns an empty string, so any non-empty cleaned value is
                ' sent to the clients and reported as set.
                If Me.SendLwcpCommand <> CleanedValue Then
                    Me.SendLwcpCommand = CleanedValue
                    lb_SetSuccess = True
                End If
            End If
            Dim propertiesSet As New Generic.List(Of String)
            If lb_SetSuccess Then propertiesSet.Add(PropertyName)
            Return propertiesSet
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim l_ReturnValue As Object = Nothing
            ' Names are matched case-insensitively against the member names; LwcpDataRoot,
            ' Clients, ShortId, AuthoritativeSource and the command property are answered here.
            If String.Equals(propertyName, NameOf(Me.LwcpDataRoot), StringComparison.OrdinalIgnoreCase) Then
                l_ReturnValue = Me.LwcpDataRoot
            ElseIf String.Equals(propertyName, NameOf(Me.Clients), StringComparison.OrdinalIgnoreCase) Then
                l_ReturnValue = Me.Clients
            ElseIf String.Equals(propertyName, NameOf(Me.ShortId), StringComparison.OrdinalIgnoreCase) Then
                l_ReturnValue = Me.ShortId
            ElseIf String.Equals(propertyName, NameOf(Me.AuthoritativeSource), StringComparison.OrdinalIgnoreCase) Then
                l_ReturnValue = Me.AuthoritativeSource
            ElseIf String.Equals(propertyName, sm_SendLwcpCommand_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                l_ReturnValue = Me.SendLwcpCommand
            End If
            ' Unknown names fall back to the base class, and so does a known name whose value is
            ' Nothing; the command property returns an empty string, so it never falls back.
            If l_ReturnValue Is Nothing Then
                l_ReturnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return l_ReturnValue
        End Function

#End Region ' #Region "Interface Implementations"

#End Region 'End Functions

    End Class

End Namespace
