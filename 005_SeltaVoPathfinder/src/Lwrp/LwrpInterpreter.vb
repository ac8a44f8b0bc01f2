' Keeps a protocol data tree (ILwrpRoot) in step with one or more LwrpClient connections and sends
' edits made to that tree back out to the device as protocol command lines. When a client joins
' cm_Clients its received-line and connection events are wired. Each received line is parsed,
' applied to the root through ExecuteUpdate, and the resulting property notifications are raised.
' Sync runs in two levels: a VER request first, then, once the VER fields are filled, requests
' whose set depends on the counts VER reported, with completion tracked in a LevelTwo_SyncState.
' Every read and write of shared sync state goes through m_ThreadLocker, and events are raised
' after the lock is released.
Imports System.Reflection

Imports Newtonsoft.Json
Imports NLog

Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports SeltaVo.Pathfinder.Lwrp.Commands
Imports SeltaVo.Pathfinder.Lwcp

Namespace Lwrp

    ''' <summary>
    ''' Interpreter object exposed as a SAP object. It owns the data root and the client list,
    ''' re-raises their sub-object events, and implements IDivertsToDeviceBranch so that edits to
    ''' the tree become device commands.
    ''' </summary>
    <SapObject>
    Public Class LwrpInterpreter
        Inherits InterpreterBase
        Implements IDivertsToDeviceBranch

#Region "Member Variables"

        ''' <summary>
        ''' One logger per class, created in the shared constructor; it receives the error text
        ''' caught during sync and the debug note when a VER update has no client.
        ''' </summary>
        Private Shared sm_Logger As Logger

        ''' <summary>
        ''' Declared WithEvents so the SubObjectAdded, SubObjectRemoved and _devNewDeviceName
        ''' handlers below stay attached to whatever root this field holds.
        ''' </summary>
        Private WithEvents m_LwrpRoot As ILwrpRoot

        ''' <summary>
        ''' Per-area flags for level two sync. Being a Structure, setting it to Nothing resets every
        ''' flag to False, which is how the constructor and Sync start a fresh round.
        ''' </summary>
        Private m_LwrpRoot_LevelTwo_SyncState As LevelTwo_SyncState

        ''' <summary>
        ''' Single spelling of the SendLwrpCommand property name, shared by TrySendChangeToDevice,
        ''' SetPropertyValueByName and GetPropertyValueByName so all three match the same name.
        ''' </summary>
        Private Shared sm_SendLwrpCommand_PropertyName As String = "SendLwrpCommand"

#End Region

#Region "Constructor"

        Shared Sub New()
            sm_Logger = LogManager.GetLogger(GetType(LwrpInterpreter).FullName)
        End Sub

        ''' <summary>
        ''' With no root and no client, both are created by the three-argument constructor.
        ''' </summary>
        Public Sub New(Optional authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)

            Me.New(Nothing, Nothing, authoritativeSource)

        End Sub

        Public Sub New(client As LwrpClient,
                       Optional authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)

            Me.New(Nothing, client, authoritativeSource)

        End Sub

        ''' <summary>
        ''' Uses the given root, or a new LwrpRoot when root is Nothing, and starts with an empty
        ''' client list, cleared level two flags and an empty ShortId.
        ''' </summary>
        Public Sub New(root As ILwrpRoot,
                       client As LwrpClient,
                       Optional authoritativeSource As AuthoritativeSource = Pathfinder.AuthoritativeSource.Clients)

            MyBase.New(authoritativeSource)

            ' A timeout of -1 waits without limit, so this branch always runs unless acquiring the
            ' lock throws.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_LwrpRoot = If(root Is Nothing,
                    New LwrpRoot,
                    root)
                cm_Clients = New SapObjectList(Of IProtocolClient)
                m_LwrpRoot_LevelTwo_SyncState = Nothing
                m_ShortId = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

            ' Added after the write lock is released. A missing client is replaced by a new
            ' LwrpClient, so the list always holds at least one client after construction.
            cm_Clients.TryAdd(If(client Is Nothing,
                                 New LwrpClient,
                                 client),
                              Nothing)

        End Sub

#End Region

        ''' <summary>
        ''' The copied event args carry an object path extended with this interpreter and name it as
        ''' DiversionObject before the base raises them, so listeners see root sub-objects as
        ''' children of the interpreter.
        ''' </summary>
        Private Sub m_LwrpRoot_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_LwrpRoot.SubObjectAdded

            Dim subEventArgs As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            subEventArgs.DiversionObject = Me

            _SubObjectAdded(sender, subEventArgs, True)

        End Sub

        Private Sub m_LwrpRoot_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_LwrpRoot.SubObjectRemoved

            Dim subEventArgs As SubObjectAddRemoveEventArgs = SubObjectAddRemoveEventArgs.CopyAndAppendObjectPath(e, Me)
            subEventArgs.DiversionObject = Me

            _SubObjectRemoved(sender, subEventArgs, True)

        End Sub

#Region "Ways to Sync"

        ''' <summary>
        ''' With a client, syncs only that client, and only when it is an LwrpClient that belongs to
        ''' this interpreter and is connected. With Nothing, recurses once for each connected
        ''' client.
        ''' </summary>
        Private Sub SyncLwrpRoot_LevelOne(client As IProtocolClient)

            If client IsNot Nothing Then

                Dim targetClient As LwrpClient = TryCast(client, LwrpClient)

                If targetClient IsNot Nothing Then

                    ' A client from another interpreter, or one that is not connected, is skipped
                    ' silently and no SyncStarted event is raised.
                    Dim canSync As Boolean = cm_Clients.Contains(targetClient) AndAlso
                                             targetClient.Connected

                    If canSync Then

                        If m_ThreadLocker.TryEnterWriteLock(-1) Then

                            m_LevelOne_Syncing = True

                            m_ThreadLocker.ExitWriteLock()

                        End If

                        ' Raised before the VER request goes out, so listeners see the start
                        ' before any reply can complete level one.
                        OnLevelOne_SyncStarted(EventArgs.Empty)

                        targetClient.Request_Ver(False)

                    End If

                End If

            Else

                ' Filtering on Connected here means the recursive call's own check only needs to
                ' confirm list membership.
                Dim connectedClients As IEnumerable(Of IProtocolClient) = From c In Clients
                                                                          Where c.Connected

                For Each connectedClient As LwrpClient In connectedClients

                    SyncLwrpRoot_LevelOne(connectedClient)
                Next

            End If

        End Sub

        ''' <summary>
        ''' Starts level two after VER is known. It reads the VER counts under a read lock, then for
        ''' each area either sends the matching request when the count is above zero or marks that
        ''' area done at once, since there is nothing to wait for. Requests are sent outside the
        ''' lock.
        ''' </summary>
        Private Sub SyncLwrpRoot_LevelTwo(client As LwrpClient)

            Dim parsedCount As Integer
            Dim tempSourceCount As String = String.Empty
            Dim tempDestinationCount As String = String.Empty
            Dim tempLivewireIcom As String = String.Empty
            Dim tempGpiCount As String = String.Empty
            Dim tempGpoCount As String = String.Empty
            Dim tempMixConfiguration As String = String.Empty

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                m_LevelTwo_Syncing = True

                m_ThreadLocker.ExitWriteLock()

            End If

            OnLevelTwo_SyncStarted(EventArgs.Empty)

            ' IP and SET are requested every time, whatever the counts are.
            client.Request_Ip(False)
            client.Request_Set(False)

            ' The VER fields are copied to locals so the lock is not held while requests are sent;
            ' if reading throws, the locals stay empty and every area below counts as zero.
            If m_ThreadLocker.TryEnterReadLock(-1) Then

                Try

                    tempLivewireIcom = m_LwrpRoot.Ver.LivewireIntercom
                    tempGpiCount = m_LwrpRoot.Ver.GeneralPurposeInputCount
                    tempGpoCount = m_LwrpRoot.Ver.GeneralPurposeOutputCount
                    tempSourceCount = m_LwrpRoot.Ver.LivewireSourceCount

                    ' Keeps only the part before the first slash: "32/64" becomes "32".
                    ' Check_IsLevelTwoSyncComplete parses the same first part.
                    If tempSourceCount.Contains("/") Then

                        tempSourceCount = tempSourceCount.Substring(0, tempSourceCount.IndexOf("/"))

                    End If

                    tempDestinationCount = m_LwrpRoot.Ver.LivewireDestinationCount
                    tempMixConfiguration = m_LwrpRoot.Ver.MixConfiguration

                Catch ex As Exception

                    sm_Logger.Log(LogLevel.Error, "LwrpInterpreter_SyncLwrpRoot_LevelTwo Error:" & ex.Message)

                End Try

                m_ThreadLocker.ExitReadLock()

            End If

            ' TryParse fails on an empty or non-numeric value, so a missing count is treated like
            ' zero: the area is marked done and nothing is requested.
            If Integer.TryParse(tempLivewireIcom, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_Icom(False)

            Else

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.LivewireIntercom = True

                    m_ThreadLocker.ExitWriteLock()

                End If

            End If

            ' A positive GPO count sends both CfgGpo and AddGpo requests. For a device typed
            ' ziport, the GPO and GPI flags are then set straight away instead of waiting for
            ' replies.
            If Integer.TryParse(tempGpoCount, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_CfgGpo(False)
                client.Request_AddGpo(False)

                If GetDeviceType() = DeviceTypes.ziport Then

                    If m_ThreadLocker.TryEnterWriteLock(-1) Then

                        m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeOutputCount = True
                        m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeInputCount = True

                        m_ThreadLocker.ExitWriteLock()

                    End If

                End If

            Else

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeOutputCount = True

                    m_ThreadLocker.ExitWriteLock()

                End If

            End If

            If Integer.TryParse(tempGpiCount, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_AddGpi(False)

            Else

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeInputCount = True

                    m_ThreadLocker.ExitWriteLock()

                End If

            End If

            ' Example: VER source count "0/8" gives "0", so no SRC request is sent and
            ' LivewireSourceCount is marked done.
            If Integer.TryParse(tempSourceCount, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_Src(False)

            Else

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.LivewireSourceCount = True

                    m_ThreadLocker.ExitWriteLock()

                End If

            End If

            If Integer.TryParse(tempDestinationCount, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_Dst(False)

            Else

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.LivewireDestinationCount = True

                    m_ThreadLocker.ExitWriteLock()

                End If

            End If

            ' The INP and MIX requests have no flag in LevelTwo_SyncState, so they never hold back
            ' completion.
            If Integer.TryParse(tempMixConfiguration, parsedCount) AndAlso parsedCount > 0 Then

                client.Request_Inp(False)
                client.Request_Mix(False)

            End If

            ' Checked once here because every area may already be marked done, for example a
            ' device that reports all counts as zero.
            Check_IsLevelTwoSyncComplete()

        End Sub

        ''' <summary>
        ''' Runs only while level two is in progress. Flags not yet set are refreshed from the
        ''' root's contents, and completion needs all six. On success it stops the timer, clears
        ''' Syncing, sets SyncComplete and raises the event. Otherwise it re-arms the timer.
        ''' </summary>
        Protected Overrides Sub Check_IsLevelTwoSyncComplete()

            Dim isLevelTwo_Syncing As Boolean

            If m_ThreadLocker.TryEnterReadLock(-1) Then

                isLevelTwo_Syncing = m_LevelTwo_Syncing

                m_ThreadLocker.ExitReadLock()

            End If

            If isLevelTwo_Syncing Then

                ' The flag updates run inside the write lock. Completion bookkeeping takes the
                ' lock a second time, so the event is raised with no lock held.
                Dim CheckForLevelTwoSyncComplete As Func(Of Boolean) =
                    Function()

                        Dim result As Boolean = False

                        If m_ThreadLocker.TryEnterWriteLock(-1) Then

                            Try

                                ' A positive source count is done only once the Src list holds at
                                ' least one entry. A parsed count of zero or less marks it done,
                                ' and an empty or unparseable count leaves it pending.
                                If Not m_LwrpRoot_LevelTwo_SyncState.LivewireSourceCount Then

                                    m_LwrpRoot_LevelTwo_SyncState.LivewireSourceCount = False

                                    If Not String.Equals(m_LwrpRoot.Ver.LivewireSourceCount, String.Empty) Then

                                        Dim sourceCountLowest As Integer

                                        If Integer.TryParse(m_LwrpRoot.Ver.LivewireSourceCount.Split("/"c)(0), sourceCountLowest) Then

                                            If sourceCountLowest > 0 Then

                                                If m_LwrpRoot.Src.Count > 0 Then

                                                    m_LwrpRoot_LevelTwo_SyncState.LivewireSourceCount = True

                                                End If

                                            Else

                                                m_LwrpRoot_LevelTwo_SyncState.LivewireSourceCount = True

                                            End If

                                        End If

                                    End If

                                End If

                                ' Example: a destination count of "16" with an empty Dst list
                                ' leaves the flag False until a DST reply adds entries.
                                If Not m_LwrpRoot_LevelTwo_SyncState.LivewireDestinationCount Then

                                    Dim destinationCount As Integer

                                    m_LwrpRoot_LevelTwo_SyncState.LivewireDestinationCount =
                                        Integer.TryParse(m_LwrpRoot.Ver.LivewireDestinationCount, destinationCount) AndAlso
                                        destinationCount > 0 AndAlso
                                        m_LwrpRoot.Dst.Count > 0

                                End If

                                ' Done only when the intercom count is positive and Icom.IsSet()
                                ' returns True; any other count leaves the flag unchanged here.
                                If Not m_LwrpRoot_LevelTwo_SyncState.LivewireIntercom Then

                                    Dim livewireIntercom As Integer

                                    If Integer.TryParse(m_LwrpRoot.Ver.LivewireIntercom, livewireIntercom) AndAlso livewireIntercom > 0 Then

                                        m_LwrpRoot_LevelTwo_SyncState.LivewireIntercom = m_LwrpRoot.Icom.IsSet()

                                    End If

                                End If

                                If Not m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeInputCount Then

                                    Dim generalPurposeInputCount As Integer

                                    m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeInputCount =
                                        Integer.TryParse(m_LwrpRoot.Ver.GeneralPurposeInputCount, generalPurposeInputCount) AndAlso
                                        generalPurposeInputCount > 0 AndAlso
                                        m_LwrpRoot.Gpi.Count > 0

                                End If

                                If Not m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeOutputCount Then

                                    Dim generalPurposeOutputCount As Integer

                                    m_LwrpRoot_LevelTwo_SyncState.GeneralPurposeOutputCount =
                                        Integer.TryParse(m_LwrpRoot.Ver.GeneralPurposeOutputCount, generalPurposeOutputCount) AndAlso
                                        generalPurposeOutputCount > 0 AndAlso
                                        m_LwrpRoot.Gpo.Count > 0

                                End If

                                ' SyncComplete also needs Version, which only ProcessUpdateFromVer
                                ' sets.
                                result = m_LwrpRoot_LevelTwo_SyncState.SyncComplete()

                            Catch ex As Exception

                                sm_Logger.Log(LogLevel.Error, "LwrpInterpreter_Check_IsLevelTwoSyncComplete Error:" & ex.Message)

                            End Try

                            m_ThreadLocker.ExitWriteLock()

                        End If

                        Return result

                    End Function

                ' The lambda runs here, synchronously, and its result picks the branch.
                If CheckForLevelTwoSyncComplete() Then

                    If m_ThreadLocker.TryEnterWriteLock(-1) Then

                        m_LevelTwo_SyncCompleteTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                        m_LevelTwo_SyncCompleteTimer_Set = False
                        m_LevelTwo_Syncing = False
                        m_LevelTwo_SyncComplete = True

                        m_ThreadLocker.ExitWriteLock()

                    End If

                    OnLevelTwo_SyncComplete(EventArgs.Empty)

                Else

                    ' Arms the timer as one-shot: it fires after
                    ' m_LevelTwo_SyncCompleteTimer_CheckDelay and has an infinite period.
                    If m_ThreadLocker.TryEnterWriteLock(-1) Then

                        m_LevelTwo_SyncCompleteTimer.Change(m_LevelTwo_SyncCompleteTimer_CheckDelay,
                                                            TimeSpan.FromMilliseconds(System.Threading.Timeout.Infinite))
                        m_LevelTwo_SyncCompleteTimer_Set = True

                        m_ThreadLocker.ExitWriteLock()

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Decides from the VER fields whether level one is done. On the first time it is, it sets
        ''' the Version flag, raises LevelOne_SyncComplete and starts level two on the client that
        ''' sent the update.
        ''' </summary>
        Private Sub ProcessUpdateFromVer(Optional updateClient As LwrpClient = Nothing)

            Dim levelOne_SyncInit As Boolean = False
            Dim levelOne_SyncComplete As Boolean
            Dim levelTwo_SyncComplete As Boolean
            Dim interface_updateClient As IStringProtocolClient = updateClient

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                Try

                    levelOne_SyncComplete = m_LevelOne_SyncComplete

                    ' The chain below works as a logical AND: level one is ready only when
                    ' LwrpVersion, DeviceName, both Livewire counts and both GPIO counts are all
                    ' non-empty. Any empty field keeps m_LevelOne_Syncing True, so a later VER
                    ' line can try again.
                    If Not levelOne_SyncComplete Then

                        levelOne_SyncInit = True

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.LwrpVersion.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.DeviceName.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.LivewireSourceCount.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.LivewireDestinationCount.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.GeneralPurposeInputCount.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        If levelOne_SyncInit AndAlso Not m_LwrpRoot.Ver.GeneralPurposeOutputCount.IsNullOrEmpty Then

                            levelOne_SyncInit = True

                        Else

                            levelOne_SyncInit = False

                        End If

                        m_LevelOne_Syncing = Not levelOne_SyncInit

                    Else

                        ' When level one was already complete, the code below runs again but does
                        ' not raise the complete event a second time.
                        levelOne_SyncInit = True

                    End If

                Catch ex As Exception

                    sm_Logger.Log(LogLevel.Error, "LwrpInterpreter_ProcessUpdateFromVer Error:" & ex.Message)

                End Try

                m_ThreadLocker.ExitWriteLock()

            End If

            If levelOne_SyncInit Then

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_LwrpRoot_LevelTwo_SyncState.Version = True
                    m_LevelOne_SyncComplete = True

                    levelTwo_SyncComplete = m_LevelTwo_SyncComplete

                    m_ThreadLocker.ExitWriteLock()

                End If

                ' The local holds the value read before this call set the flag, so the event fires
                ' only on the transition from incomplete to complete.
                If Not levelOne_SyncComplete Then OnLevelOne_SyncComplete(EventArgs.Empty)

                Dim updateLwrpClient As LwrpClient = TryCast(interface_updateClient, LwrpClient)

                ' Level two needs a client to send requests on. Without one it is logged and not
                ' started.
                If interface_updateClient IsNot Nothing Then

                    If Not levelTwo_SyncComplete Then SyncLwrpRoot_LevelTwo(updateLwrpClient)

                Else

                    sm_Logger.Log(LogLevel.Debug, "Update not tied to client, unable to trigger level two sync.")

                End If


            End If

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Exposed as a SAP sub-object so the data tree appears under the interpreter.
        ''' </summary>
        <SapSubObject>
        Public ReadOnly Property LwrpDataRoot() As ILwrpRoot
            Get
                Return m_LwrpRoot
            End Get
        End Property

        ''' <summary>
        ''' The base class reaches the same root through this override.
        ''' </summary>
        Protected Overrides ReadOnly Property DataRoot() As IDataRoot
            Get
                Return m_LwrpRoot
            End Get
        End Property

        ''' <summary>
        ''' Write-only text property: the getter always returns an empty string, so a read never
        ''' shows the last command sent.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.WO,
                     SapPropertyAttribute.SyntaxTypes.TXT,
                     False, True, "", False, "", "")>
        Public Property SendLwrpCommand() As String
            Get
                Return String.Empty
            End Get
            Set(value As String)

                Dim command As String = value

                ' Escape sequences in the text are turned into their characters before sending.
                command = StringCleaning.ReplaceEscapeChars(command)

                If Not command.EndsWith(ControlChars.CrLf) Then

                    command += ControlChars.CrLf

                End If

                ' A CRLF is added when missing, so "VER" goes out as "VER" plus CRLF, and the line
                ' is sent to every client, not just the first.
                For Each client As LwrpClient In Clients

                    client.Submit_String(command)

                Next

            End Set
        End Property

        ''' <summary>
        ''' Carries no data. Handlers read the new name themselves, for example through
        ''' GetDeviceName.
        ''' </summary>
        Public Event _devNewDeviceName As EventHandler

        Private Sub On_devNewDeviceName(deviceName As String)

            RaiseEvent _devNewDeviceName(Me, EventArgs.Empty)

        End Sub

        Private Sub m_LwrpRoot__devNewDeviceName(sender As Object, e As EventArgs) Handles m_LwrpRoot._devNewDeviceName

            On_devNewDeviceName(m_LwrpRoot.Ver.DeviceName)

        End Sub

#Region "Overridden Event Handlers"

        ''' <summary>
        ''' After the base handling, hooks the received-line and connection handlers when an
        ''' LwrpClient is added, and unhooks them when it is deleted. Items that are not LwrpClients
        ''' are ignored.
        ''' </summary>
        Protected Overrides Sub m_Clients_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs)

            MyBase.m_Clients_CollectionChanged(sender, e)

            ' A Static local in an instance method is kept per instance, so the same delegate
            ' bound to this interpreter is used for both AddHandler and RemoveHandler.
            Static clientCommandRxHandler As EventHandler(Of ReceivedStringEventArgs)

            If clientCommandRxHandler Is Nothing Then

                clientCommandRxHandler = AddressOf m_Client_CommandRx

            End If

            If e.ChangedItem IsNot Nothing Then

                Dim client As LwrpClient = TryCast(e.ChangedItem, LwrpClient)

                If client IsNot Nothing Then

                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then

                        AddHandler client.LwrpCommandRx, clientCommandRxHandler

                        AddHandler client.Connection_Established,
                            AddressOf ConnectionEstablished

                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then

                        RemoveHandler client.LwrpCommandRx, clientCommandRxHandler

                        RemoveHandler client.Connection_Established,
                            AddressOf ConnectionEstablished

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Entry point for every line a client receives. Lines that do not parse, or a root that is
        ''' not an ILwrpRoot, are ignored. A parsed line updates the root, and property
        ''' notifications are raised only after the update is applied.
        ''' </summary>
        Protected Sub m_Client_CommandRx(sender As Object, e As ReceivedStringEventArgs)

            Dim line As String = e.String

            Dim parsedCommand As LwrpCommand = LwrpCommand.ParseLine(line)

            Dim root As ILwrpRoot = TryCast(DataRoot, ILwrpRoot)

            If root IsNot Nothing AndAlso
                parsedCommand IsNot Nothing Then

                ' ExecuteUpdate returns the changes it made, and each one is raised on its own
                ' changed object with the originating message.
                Dim raisePropertyChanged As IList(Of SapObjectPropertyChangedEventArgs) = root.ExecuteUpdate(parsedCommand)

                For Each propChanged As SapObjectPropertyChangedEventArgs In raisePropertyChanged

                    propChanged.ChangedObject.RaiseSapPropertyChanged(propChanged.ChangedPropertyName, propChanged.OriginatingMessage)

                Next

                Dim senderClient As LwrpClient = TryCast(sender, LwrpClient)

                ' An ERROR reply whose text contains "invalid password" in any case stops the
                ' client's login timer and marks its login as failed.
                If String.Equals(parsedCommand.Command, "ERROR", StringComparison.OrdinalIgnoreCase) AndAlso
                    line.IndexOf("invalid password", 0, StringComparison.OrdinalIgnoreCase) > -1 Then

                    senderClient.KillLoginSuccessTimer()
                    senderClient.LoginState = LoginStates.LoginFailed

                End If

                ' Each incoming line moves sync forward: a VER reply drives level one, and any
                ' other line, once level one is done and while level two is incomplete, triggers a
                ' completion check.
                If Not m_LevelOne_SyncComplete AndAlso
                    String.Equals(parsedCommand.Command, GetType(Elements.Ver).Name, StringComparison.OrdinalIgnoreCase) Then

                    If senderClient IsNot Nothing Then

                        ProcessUpdateFromVer(senderClient)

                    End If

                ElseIf Not m_LevelTwo_SyncComplete Then

                    Check_IsLevelTwoSyncComplete()

                End If

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Raises a SAP property change for objects that implement ISapObject; any other object is
        ''' ignored.
        ''' </summary>
        Public Sub ChangedProperty(changedObject As Object, propertyName As String)

            Dim sapChangedObject As ISapObject = TryCast(changedObject, ISapObject)

            If sapChangedObject IsNot Nothing Then

                sapChangedObject.RaiseSapPropertyChanged(propertyName)

            End If

        End Sub

        ''' <summary>
        ''' Client list sub-object events are passed on as they arrive, without the path extension
        ''' and diversion used for root events.
        ''' </summary>
        Private Sub m_Clients_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Clients.SubObjectAdded

            _SubObjectAdded(sender, e)

        End Sub

        Private Sub m_Clients_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Clients.SubObjectRemoved

            _SubObjectRemoved(sender, e)

        End Sub

#End Region

#Region "Methods"

#Region "Divert To Device"

        ''' <summary>
        ''' Turns a property change on a tree object into a command line and submits it to every
        ''' client unless skipSend is set; with skipSend the command is still built. Always returns
        ''' True. GPIO pin states, the SendLwrpCommand property and ILwrpCustomCommandProcessor
        ''' targets are handled specially, and all other targets go through the generic builder
        ''' below.
        ''' </summary>
        Public Function TrySendChangeToDevice(a_objectPath As String,
                                              propertyName As String,
                                              propertyValue As String,
                                              targetObject As ISapObject,
                                              skipSend As Boolean) As Boolean Implements IDivertsToDeviceBranch.TrySendChangeToDevice

            Dim t As Type = Nothing
            Dim command As String
            Dim isDone As Boolean = False
            Dim isCustomCommandHandled As Boolean = False

            If targetObject IsNot Nothing Then

#Region "GpioPinState"

                t = targetObject.GetType()

                ' The exact type is compared, so a subclass of GpioPinState takes the generic path
                ' instead.
                If t Is GetType(Elements.GpioPinState) Then

                    Dim pinState As GpioPinState = TryCast(targetObject, GpioPinState)

                    If pinState IsNot Nothing Then

                        Dim enumeratedPath As IList(Of String) = LwcpMessageBase.GetEnumeratedObjectPath(a_objectPath, False)

                        Dim id As Integer

                        ' Needs a numeric pin Id and a path of at least two segments, because the
                        ' port segment is the second to last.
                        If Integer.TryParse(pinState.Id, id) AndAlso enumeratedPath.Count > 1 Then

                            Dim gpioState As String = String.Empty

                            ' The state string has one "x" placeholder for each earlier pin, then
                            ' this pin's state. Example: Id "3" with PulseHigh gives "xxh"; Id "1"
                            ' with value "l" gives "l". Quote characters are removed from the
                            ' value.
                            For i = 1 To id - 1

                                gpioState &= "x"

                            Next

                            If String.Equals(propertyName, "PulseHigh", StringComparison.OrdinalIgnoreCase) Then

                                gpioState &= "h"

                            ElseIf String.Equals(propertyName, "PulseLow", StringComparison.OrdinalIgnoreCase) Then

                                gpioState &= "l"

                            Else

                                gpioState &= propertyValue.ToString().Replace(Chr(34), String.Empty)

                            End If

                            ' Example: a path ending in "Gpo#2" then the pin gives "GPO 2 xxh",
                            ' and a PulseHigh value of "500" adds " DURATION:500".
                            Dim gpioIoString As String = enumeratedPath(enumeratedPath.Count - 2)

                            command = String.Empty

                            If gpioIoString.StartsWith("Gpi#", StringComparison.OrdinalIgnoreCase) Then

                                command = String.Format("GPI {0} {1}",
                                                        gpioIoString.Substring(4),
                                                        gpioState)

                            ElseIf gpioIoString.StartsWith("Gpo#", StringComparison.OrdinalIgnoreCase) Then

                                command = String.Format("GPO {0} {1}",
                                                        gpioIoString.Substring(4),
                                                        gpioState)

                            End If

                            If String.Equals(propertyName, "PulseHigh", StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(propertyName, "PulseLow", StringComparison.OrdinalIgnoreCase) Then

                                command &= (" DURATION:" & propertyValue.ToString().Replace(Chr(34), String.Empty))

                            End If

                            command &= ControlChars.CrLf

                            For Each gpioPinStateClient As LwrpClient In cm_Clients

                                If Not skipSend Then

                                    gpioPinStateClient.Submit_Command(command)

                                End If

                            Next

                        End If

                    End If

                    ' Set even when the pin could not be parsed, so the generic builder below
                    ' never sends anything for a GpioPinState.
                    isDone = True

                ElseIf t Is GetType(LwrpInterpreter) AndAlso
                    propertyName = sm_SendLwrpCommand_PropertyName Then

                    ' Marks the change as handled and routes it through the property setter, which
                    ' adds the CRLF and sends it to all clients.
                    isCustomCommandHandled = True

                    If Not skipSend Then

                        SendLwrpCommand = propertyValue

                    End If

                End If

#End Region

#Region "Custom Commands"

                ' This runs after the GPIO check for every target. A processor that returns
                ' Nothing still counts as handled, so nothing is sent for it.
                Dim lwrpCommandProcessor = TryCast(targetObject, ILwrpCustomCommandProcessor)

                If lwrpCommandProcessor IsNot Nothing Then

                    Dim customCommand = lwrpCommandProcessor.GenerateSendToEquipmentCommand(propertyName, propertyValue)

                    If customCommand IsNot Nothing Then

                        command = customCommand.ToString() & ControlChars.CrLf

                        For Each customCommandClient As LwrpClient In cm_Clients

                            If Not skipSend Then customCommandClient.Submit_Command(command)

                        Next

                    End If

                    isCustomCommandHandled = True

                End If

#End Region

            End If

            ' Generic path. An ILwrpElement builds its own change command. Any other target gets a
            ' new instance of its type with only the changed property set, and that instance's
            ' ToString output is the command.
            If Not isCustomCommandHandled Then

                Dim realPropertyName As String = propertyName

                If Not realPropertyName.IsNullOrEmpty() Then

                    Dim element = TryCast(targetObject, ILwrpElement)

                    If element IsNot Nothing Then

                        command = element.GenerateLwrpChangeCommand(propertyName, propertyValue)

                    Else

                        ' Activator.CreateInstance needs a public parameterless constructor on the
                        ' target's type.
                        Dim someObject = Activator.CreateInstance(targetObject.[GetType]())

                        Dim accessor = TryCast(someObject, IAccessor)

                        If accessor IsNot Nothing Then

                            ' An empty value, or one made only of quote characters such as two
                            ' double quotes, is sent as the LwrpElement.NULLNULLNULL marker.
                            If (propertyValue.IsNullOrEmpty() OrElse propertyValue.Replace(Chr(34), String.Empty).IsNullOrEmpty()) Then

                                accessor.SetPropertyValueByName(realPropertyName, LwrpElement.NULLNULLNULL)

                            Else

                                accessor.SetPropertyValueByName(realPropertyName, propertyValue)

                            End If

                        Else

                            someObject.GetType().GetProperty(realPropertyName).SetValue(someObject, propertyValue, Nothing)

                        End If

                        ' Indexed elements carry the target's PortId into the new instance, so the
                        ' command addresses the same port.
                        If someObject.[GetType]().GetInterface(GetType(ILwrpIndexedElement).Name) IsNot Nothing Then

                            DirectCast(someObject, ILwrpIndexedElement).PortId = DirectCast(targetObject, ILwrpIndexedElement).PortId

                        End If

                        command = someObject.ToString()

                    End If

                Else

                    ' With no property name, the value itself is sent as the command line.
                    command = propertyValue.ToString()

                End If

                ' An empty command is not sent, and neither is anything after the GPIO branch set
                ' isDone.
                If Not command.IsNullOrEmpty AndAlso
                    Not isDone Then

                    For Each client As LwrpClient In cm_Clients

                        If Not skipSend Then client.Submit_Command(command)

                    Next

                End If

            End If

            Return True

        End Function

#End Region

        ''' <summary>
        ''' Starts a full resync: clears both completion flags and all level two flags, then runs
        ''' level one for the given client, or for every connected client when client is Nothing.
        ''' </summary>
        Public Overrides Sub Sync(client As IProtocolClient)

            If m_ThreadLocker.TryEnterWriteLock(-1) Then

                m_LevelOne_SyncComplete = False
                m_LevelTwo_SyncComplete = False
                m_LwrpRoot_LevelTwo_SyncState = Nothing

                m_ThreadLocker.ExitWriteLock()

            End If

            SyncLwrpRoot_LevelOne(client)

        End Sub

#Region "Other"

        ''' <summary>
        ''' Hostname from the IP reply, with LwrpRoot.CleanTrimChars trimmed from both ends; empty
        ''' until IP has been received.
        ''' </summary>
        Public Function GetHostname() As String

            Dim hostname As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(-1) Then

                hostname = m_LwrpRoot.Ip.Hostname.Trim(LwrpRoot.CleanTrimChars)

                m_ThreadLocker.ExitReadLock()

            End If

            Return hostname

        End Function

        Public Function GetDeviceName() As String

            Dim deviceName As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(-1) Then

                deviceName = m_LwrpRoot.Ver.DeviceName.Trim(LwrpRoot.CleanTrimChars)

                m_ThreadLocker.ExitReadLock()

            End If

            Return deviceName

        End Function

        ''' <summary>
        ''' Prefers the hostname and falls back to the VER device name when the hostname is empty
        ''' after trimming.
        ''' </summary>
        Public Function GetBestDeviceName() As String

            Dim deviceName As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(-1) Then

                Dim hostname = m_LwrpRoot.Ip.Hostname.Trim(LwrpRoot.CleanTrimChars)

                deviceName = If(hostname.IsNullOrEmpty(),
                                m_LwrpRoot.Ver.DeviceName.Trim(LwrpRoot.CleanTrimChars),
                                hostname)

                m_ThreadLocker.ExitReadLock()

            End If

            Return deviceName

        End Function

        ''' <summary>
        ''' When the first client is an LwrpClient, its remote endpoint host replaces the best
        ''' device name; the name is used only when there are no clients or the first is another
        ''' client type.
        ''' </summary>
        Public Function GetDeviceDescription() As String

            Dim deviceDescription As String = GetBestDeviceName()

            Dim client As IProtocolClient = Nothing

            client = If(cm_Clients.Count() > 0,
                        cm_Clients.First(),
                        Nothing)

            If client IsNot Nothing Then

                Dim firstLwrpClient As LwrpClient = TryCast(client, LwrpClient)

                If firstLwrpClient IsNot Nothing Then

                    deviceDescription = firstLwrpClient.GetRemoteEndpointUri().Host

                End If

            End If

            Return deviceDescription

        End Function

        ''' <summary>
        ''' Maps the VER device name to DeviceTypes, ignoring case. A lowercased name that equals an
        ''' enum name exactly is parsed directly. Otherwise the explicit list below covers names
        ''' with dots, slashes, dashes or spaces, for example "vx engine" gives vx_engine. Anything
        ''' else is unknown.
        ''' </summary>
        Public Function GetDeviceType() As DeviceTypes

            Dim deviceName As String = GetDeviceName()

            Dim deviceTypeLookup = deviceName.ToLower()

            Dim resultObj As Object
            Dim finalValue As DeviceTypes

            Dim deviceTypeNames As String() = [Enum].GetNames(GetType(DeviceTypes))

            ' Contains compares strings exactly, so only enum names written all in lowercase can
            ' match here.
            If deviceTypeNames.Contains(deviceTypeLookup) Then

                resultObj = [Enum].Parse(GetType(DeviceTypes), deviceName, True)
                finalValue = DirectCast(resultObj, DeviceTypes)

            Else

                If (deviceTypeLookup = "axiaxnode.combo") Then

                    finalValue = DeviceTypes.axiaxnode_combo

                ElseIf (deviceTypeLookup = "axiaxnode.router") Then

                    finalValue = DeviceTypes.axiaxnode_router

                ElseIf (deviceTypeLookup = "axiaxnode.aes4x4") Then

                    finalValue = DeviceTypes.axiaxnode_aes

                ElseIf (deviceTypeLookup = "axiaxnode.gpio") Then

                    finalValue = DeviceTypes.axiaxnode_gpio

                ElseIf (deviceTypeLookup = "axiaxnode.analog4x4") Then

                    finalValue = DeviceTypes.axiaxnode_analog

                ElseIf (deviceTypeLookup = "axiaxnode.swps") Then

                    finalValue = DeviceTypes.axiaxnode_swps

                ElseIf (deviceTypeLookup = "257pdm") Then

                    finalValue = DeviceTypes.pdm257

                ElseIf (deviceTypeLookup = "z/ip one") Then

                    finalValue = DeviceTypes.zipone

                ElseIf (deviceTypeLookup = "omnia-one") Then

                    finalValue = DeviceTypes.omnia_one

                ElseIf (deviceTypeLookup = "vx engine") Then

                    finalValue = DeviceTypes.vx_engine

                ElseIf (deviceTypeLookup = "axiaxnode.mic") Then

                    finalValue = DeviceTypes.axiaxnode_mic

                ElseIf (deviceTypeLookup = Elements.Ver.DeviceNames.XNode_Sdi) Then

                    finalValue = DeviceTypes.axiaxnode_sdi

                ElseIf (deviceTypeLookup = "axiarcp.xy") Then

                    finalValue = DeviceTypes.axiarcp_xy

                Else

                    finalValue = DeviceTypes.unknown

                End If

            End If

            Return finalValue

        End Function

#End Region

        ''' <summary>
        ''' Adds the client list under the key "Clients"; Dictionary.Add throws if the base result
        ''' already has that key.
        ''' </summary>
        Public Overrides Function GetSapSubObjectLists() As System.Collections.Generic.Dictionary(Of String, System.Collections.IEnumerable)

            Dim SubObjectLists = MyBase.GetSapSubObjectLists()

            SubObjectLists.Add("Clients", Clients)

            Return SubObjectLists

        End Function

        ''' <summary>
        ''' The data root is listed first, ahead of the base sub-objects.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean,
                                           includeMounts As Boolean) As System.Collections.Generic.List(Of ISapObject)

            Dim SubObjects = New Generic.List(Of ISapObject)

            SubObjects.Add(LwrpDataRoot)
            SubObjects.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))

            Return SubObjects

        End Function

        ''' <summary>
        ''' Handles only ShortId and SendLwrpCommand. The value is cleaned with
        ''' LwcpMessageProperty.CleanString first. The result lists the property name only when a
        ''' change was made, and is empty otherwise.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String,
                                       value As String) As System.Collections.Generic.List(Of String)

            Dim propertyChanged As Boolean = False

            Dim interface_Value As String = LwcpMessageProperty.CleanString(value)

            ' AuthoritativeSource is recognised but left unchanged and reported as not changed;
            ' other names are not passed to the base.
            If String.Equals(PropertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then

                If ShortId <> interface_Value Then

                    ShortId = interface_Value

                    propertyChanged = True

                End If

            ElseIf String.Equals(PropertyName, "AuthoritativeSource", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, sm_SendLwrpCommand_PropertyName, StringComparison.OrdinalIgnoreCase) Then

                ' The getter always returns an empty string, so any non-empty value counts as a
                ' change and is sent, while an empty value is never sent.
                If SendLwrpCommand <> interface_Value Then

                    SendLwrpCommand = interface_Value

                    propertyChanged = True

                End If

            End If

            Dim changedPropertyNames = New List(Of String)

            If propertyChanged Then

                changedPropertyNames.Add(PropertyName)

            End If

            Return changedPropertyNames

        End Function

        ''' <summary>
        ''' Returns the interpreter's own properties. Names that match none of them, or that give
        ''' Nothing, fall back to the base; SendLwrpCommand gives an empty string, so that name
        ''' never reaches the base.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim propertyValue As Object = Nothing

            If String.Equals(propertyName, NameOf(LwrpDataRoot), StringComparison.OrdinalIgnoreCase) Then

                propertyValue = LwrpDataRoot

            ElseIf String.Equals(propertyName, NameOf(Clients), StringComparison.OrdinalIgnoreCase) Then

                propertyValue = Clients

            ElseIf String.Equals(propertyName, NameOf(ShortId), StringComparison.OrdinalIgnoreCase) Then

                propertyValue = ShortId

            ElseIf String.Equals(propertyName, NameOf(AuthoritativeSource), StringComparison.OrdinalIgnoreCase) Then

                propertyValue = AuthoritativeSource

            ElseIf String.Equals(propertyName, sm_SendLwrpCommand_PropertyName, StringComparison.OrdinalIgnoreCase) Then

                propertyValue = SendLwrpCommand

            End If

            If propertyValue Is Nothing Then

                propertyValue = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return propertyValue

        End Function

#End Region

#Region "Supporting Struct"

        ''' <summary>
        ''' Tracks which level two areas are satisfied. Version is set by ProcessUpdateFromVer. The
        ''' count flags are set either at sync start when there is nothing to request, or by
        ''' Check_IsLevelTwoSyncComplete once data has arrived.
        ''' </summary>
        Protected Structure LevelTwo_SyncState

            Public Version As Boolean

            Public LivewireSourceCount As Boolean

            Public LivewireDestinationCount As Boolean

            Public LivewireIntercom As Boolean

            Public GeneralPurposeInputCount As Boolean

            Public GeneralPurposeOutputCount As Boolean

            ''' <summary>
            ''' True only when all six flags are True.
            ''' </summary>
            Public Function SyncComplete() As Boolean

                Dim isComplete As Boolean = True

                isComplete = isComplete AndAlso Version
                isComplete = isComplete AndAlso LivewireSourceCount
                isComplete = isComplete AndAlso LivewireDestinationCount
                isComplete = isComplete AndAlso LivewireIntercom
                isComplete = isComplete AndAlso GeneralPurposeInputCount
                isComplete = isComplete AndAlso GeneralPurposeOutputCount

                Return isComplete

            End Function

        End Structure

#End Region

    End Class

End Namespace
