' Routes SAP protocol messages from connected clients into a data root, and sends change notices
' back out to the clients whose subscriptions match. Clients enter the Clients list through the
' constructors or AddClient, and the list's change handler wires their receive and disconnect
' events. An incoming message then flows through m_Client_MessageRx into ProcessMessage, which
' handles login, the authentication gate, intercepts, redirection and finally the operation
' dispatch against SapDataRoot. Root events for added or removed paths, property changes and
' cluster messages, as well as messages relayed by redirector clients, are matched against each
' client's stored subscriptions by CompareSubscriptionToMessage. The base class's reader-writer
' lock guards the intercept list and the fields set at construction.
Imports NLog

Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2.InternalSap
Imports SeltaVo.Pathfinder.Sap2.InternalSap.BaseRoots
Imports SeltaVo.Pathfinder.Sap2.SapUsers
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml.Linq



Namespace Sap2
    ''' <summary>
    ''' This class is not a manager (decentralized control) but an interpreter (central control),
    ''' used by the server or possible NDS device itself that manipulates SAP adherent objects (if necessary).
    ''' </summary>
    ''' <remarks></remarks>
    <SapObject()> Public Class SapInterpreter : Inherits InterpreterBase : Implements ISapInterpreter

#Region "Constructors"

        ''' <summary>
        ''' One logger for the class, named after its full type name. It receives trace entries when
        ''' intercepts are added or removed, debug entries from path comparisons, and errors caught
        ''' while matching subscriptions.
        ''' </summary>
        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(SapInterpreter).FullName)

        ''' <summary>
        ''' Constructor used when no sapRoot or client provided.
        ''' </summary>
        ''' <remarks>Used only by apps that have their own unique ISapRoot Interface.</remarks>
        Public Sub New(Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            ' Passes no root and no client, so the full constructor creates a SapServerRoot that
            ' this instance owns and later disposes.
            Me.New(Nothing, Nothing, authoritativeSource)
        End Sub


        ''' <summary>
        ''' Constructor used when no ISapRoot provided.
        ''' </summary>
        ''' <remarks>Used only by apps that have their own unique ISapRoot Interface.</remarks>
        Public Sub New(client As ISapClient, Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            ' Passes no root, so the interpreter builds and owns its own SapServerRoot, and the
            ' given client is added to Clients right away.
            Me.New(Nothing, client, authoritativeSource)
        End Sub

        ''' <summary>
        ''' The constructor for a client SAP.
        ''' </summary>
        Public Sub New(root As ISapRoot, client As ISapClient, Optional authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            ' The base class receives the authoritative source before any field here is set.
            MyBase.New(authoritativeSource)
            ' A timeout of -1 waits for the write lock without limit. The intercept list, root,
            ' client list and ShortId are only set while the lock is held.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Starts with no intercepts. Each entry pairs a regular-expression pattern with a
                ' callback, and ProcessMessage tests every authenticated message against these
                ' entries.
                m_MessageIntercepts = New List(Of KeyValuePair(Of String, Func(Of SapMessage, InterceptResult)))
                If root IsNot Nothing Then
                    m_SapRoot = root
                Else
                    ' With no root supplied, a new SapServerRoot is created and flagged as owned,
                    ' so that Dispose disposes only a root this instance made.
                    m_SapRoot = New SapServerRoot()
                    m_OwnsSapRoot = True
                End If
                ' A new, empty client list. Adding to or removing from it raises the change events
                ' that wire and unwire the per-client handlers.
                cm_Clients = New SapObjectList(Of IProtocolClient)()
                m_ShortId = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
            ' The optional first client is added after the lock is released, through the same
            ' TryAdd path that AddClient uses, so its events get wired the same way.
            If client IsNot Nothing Then
                cm_Clients.TryAdd(client, Nothing)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Assigning Nothing to the WithEvents field detaches all of its Handles handlers
            ' before the base class is disposed. A root the caller supplied stays the caller's.
            If m_OwnsSapRoot Then m_SapRoot?.Dispose()
            m_SapRoot = Nothing
            MyBase.Dispose(disposing)
        End Sub

#End Region ' Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets of sets the root SAP node of this instance.
        ''' </summary>
        ''' <value>The root SAP object.</value>
        Private WithEvents m_SapRoot As ISapRoot
        ''' <summary>
        ''' True only when the constructor created the root itself; a root handed in by the caller
        ''' is never disposed here.
        ''' </summary>
        Private m_OwnsSapRoot As Boolean


        ''' <summary>
        ''' Exposes the same root the interpreter dispatches to. After Dispose it returns Nothing.
        ''' </summary>
        Public Overridable ReadOnly Property SapDataRoot() As ISapRoot Implements ISapInterpreter.SapDataRoot
            Get
                Return m_SapRoot
            End Get
        End Property


        ''' <summary>
        ''' Gives the base interpreter the same root object, typed as IDataRoot.
        ''' </summary>
        Protected Overrides ReadOnly Property DataRoot() As IDataRoot
            Get
                Return m_SapRoot
            End Get
        End Property

        ''' <summary>
        ''' The attribute marks this list as a SAP sub-object list. GetSapSubObjectLists also
        ''' publishes it under the key "Clients".
        ''' </summary>
        <SapSubObjectList()> Public Overrides ReadOnly Property Clients() As SapObjectList(Of IProtocolClient)
            Get
                Return cm_Clients
            End Get
        End Property

        ''' <summary>
        ''' Key is a regular-expression pattern that is tested against the message's string form.
        ''' Value is the callback whose InterceptResult decides whether normal processing continues
        ''' and whether the entry is dropped after it fires.
        ''' </summary>
        Private WithEvents m_MessageIntercepts As List(Of KeyValuePair(Of String, Func(Of SapMessage, InterceptResult)))


#End Region 'Properties

#Region "Events"

        Public Event NeedMountedSapObject As EventHandler(Of NeedSapObjectForMountingEventArgs) Implements ISapInterpreter.NeedMountedSapObject
        ''' <summary>
        ''' Relays the root's request for a mounted SAP object to whoever hosts this interpreter,
        ''' passing the same event arguments on.
        ''' </summary>
        Private Sub OnNeedMountedSapObject(e As NeedSapObjectForMountingEventArgs)
            RaiseEvent NeedMountedSapObject(Me, e)
        End Sub


        Public Event NeedSendSapMessageHome As ISapInterpreter.NeedSendSapMessageHomeEventHandler Implements ISapInterpreter.NeedSendSapMessageHome
        ''' <summary>
        ''' Raised when the root asks for a message to go home and the local interpreter is not to
        ''' handle it; the host decides where it goes.
        ''' </summary>
        Private Sub OnNeedSendSapMessageHome(e As SapMessage)
            RaiseEvent NeedSendSapMessageHome(Me, e)
        End Sub

#End Region 'Events

#Region "Methods"

#Region "Base Interpreter"

        ''' <summary>
        ''' The base handler runs first. Then, for SAP clients only, an added client gets its
        ''' receive and connection-ending events wired, and a removed client gets them unwired.
        ''' </summary>
        Protected Overrides Sub m_Clients_CollectionChanged(sender As Object, e As SeltaVo.Collections.ISACollectionChangedEventArgs)
            MyBase.m_Clients_CollectionChanged(sender, e)

            If e.ChangedItem IsNot Nothing Then
                Dim client As ISapClient = TryCast(e.ChangedItem, ISapClient)
                If client IsNot Nothing Then
                    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                        ' Disconnected, Lost, Refused and TimedOut all share one handler. That
                        ' handler removes the client from the list, which brings it back here
                        ' through the ItemDeleted branch.
                        AddHandler client.MessageRx, AddressOf m_Client_MessageRx
                        AddHandler client.Connection_Disconnected, AddressOf m_ClientConnectionLost
                        AddHandler client.Connection_Lost, AddressOf m_ClientConnectionLost
                        AddHandler client.Connection_Refused, AddressOf m_ClientConnectionLost
                        AddHandler client.Connection_TimedOut, AddressOf m_ClientConnectionLost
                    ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                        RemoveHandler client.MessageRx, AddressOf m_Client_MessageRx
                        RemoveHandler client.Connection_Disconnected, AddressOf m_ClientConnectionLost
                        RemoveHandler client.Connection_Lost, AddressOf m_ClientConnectionLost
                        RemoveHandler client.Connection_Refused, AddressOf m_ClientConnectionLost
                        RemoveHandler client.Connection_TimedOut, AddressOf m_ClientConnectionLost

                        ' When a client leaves, every redirector among the root's managers drops
                        ' the subscriptions held for that client's settings. Without this step,
                        ' redirected traffic could still be routed for a client that is gone.
                        If client.Settings IsNot Nothing AndAlso m_SapRoot IsNot Nothing Then
                            For Each obj In m_SapRoot
                                Dim redirector As ISapRedirector = TryCast(obj, ISapRedirector)
                                If redirector IsNot Nothing Then
                                    redirector.ClearClientSubscriptions(client.Settings)
                                End If

                            Next
                        End If
                    End If

                    ' Redirector clients also relay messages from redirected sources. That extra
                    ' event follows the same add and remove life cycle as the others.
                    Dim redirectorClient As ISapRedirectorClient = TryCast(client, ISapRedirectorClient)
                    If redirectorClient IsNot Nothing Then
                        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                            AddHandler redirectorClient.RedirectMessageRx, AddressOf RedirectorClient_RedirectMessageRx
                        ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                            RemoveHandler redirectorClient.RedirectMessageRx, AddressOf RedirectorClient_RedirectMessageRx
                        End If

                    End If

                End If
            End If
        End Sub

        Protected Overridable Sub m_ClientConnectionLost(sender As Object, e As EventArgs)
            ' Only SAP clients are removed. The removal raises ItemDeleted, which detaches
            ' handlers and clears redirector subscriptions.
            Dim client As ISapClient = TryCast(sender, ISapClient)
            If client IsNot Nothing Then
                cm_Clients.TryRemove(sender, Nothing)
            End If
        End Sub

        Private Sub m_SapRoot_NeedMountedSapObject(sender As Object, e As NeedSapObjectForMountingEventArgs) Handles m_SapRoot.NeedMountedSapObject
            ' Forwards the root's request for a mounted object unchanged through this
            ' interpreter's own event.
            OnNeedMountedSapObject(e)
        End Sub

        Private Sub m_SapRoot_NeedSendSapMessageHome(sender As Object, e As NeedSendSapMessageHomeEventArgs) Handles m_SapRoot.NeedSendSapMessageHome
            ' UseLocalInterpreter loops the message straight back into ProcessMessage under the
            ' given sender. Otherwise the host is asked to send it home through
            ' NeedSendSapMessageHome.
            If e.UseLocalInterpreter Then
                ProcessMessage(e.Sender, e.MessageToSend)
            Else
                OnNeedSendSapMessageHome(e.MessageToSend)
            End If
        End Sub

        ''' <summary>
        ''' Processing runs in a fixed order: logout, login, the authentication gate, intercepts,
        ''' redirection or root fan-out, operation dispatch, and then sorting and sending the
        ''' replies. A message with no sender is ignored entirely, and replies go only to the
        ''' sender.
        ''' </summary>
        Protected Overridable Sub ProcessMessage(sender As ISapClient, e As MessageReceivedEventArgs(Of SapMessage))
            Dim results As IList(Of SapMessage) = Nothing

            If sender IsNot Nothing Then
                ' A snapshot of the login state. It is refreshed after a Logout or Login changes
                ' it, because the gate further down relies on it.
                Dim authenticated As Boolean = sender.Authenticated

                If String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Logout, StringComparison.OrdinalIgnoreCase) Then
                    ' Logout drops the client to no-access security. Because the operation is
                    ' Logout, the gate below sends no "none" reply, and with authenticated now
                    ' False nothing else runs, so a logout gets no answer.
                    sender.SetAuthentication(False, String.Empty, UserSecurity.GetNoAccessSecurity("NoAccess"))
                    authenticated = sender.Authenticated
                End If

                ' Login has two forms. With object path "." the credentials come from properties
                ' and the reply is Ack "." carrying logged=TRUE or logged=FALSE. With any other
                ' path the reply is a Login message whose path is "successful" or "failed".
                If String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Login, StringComparison.OrdinalIgnoreCase) Then
                    Dim userName As String = String.Empty
                    Dim ack As SapMessage
                    If ValidateLogin(e.TypedMessage, userName) Then
                        ' The security object is looked up by user name. A user without a stored
                        ' security object gets no-access security named after that user.
                        Dim us As SapUsers.Security.IUserSecurity = FindUserSecurity(userName)
                        sender.SetAuthentication(True, userName, us)
                        If e.TypedMessage.ObjectPath = "." Then
                            ack = New SapMessage(SapMessage.Operations.Ack, ".", Nothing, Nothing)
                            ack.PropertyList.Add("logged=TRUE")
                        Else
                            ack = New SapMessage(SapMessage.Operations.Login, "successful", Nothing, Nothing)
                        End If

                    Else
                        ' A failed login also resets any earlier authentication, so a logged-in
                        ' client that sends bad credentials loses access.
                        sender.SetAuthentication(False, String.Empty, UserSecurity.GetNoAccessSecurity("NoAccess"))

                        If e.TypedMessage.ObjectPath = "." Then
                            ack = New SapMessage(SapMessage.Operations.Ack, ".", Nothing, Nothing)
                            ack.PropertyList.Add("logged=FALSE")
                        Else
                            ack = New SapMessage(SapMessage.Operations.Login, "failed", Nothing, Nothing)
                        End If
                    End If

                    authenticated = sender.Authenticated

                    ' The reply carries every system item of the request. The list is copied first
                    ' with ToList before it is enumerated.
                    For Each si In e.TypedMessage.SystemItemList.ToList
                        ack.SystemItemList.Add(si)
                    Next
                    sender.Submit_Message(ack)

                End If

                ' Any other operation from an unauthenticated client is answered with Login "none"
                ' and processing stops. For example, a Get sent before login gets only that single
                ' reply.
                If authenticated = False Then

                    If Not String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Login, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Logout, StringComparison.OrdinalIgnoreCase) Then
                        sender.Submit_Message(New SapMessage(SapMessage.Operations.Login, "none", Nothing, Nothing))
                        Return
                    End If
                End If

                ' A successful Login also reaches this point. It passes the dispatch as an
                ' operation with no work and empty results, so it gets only the ack sent above.
                If authenticated = True Then

                    Dim answers As New List(Of SapMessage)

                    'Check if intercept message before sending on.
                    Dim InterceptCount As Integer
                    ' The count is read under the read lock so that the copy of the intercept list
                    ' is skipped when there are none.
                    If m_ThreadLocker.TryEnterReadLock(-1) Then
                        InterceptCount = m_MessageIntercepts.Count
                        m_ThreadLocker.ExitReadLock()
                    End If
                    Dim InterceptList As List(Of KeyValuePair(Of String, Func(Of SapMessage, InterceptResult))) = Nothing
                    Dim interceptOutcome As New InterceptResult(True, False)
                    Dim Intercepted As Boolean = False
                    ' Despite its name, this tests whether the message's operation equals the
                    ' given one, ignoring case.
                    Dim containsOperation As Func(Of String, Boolean) = Function(operation As String) e.Message.Operation.Equals(operation, StringComparison.OrdinalIgnoreCase)
                    ' Builds a single Error reply for the request's path, carrying the request's
                    ' operation and a Status item. The XML literal's Value keeps the quote
                    ' characters that sit inside the element.
                    Dim NotUnderstood As Func(Of SapMessage, List(Of SapMessage)) = Function(request As SapMessage)
                                                                                        Dim answer As New List(Of SapMessage)
                                                                                        answer.Add(New SapMessage(SapMessage.Operations.Error, request.ObjectPath, New List(Of String), New List(Of SapMessageSystemItem) From {New SapMessageSystemItem(SapMessageSystemItem.Types.Operation, request.Operation), New SapMessageSystemItem(SapMessageSystemItem.Types.Status, <value>"Unsupported Operation."</value>.Value)}))
                                                                                        Return answer
                                                                                    End Function

                    If e IsNot Nothing Then

                        'Handle Intercept Messages
                        If InterceptCount > 0 Then
                            'Intercept message at this level and stop processing.
                            If m_ThreadLocker.TryEnterReadLock(-1) Then
                                ' The callbacks run over a copy taken under the read lock. That
                                ' lets an entry be removed from the real list while the loop
                                ' continues, and callbacks run without the lock held.
                                InterceptList = m_MessageIntercepts.ToList
                                m_ThreadLocker.ExitReadLock()
                            End If

                            If InterceptList IsNot Nothing Then
                                For Each interceptDefinition As KeyValuePair(Of String, Func(Of SapMessage, InterceptResult)) In InterceptList

                                    ' Regex.Match succeeds anywhere in the message's text unless
                                    ' the pattern is anchored, and IgnoreCase makes the match
                                    ' case-insensitive.
                                    Dim match As Boolean = System.Text.RegularExpressions.Regex.Match(e.TypedMessage.ToString, interceptDefinition.Key, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Success

                                    If match Then
                                        Dim foundDefinition As KeyValuePair(Of String, Func(Of SapMessage, InterceptResult)) = interceptDefinition
                                        ' Every matching intercept runs, but interceptOutcome
                                        ' keeps only the last match's result. For example, two
                                        ' matches returning Continue False and then True leave
                                        ' processing to continue.
                                        interceptOutcome = interceptDefinition.Value.Invoke(e.TypedMessage)
                                        Intercepted = True
                                        ' An intercept whose result asks for removal fires once.
                                        ' Its entry is taken out of the live list under the write
                                        ' lock.
                                        If interceptOutcome.Remove Then
                                            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                                                m_MessageIntercepts.Remove(foundDefinition)
                                                m_ThreadLocker.ExitWriteLock()
                                            End If
                                            sm_Logger.Trace("Removed Intercept: " & foundDefinition.Key)
                                        End If
                                    End If
                                Next
                            End If

                        End If


                        ' IsRedirectObjectPath fills this list with the redirectors responsible
                        ' for a mounted path.
                        Dim redirector As List(Of ISapRedirector) = Nothing
                        Dim redirected As Boolean = False
                        'Check if a mounted message.
                        If SapDataRoot.IsRedirectObjectPath(e.Message, redirector) AndAlso redirector IsNot Nothing AndAlso redirector.Count > 0 Then

                            For Each redirectorObject As ISapRedirector In redirector
                                ' Each redirector gets the message. redirected ends up holding the
                                ' result from the last redirector in the list.
                                redirected = redirectorObject.RedirectMessage(e.TypedMessage, sender)
                            Next
                        ElseIf String.Equals(e.Message.ObjectPath, CStr(SapMessage.GetObjectSeparator())) OrElse String.Equals(e.Message.ObjectPath, "_") Then

                            ' Only requests aimed at the root, meaning the object separator or
                            ' "_", are considered for fan-out, and only when they carry a MaxDepth
                            ' item.
                            Dim SI As ILwcpMessageSystemItem = DirectCast(e.Message, SapMessage).GetSystemItemByName(SapMessageSystemItem.Types.MaxDepth)

                            If SI IsNot Nothing Then

                                Dim maxDepth As Integer
                                ' "*" means unlimited. A value that does not parse leaves maxDepth
                                ' at 0, which does not fan out.
                                If SI.Value = "*" Then
                                    maxDepth = Integer.MaxValue
                                Else
                                    Integer.TryParse(SI.Value, maxDepth)
                                End If

                                'If there was a Max depth passed or not, and maxdepth is not default depth of 1 then this request is redirected to ALL redirectors.
                                If maxDepth < 0 OrElse maxDepth > 1 Then

                                    ' Fan-out happens only for a negative depth or a depth above
                                    ' 1. Depth 0 or 1 leaves the root request to the normal
                                    ' dispatch. Each redirector among the root's managers gets one
                                    ' copy of the request per root object name.
                                    For Each redpath As IManager In m_SapRoot
                                        Dim redirect As ISapRedirector = TryCast(redpath, ISapRedirector)
                                        If redirect IsNot Nothing Then

                                            ' The root object itself uses up one level. For
                                            ' example, MaxDepth 3 becomes 2 for each root object,
                                            ' "*" becomes Integer.MaxValue - 1, and a negative
                                            ' depth is passed on unchanged.
                                            Dim rootMaxDepth As Integer
                                            If maxDepth > 0 Then
                                                'everything but the rootelement will count
                                                rootMaxDepth = maxDepth - 1
                                            Else
                                                rootMaxDepth = maxDepth
                                            End If

                                            For Each rootObjectName In redirect.RootObjectNames
                                                ' The new request points at the root object name
                                                ' followed by the separator. It shares the original
                                                ' property list and copies every system item except
                                                ' MaxDepth, which is replaced below.
                                                Dim newmessage As New SapMessage(e.TypedMessage.Operation, rootObjectName & SapMessage.GetObjectSeparator(), e.TypedMessage.PropertyList, Nothing)

                                                'Do not add existing maxdepth!
                                                For Each existingSI In e.TypedMessage.SystemItemList
                                                    If Not existingSI.Type = SapMessageSystemItem.Types.MaxDepth Then
                                                        newmessage.SystemItemList.Add(existingSI)
                                                    End If
                                                Next

                                                'Add the modified message with the new depth to each root object.
                                                newmessage.SystemItemList.Add(New SapMessageSystemItem(SapMessageSystemItem.Types.MaxDepth, rootMaxDepth.ToString))
                                                ' For the "_" path, root objects whose path starts
                                                ' with "UpdateModerators" are skipped when the
                                                ' request carries a non-empty LastUpdate. The
                                                ' separator path redirects every root object.
                                                If String.Equals(e.Message.ObjectPath, "_") Then
                                                    If newmessage.ObjectPath.StartsWith("UpdateModerators") AndAlso Not newmessage.SystemItem_LastUpdate = "" Then

                                                    Else
                                                        redirect.RedirectMessage(newmessage, sender)
                                                    End If

                                                Else
                                                    redirect.RedirectMessage(newmessage, sender)
                                                End If

                                            Next

                                        End If
                                    Next
                                End If

                            End If

                        End If

                        ' Fan-out does not set redirected, so a root request also goes through the
                        ' normal dispatch after its copies are sent.
                        If redirected = False Then

                            ' Runs when no intercept matched, or when the last matching intercept
                            ' asked for processing to continue.
                            If Intercepted = False OrElse interceptOutcome.Continue = True Then

                                ' Marks a Get, so that a Get with nothing to return is answered
                                ' with an error instead of silence.
                                Dim retObject As Boolean = False

                                If containsOperation(SapMessage.Operations.Exit) OrElse containsOperation(SapMessage.Operations.Quit) Then
                                    ' Exit and Quit close the sender's connection and leave
                                    ' results as Nothing, which becomes an empty reply list.
                                    sender.DisconnectBlocking()


                                ElseIf containsOperation(SapMessage.Operations.Set) Then
                                    ' Each branch hands the sender and the typed message to the
                                    ' matching data-root method and keeps whatever replies it
                                    ' returns.
                                    results = SapDataRoot.SetObjectValue(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.[Get]) Then
                                    retObject = True
                                    results = SapDataRoot.GetObjectValue(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Sub) Then
                                    results = SapDataRoot.SubscribeToObject(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Unsub) Then
                                    results = SapDataRoot.UnSubscribeFromObject(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Rfs) Then
                                    results = SapDataRoot.RequestPropertyFormats(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Init) OrElse containsOperation(SapMessage.Operations.Create) Then
                                    ' Init and Create share one handler, as do Nuke and Del, and
                                    ' Sync and SyncLed. Notification-type operations from a client
                                    ' produce no replies.
                                    results = SapDataRoot.InitObject(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Nuke) OrElse containsOperation(SapMessage.Operations.Del) Then
                                    results = SapDataRoot.NukeObject(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.Sync) OrElse containsOperation(SapMessage.Operations.SyncLed) Then
                                    results = SapDataRoot.SyncObjectValue(sender, e.TypedMessage)

                                ElseIf containsOperation(SapMessage.Operations.[Error]) OrElse containsOperation(SapMessage.Operations.Indi) OrElse _
                                       containsOperation(SapMessage.Operations.Ack) OrElse containsOperation(SapMessage.Operations.Led) OrElse _
                                       containsOperation(SapMessage.Operations.[New]) OrElse containsOperation(SapMessage.Operations.SyncAck) OrElse _
                                       containsOperation(SapMessage.Operations.SyncNew) Then
                                    'Do no work on anything coming from this client.
                                    results = New List(Of SapMessage)

                                ElseIf containsOperation(SapMessage.Operations.Login) OrElse containsOperation(SapMessage.Operations.Logout) Then
                                    'This should never be needed.
                                    results = New List(Of SapMessage)

                                Else
                                    ' Any operation not listed above gets the single "Unsupported
                                    ' Operation." error.
                                    results = NotUnderstood(e.TypedMessage)
                                End If

                                ' Exit, Quit and handlers that return Nothing all end up as an
                                ' empty list here; an empty Get is answered with an error.
                                If results Is Nothing Then
                                    results = New List(Of SapMessage)
                                End If

                                If retObject AndAlso results.Count = 0 Then
                                    results.Add(New SapMessage(SapMessage.Operations.[Error], e.TypedMessage.ObjectPath, New List(Of String), New List(Of SapMessageSystemItem) From {New SapMessageSystemItem(SapMessageSystemItem.Types.Operation, e.TypedMessage.Operation), New SapMessageSystemItem(SapMessageSystemItem.Types.[Status], <value>"Nothing to return"</value>.Value)}))
                                End If

                                ' Dispatch replies are only collected here; they are sorted and
                                ' sent below.
                                answers.AddRange(results)

                            End If
                        End If

                    End If

                    ' answers stays empty when the message was redirected, when an intercept
                    ' stopped it, or when the handler returned nothing.
                    If answers IsNot Nothing AndAlso answers.Count > 0 Then
                        If String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Get, StringComparison.OrdinalIgnoreCase) OrElse _
                           String.Equals(e.TypedMessage.Operation, SapMessage.Operations.Rfs, StringComparison.OrdinalIgnoreCase) Then
                            ' Multi-reply Get and Rfs answers are sorted by sortable object path
                            ' unless the request is marked Unsorted. The Done flag is taken off
                            ' the last reply before sorting and put on whichever reply sorts last,
                            ' so Done still closes the sequence. For example, with three replies
                            ' where the third carries Done, the flag moves to the reply that sorts
                            ' third.
                            If answers.Count > 1 AndAlso Not e.TypedMessage.SystemItem_Unsorted Then
                                Dim doneRequested As Boolean = False
                                If answers.Last.SystemItem_Done Then
                                    answers.Last.SystemItem_Done = False
                                    doneRequested = True
                                End If
                                answers = answers.OrderBy(Function(item) item.GetSortableObjectPath).ToList
                                If doneRequested = True Then
                                    answers.Last.SystemItem_Done = True
                                End If
                            End If
                        End If

                        For Each answer In answers
                            ' Replies go back only to the sender, one Submit_Message call each, in
                            ' the final order.
                            sender.Submit_Message(answer)
                        Next

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Only SAP clients sending SapMessage events are processed. The client's locked system
        ''' items are merged into the message only where the message lacks them, so values the
        ''' client sent itself are kept.
        ''' </summary>
        Protected Overridable Sub m_Client_MessageRx(sender As Object, e As IMessageReceivedEventArgs)
            Dim client As ISapClient = TryCast(sender, ISapClient)
            Dim sme As MessageReceivedEventArgs(Of SapMessage) = TryCast(e, MessageReceivedEventArgs(Of SapMessage))
            If client IsNot Nothing AndAlso sme IsNot Nothing Then
                If client.LockedSystemItems.SystemItemList.Count > 0 Then sme.TypedMessage.MergeAbsentSystemItems(client.LockedSystemItems.SystemItemList)
                ProcessMessage(client, sme)
            End If
        End Sub


        ''' <summary>
        ''' Relays a message from a redirector client. Specific goes to clients whose settings Guid
        ''' matches ClientId. AllSubscribed goes to every client other than the sender that has a
        ''' matching subscription. AllExcept does the same but also skips the ClientId client.
        ''' </summary>
        Protected Overridable Sub RedirectorClient_RedirectMessageRx(sender As Object, e As SeltaVo.Pathfinder.Sap2.SapRedirectMessageRxEventArgs)

            Select Case e.DirectTo
                Case SapRedirectMessageRxEventArgs.RedirectTo.Specific

                    ' Every client in the list is checked, so each client whose Guid matches gets
                    ' the message.
                    For Each rClient As ISapClient In cm_Clients
                        If rClient.Settings.Guid = e.ClientId.Guid Then


                            rClient.Submit_Message(e.Message)
                        End If
                    Next
                Case SapRedirectMessageRxEventArgs.RedirectTo.AllSubscribed

                    For Each rClient As ISapClient In cm_Clients
                        If Not rClient Is sender Then
                            ' Each matching subscription causes its own submit, so a client with
                            ' two matching subscriptions receives the message twice.
                            For Each subscription As SapMessage In rClient.Settings.Subscriptions

                                If CompareSubscriptionToMessage(subscription, e.Message, False, e.IsPathMounted, rClient, e.ClusterItem) Then
                                    ' A subscription that wants cluster changes gets a shallow
                                    ' copy flagged as a cluster change. When cluster data is
                                    ' present, the copy is stamped with the cluster item's last
                                    ' update time.
                                    If subscription.SystemItem_ClusterChanges AndAlso Not e.Message.SystemItem_ClusterChanges Then
                                        Dim modMessage As SapMessage = e.Message.ShallowCopy
                                        modMessage.SystemItem_ClusterChanges = True
                                        If e.ClusterItem IsNot Nothing Then
                                            If e.ClusterItem.ClusterData IsNot Nothing Then
                                                modMessage.SystemItem_LastUpdate = e.ClusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                            End If

                                        End If
                                        rClient.Submit_Message(modMessage)
                                    Else
                                        rClient.Submit_Message(e.Message)
                                    End If
                                End If

                            Next
                        End If
                    Next



                ' Same matching as AllSubscribed, with the client named by ClientId also left out.
                Case SapRedirectMessageRxEventArgs.RedirectTo.AllExcept
                    For Each rClient As ISapClient In cm_Clients

                        If Not rClient Is sender Then
                            If Not rClient.Settings.Guid = e.ClientId.Guid Then


                                For Each subscription As SapMessage In rClient.Settings.Subscriptions

                                    If CompareSubscriptionToMessage(subscription, e.Message, False, e.IsPathMounted, rClient, e.ClusterItem) Then


                                        If subscription.SystemItem_ClusterChanges AndAlso Not e.Message.SystemItem_ClusterChanges Then
                                            Dim modMessage As SapMessage = e.Message.ShallowCopy
                                            modMessage.SystemItem_ClusterChanges = True
                                            If e.ClusterItem IsNot Nothing Then
                                                If e.ClusterItem.ClusterData IsNot Nothing Then
                                                    modMessage.SystemItem_LastUpdate = e.ClusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                                End If

                                            End If
                                            rClient.Submit_Message(modMessage)
                                        Else
                                            rClient.Submit_Message(e.Message)
                                        End If
                                    End If

                                Next
                            End If
                        End If
                    Next

            End Select
        End Sub

        ''' <summary>
        ''' Decides whether one subscription wants one message. The checks run in order: user
        ''' security, show-cluster and mount gating, path by depth, a property-name filter, an
        ''' operation filter, and finally the cluster-change rules. Any failing step leaves the
        ''' result False.
        ''' </summary>
        Public Shared Function CompareSubscriptionToMessage(subscription As SapMessage, message As SapMessage, fromPropertyChange As Boolean, messageIsMountedPath As Boolean, client As ISapClient, Optional clusterObject As IClusterItem = Nothing) As Boolean

            If client IsNot Nothing Then
                If client.Settings.UserSecurity IsNot Nothing Then
                    If Not client.Settings.UserSecurity.IsAdmin Then
                        ' A non-admin client whose security level for the message path is below 2
                        ' matches nothing. A client with no UserSecurity skips this check.
                        If client.Settings.UserSecurity.GetSecurity(message.ObjectPath) < 2 Then
                            Return False
                        End If
                    End If
                End If
            End If


            Dim pathMatch As Boolean = False
            Dim targetProperties As Dictionary(Of String, SapMessageProperty) = Nothing

            ' A message marked ShowCluster only reaches subscriptions that also ask for it, and a
            ' mounted-path message only reaches subscriptions with IncludeMounts.
            If message.SystemItem_ShowCluster AndAlso Not subscription.SystemItem_ShowCluster Then
                pathMatch = False
            ElseIf messageIsMountedPath AndAlso Not subscription.SystemItem_IncludeMounts Then
                pathMatch = False
            Else
                ' Without a MaxDepth item the depth is 0, meaning an exact path only. "*" or any
                ' negative value means unlimited, and a positive value bounds how many levels
                ' below the subscription path can match.
                Dim maxdepth As Integer = 0
                Dim SI As ILwcpMessageSystemItem = subscription.GetSystemItemByName(SapMessageSystemItem.Types.MaxDepth)
                If SI IsNot Nothing Then
                    If SI.Value = "*" Then
                        maxdepth = Integer.MaxValue
                    Else
                        Integer.TryParse(SI.Value, maxdepth)
                    End If
                    If maxdepth < 0 Then maxdepth = Integer.MaxValue
                End If

                If maxdepth = Integer.MaxValue Then
                    ' Unlimited depth is a plain case-insensitive StartsWith on the raw path text,
                    ' so any message path beginning with the subscription's text matches. A
                    ' subscription at the bare separator matches every path.
                    If message.ObjectPath.StartsWith(subscription.ObjectPath, StringComparison.OrdinalIgnoreCase) OrElse subscription.ObjectPath = SapMessage.GetObjectSeparator() Then
                        pathMatch = True
                    End If

                ElseIf maxdepth > 0 AndAlso maxdepth < Integer.MaxValue Then
                    ' Bounded depth needs the same prefix test, and then a segment-by-segment
                    ' comparison that also enforces the depth limit.
                    If message.ObjectPath.StartsWith(subscription.ObjectPath, StringComparison.OrdinalIgnoreCase) OrElse subscription.ObjectPath = SapMessage.GetObjectSeparator() Then
                        Dim messageTargetPath As IList(Of String) = message.GetEnumeratedObjectPath(False)
                        pathMatch = CompareSubscriptionToObjectPath(subscription, messageTargetPath, False)
                    End If
                Else
                    ' Depth 0, including an unparsable value, needs the paths to be equal,
                    ' ignoring case.
                    If String.Equals(message.ObjectPath, subscription.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                        pathMatch = True

                    End If
                End If

                ' A subscription that lists properties matches only when the message has at least
                ' one property with the same name, ignoring case. An empty property list accepts
                ' any message. targetProperties is only filled here.
                If pathMatch AndAlso subscription.PropertyList.Count > 0 Then
                    Dim isMember As Boolean = False
                    Dim sourceProperties As Dictionary(Of String, SapMessageProperty) = subscription.GetPropertyList
                    targetProperties = message.GetPropertyList
                    For Each sourceKeyValue In sourceProperties
                        For Each targetKeyValue In targetProperties
                            If String.Equals(sourceKeyValue.Value.Name, targetKeyValue.Value.Name, StringComparison.OrdinalIgnoreCase) Then
                                isMember = True
                                Exit For
                            End If
                        Next
                        If isMember Then Exit For
                    Next
                    If Not isMember Then
                        pathMatch = False
                    End If
                End If
            End If

            'Eval operation to subscription.
            If pathMatch Then
                ' An empty Operation item on the subscription accepts every operation; otherwise
                ' the operations must be equal, ignoring case.
                If Not String.Equals(subscription.SystemItem_Operation, String.Empty) AndAlso Not String.Equals(subscription.SystemItem_Operation, message.Operation, StringComparison.OrdinalIgnoreCase) Then
                    pathMatch = False
                End If
            End If

            'If subscription specifies no cluster factoring, then everything matches of the node.

            'If subscription Is sent via cluster type of messages then restrict Sub by cluster objects.
            If pathMatch Then
                ' A cluster-change subscription receiving a plain message needs a cluster object,
                ' and is silenced unless one of the cases below clears it. Outside a property
                ' change, any sync type except NoSynchronize passes. For a property change,
                ' Synchronize passes when some property is not ClusterNoSync, and ExistenceOnly
                ' passes when some property sets LastUpdate. Any other sync type stays silenced.
                If subscription.SystemItem_ClusterChanges Then
                    If Not message.SystemItem_ClusterChanges Then
                        If clusterObject IsNot Nothing Then
                            Dim squelchNewItem As Boolean = True
                            If Not fromPropertyChange Then
                                If clusterObject.ClusterData.SynchronizeType <> SynchronizationTypes.NoSynchronize Then
                                    squelchNewItem = False
                                End If

                            ElseIf clusterObject.ClusterData.SynchronizeType = SynchronizationTypes.Synchronize Then

                                ' targetProperties is Nothing when the subscription listed no
                                ' properties. That case counts like an empty property set, so the
                                ' change passes.
                                If targetProperties IsNot Nothing AndAlso targetProperties.Count > 0 Then
                                    For Each newTmpProp In targetProperties.Values

                                        Dim propertyMeta As SapPropertyMetaData = SapObject.GetPropertyMetaData(clusterObject.GetType, newTmpProp.Name)
                                        If Not propertyMeta.ClusterNoSync Then
                                            squelchNewItem = False
                                            Exit For
                                        End If
                                    Next

                                Else

                                    squelchNewItem = False
                                End If

                            ElseIf clusterObject.ClusterData.SynchronizeType = SynchronizationTypes.ExistenceOnly Then

                                If targetProperties IsNot Nothing AndAlso targetProperties.Count > 0 Then
                                    For Each newTmpProp In targetProperties.Values


                                        Dim propertyMeta As SapPropertyMetaData = SapObject.GetPropertyMetaData(clusterObject.GetType, newTmpProp.Name)
                                        If propertyMeta.ClusterSetsLastUpdate Then
                                            squelchNewItem = False
                                            Exit For
                                        End If
                                    Next

                                Else
                                    squelchNewItem = False
                                End If

                            End If

                            If squelchNewItem Then
                                pathMatch = False
                            End If
                        Else
                            pathMatch = False
                        End If
                    End If


                Else
                    ' A subscription without cluster changes never receives a message that is
                    ' already flagged as a cluster change.
                    If Not subscription.SystemItem_ClusterChanges Then
                        If message.SystemItem_ClusterChanges Then
                            pathMatch = False
                        End If
                    End If
                End If

            End If

            Return pathMatch

        End Function

        ''' <summary>
        ''' Compares enumerated path segments using the subscription's MaxDepth, which is read again
        ''' here. Paths of equal length must agree on every segment. Paths of different length need
        ''' a positive depth and directSubscriptionOnly False, and then the shared leading segments
        ''' must agree.
        ''' </summary>
        Private Shared Function CompareSubscriptionToObjectPath(subscription As SapMessage, objectPath As IList(Of String), directSubscriptionOnly As Boolean) As Boolean
            Dim isMember As Boolean = False
            Dim subscriptionPath As IList(Of String) = subscription.GetEnumeratedObjectPath(False)
            Dim maxdepth As Integer = 0
            Dim mdsi As ILwcpMessageSystemItem = subscription.GetSystemItemByName(SapMessageSystemItem.Types.MaxDepth)
            If mdsi IsNot Nothing Then
                If mdsi.Value = "*" Then
                    maxdepth = Integer.MaxValue

                Else
                    Integer.TryParse(mdsi.Value, maxdepth)
                End If
                If maxdepth < 0 Then maxdepth = Integer.MaxValue
            End If
            isMember = True
            Dim loopCount As Integer
            If subscriptionPath.Count = objectPath.Count Then

                For loopCount = 0 To objectPath.Count - 1
                    ' Stops at the first segment that differs, because isMember cannot become True
                    ' again.
                    isMember = isMember AndAlso SapMessage.EquateObjectPaths(objectPath(loopCount), subscriptionPath(loopCount))
                    If Not isMember Then Exit For
                Next

            Else
                'if the maxdepth is greater than the array size, then its a match.
                'and
                'Is the object path greater than the sub path plus 1?
                If maxdepth > 0 AndAlso Not directSubscriptionOnly Then

                    ' The logged path shows each segment's type name, not its value.
                    If sm_Logger.IsEnabled(LogLevel.Debug) Then sm_Logger.Log(LogLevel.Debug, "Comparing subscription {0} to path {1}.", subscription, objectPath.Aggregate(String.Empty, Function(current, part) current & "." & part.GetType.Name))

                    loopCount = 0
                    ' Compares only the leading segments both paths have. If the message path is
                    ' shorter and all of its segments agree, the loop ends at its length and the
                    ' result stays True.
                    While isMember AndAlso loopCount < subscriptionPath.Count AndAlso loopCount < objectPath.Count
                        isMember = isMember AndAlso SapMessage.EquateObjectPaths(objectPath(loopCount), subscriptionPath(loopCount))
                        loopCount += 1
                    End While

                    ' A deeper message path must stay within the depth. For example, a 2-segment
                    ' subscription with MaxDepth 1 accepts a 3-segment path but rejects a
                    ' 4-segment path.
                    If (isMember AndAlso Not loopCount = objectPath.Count) Then
                        isMember = isMember AndAlso objectPath.Count <= subscriptionPath.Count + maxdepth
                    End If

                ElseIf maxdepth > 0 AndAlso directSubscriptionOnly Then

                    If sm_Logger.IsEnabled(LogLevel.Debug) Then sm_Logger.Log(LogLevel.Debug, "Subscription comparison failed because {0} is {1}.", "DirectSubscriptionOnly", directSubscriptionOnly)
                    isMember = False

                Else
                    'if not PathMatch with the same size, then it is False;
                    isMember = False
                End If
            End If

            If sm_Logger.IsEnabled(LogLevel.Debug) Then sm_Logger.Log(LogLevel.Debug, "Comparing subscription {0} to path {1} with result {2}", subscription, objectPath.Aggregate(String.Empty, Function(current, part) current & "." & part.GetType.Name), isMember)

            Return isMember
        End Function

        ''' <summary>
        ''' Nothing to check for this interpreter.
        ''' </summary>
        Protected Overrides Sub Check_IsLevelTwoSyncComplete()
        End Sub

        ''' <summary>
        ''' With object path "." the credentials come from the user or username property and the
        ''' password property; if a name repeats, the last one wins. Otherwise the object path is
        ''' the user name and the property list joined by spaces is the password. validatedUserName
        ''' is set only when SapUserList accepts the pair.
        ''' </summary>
        Private Function ValidateLogin(message As SapMessage, ByRef validatedUserName As String) As Boolean
            Dim userName As String = String.Empty
            Dim password As String = String.Empty
            If message.ObjectPath = "." Then
                For Each Prop In message.GetPropertyList.Values
                    If String.Equals(Prop.Name, "user", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Prop.Name, "username", StringComparison.OrdinalIgnoreCase) Then
                        userName = Prop.Value
                    ElseIf String.Equals(Prop.Name, "password", StringComparison.OrdinalIgnoreCase) Then
                        password = Prop.Value
                    End If
                Next
            Else
                userName = message.ObjectPath
                password = String.Join(" ", message.PropertyList)
            End If
            Dim result As Boolean = SapUserList.ValidateUserAgainstFile(userName, password)

            If result Then
                validatedUserName = userName
            End If

            Return result
        End Function

        ''' <summary>
        ''' 
        ''' </summary>
        ''' <remarks>Used for resync purposes.</remarks>
        Public Overrides Sub Sync(client As IProtocolClient)
            ' Clears the level-two sync flag under the write lock, whichever client asked.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_LevelTwo_SyncComplete = False
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub RemoveClient(client As ISapClient) Implements ISapInterpreter.RemoveClient
            ' The removal raises the list change that unwires the client's handlers and clears its
            ' redirector subscriptions.
            cm_Clients.TryRemove(client, Nothing)
        End Sub

        Public Sub AddClient(client As ISapClient) Implements ISapInterpreter.AddClient
            ' The add raises the list change that wires the client's receive and connection-ending
            ' handlers.
            cm_Clients.TryAdd(client, Nothing)
        End Sub

        Public Sub AddClient(protocolClient As IStringProtocolClient) Implements ISapInterpreter.AddClient
            ' A protocol client that is not an ISapClient is ignored without any error.
            Dim client As ISapClient = TryCast(protocolClient, ISapClient)
            If client IsNot Nothing Then
                AddClient(client)
            End If
        End Sub

        Public Sub AddClient(protocolClient As IProtocolClient) Implements ISapInterpreter.AddClient
            ' Same as the string-protocol overload: only ISapClient instances are added.
            Dim client As ISapClient = TryCast(protocolClient, ISapClient)
            If client IsNot Nothing Then
                AddClient(client)
            End If
        End Sub

        ''' <summary>
        ''' Entries are appended, so intercepts run in the order they were added, and the same
        ''' pattern may appear more than once. The pattern is a regular expression, not a literal
        ''' message.
        ''' </summary>
        Public Sub AddIntercept(message As String, [function] As Func(Of SapMessage, InterceptResult)) Implements ISapInterpreter.AddIntercept
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_MessageIntercepts.Add(New KeyValuePair(Of String, Func(Of SapMessage, InterceptResult))(message, [function]))
                m_ThreadLocker.ExitWriteLock()
            End If
            sm_Logger.Trace("Adding Intercept: " & message)
        End Sub

        Public Sub ProcessMessage(client As ISapClient, message As SapMessage) Implements ISapInterpreter.ProcessMessage
            ' Goes through m_Client_MessageRx, so a message injected here gets the same
            ' locked-system-item merge and processing as one received from the network.
            Dim sme As New MessageReceivedEventArgs(Of SapMessage)(message)
            m_Client_MessageRx(client, sme)
        End Sub

        Public Overrides Function GetSapSubObjectLists() As Dictionary(Of String, IEnumerable)
            ' The base dictionary gets the client list under "Clients". Dictionary.Add throws if
            ' the base already supplied that key.
            Dim ret As Dictionary(Of String, IEnumerable) = MyBase.GetSapSubObjectLists
            ret.Add("Clients", Clients)
            Return ret
        End Function

        ''' <summary>
        ''' When a path appears in the root, its value is fetched once with a Get, marked
        ''' ShowCluster if the path is cluster-hidden. Service-redirect clients always receive a New
        ''' notice followed by the value. Other clients receive the same pair for each matching
        ''' subscription and each returned message.
        ''' </summary>
        Private Sub m_SapRoot_ObjectPathAdded(sender As Object, e As ObjectPathAddedOrRemovedEventArgs) Handles m_SapRoot.ObjectPathAdded

            Dim getMsg As New SapMessage(SapMessage.Operations.[Get], e.ObjectPath, Nothing, Nothing)
            If e.IsClusterHide Then
                getMsg.SystemItem_ShowCluster = True
            End If

            Dim newPathValue As IList(Of SapMessage) = Nothing

            For Each client As ISapClient In Clients
                Dim quietCluster As Boolean = False

                Dim sc As SapInternalClient = TryCast(client, SapInternalClient)
                If sc IsNot Nothing AndAlso sc.IsServiceRedirectClient Then
                    quietCluster = True
                End If

                ' The value is computed with the first client in the list and reused for all the
                ' others.
                If newPathValue Is Nothing Then
                    newPathValue = SapDataRoot.GetObjectValue(client, getMsg)
                End If
                Dim clusterItem As IClusterItem = TryCast(e.Item, IClusterItem)
                If quietCluster AndAlso sc IsNot Nothing Then
                    ' Every returned message goes out twice: first as a New notice, then as the
                    ' value message. Both carry the cluster item and mount state. ClusterQuiet is
                    ' copied from the originating message.
                    For Each newMessage As SapMessage In newPathValue
                        Dim changeMessage As SapMessage = newMessage.ShallowCopy

                        If e.OriginatingData IsNot Nothing Then
                            Dim originatingMessage As SapMessage = TryCast(e.OriginatingData, SapMessage)
                            If originatingMessage IsNot Nothing AndAlso originatingMessage.SystemItem_ClusterQuiet Then
                                changeMessage.SystemItem_ClusterQuiet = True
                            End If
                        End If

                        Dim newNotice As SapMessage = changeMessage.ShallowCopy
                        newNotice.Operation = SapMessage.Operations.[New]
                        sc.Submit_Message(newNotice, Nothing, clusterItem, e.IsMountedObject)
                        sc.Submit_Message(changeMessage, Nothing, clusterItem, e.IsMountedObject)

                    Next

                Else

                    Dim bolClusterItemAdded As Boolean = False
                    For Each p As SapMessage In client.Settings.Subscriptions

                        For Each newMessage As SapMessage In newPathValue

                            If CompareSubscriptionToMessage(p, newMessage, False, e.IsMountedObject, client, clusterItem) Then


                                Dim changeMessage As SapMessage = newMessage.ShallowCopy
                                ' Cluster-change subscribers get a copy flagged as a cluster
                                ' change and stamped with the cluster item's last update time.
                                If p.SystemItem_ClusterChanges Then
                                    changeMessage.SystemItem_ClusterChanges = True
                                    If clusterItem IsNot Nothing Then
                                        changeMessage.SystemItem_LastUpdate = clusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                    End If
                                End If

                                ' A quiet originating message sends nothing to a cluster-change
                                ' subscription. A plain subscription still receives the pair.
                                bolClusterItemAdded = False

                                If e.OriginatingData IsNot Nothing Then
                                    Dim originatingMessage As SapMessage = TryCast(e.OriginatingData, SapMessage)
                                    If originatingMessage IsNot Nothing Then
                                        If originatingMessage.SystemItem_ClusterQuiet Then
                                            If p.SystemItem_ClusterChanges Then
                                                changeMessage.SystemItem_ClusterQuiet = True
                                                bolClusterItemAdded = True
                                            End If
                                        End If
                                    End If
                                End If
                                If Not bolClusterItemAdded Then
                                    Dim newNotice As SapMessage = changeMessage.ShallowCopy
                                    newNotice.Operation = SapMessage.Operations.[New]
                                    client.Submit_Message(newNotice)
                                    client.Submit_Message(changeMessage)
                                End If
                            End If
                        Next
                    Next
                End If
            Next

        End Sub

        ''' <summary>
        ''' When a path disappears, a Led message for it is built once and carries the ShowCluster,
        ''' ClusterQuiet and ClusterNoSync flags. Service-redirect clients get it directly. Other
        ''' clients get it once for each subscription that matches.
        ''' </summary>
        Private Sub m_SapRoot_ObjectPathRemoved(sender As Object, e As ObjectPathAddedOrRemovedEventArgs) Handles m_SapRoot.ObjectPathRemoved
            Dim clusterItem As IClusterItem = TryCast(e.Item, IClusterItem)

            'Need a LED coming from the cluster.
            Dim ledmsg As New SapMessage(SapMessage.Operations.Led, e.ObjectPath, Nothing, Nothing)

            If e.IsClusterHide Then
                ledmsg.SystemItem_ShowCluster = True
            End If

            If e.OriginatingData IsNot Nothing Then
                Dim originatingMessage As SapMessage = TryCast(e.OriginatingData, SapMessage)
                If originatingMessage IsNot Nothing AndAlso originatingMessage.SystemItem_ClusterQuiet Then
                    ledmsg.SystemItem_ClusterQuiet = True
                End If
            End If

            ' A removed item that is not synchronized is marked ClusterNoSync, so receivers can
            ' tell it apart.
            If clusterItem IsNot Nothing AndAlso clusterItem.ClusterData.SynchronizeType = SynchronizationTypes.NoSynchronize Then
                ledmsg.SystemItem_ClusterNoSync = True
            End If

            For Each client As ISapClient In Clients
                Dim quietCluster As Boolean = False
                Dim sc As SapInternalClient = TryCast(client, SapInternalClient)
                If sc IsNot Nothing AndAlso sc.IsServiceRedirectClient Then
                    quietCluster = True
                End If

                'If the client is a servicing process then issue message directly to it through sub event.

                If quietCluster AndAlso sc IsNot Nothing Then
                    sc.Submit_Message(ledmsg, Nothing, clusterItem, e.IsMountedObject)
                Else
                    For Each pSub As SapMessage In client.Settings.Subscriptions


                        If CompareSubscriptionToMessage(pSub, ledmsg, False, e.IsMountedObject, client, clusterItem) Then
                            If pSub.SystemItem_ClusterChanges Then
                                Dim changeMessage As SapMessage = ledmsg.ShallowCopy
                                changeMessage.SystemItem_ClusterChanges = True
                                If clusterItem IsNot Nothing Then
                                    ' There is no later cluster update to report, so the copy is
                                    ' stamped with the current time, and a quiet removal is not
                                    ' sent to cluster-change subscribers.
                                    changeMessage.SystemItem_LastUpdate = DateTimeOffset.Now.ToSapDateTimeString
                                End If
                                If Not changeMessage.SystemItem_ClusterQuiet Then
                                    client.Submit_Message(changeMessage)
                                End If
                            Else
                                client.Submit_Message(ledmsg)
                            End If
                        End If
                    Next
                End If

            Next

        End Sub

        ''' <summary>
        ''' Additions and removals in both the client list and the root are passed to the base
        ''' sub-object handlers, always with False.
        ''' </summary>
        Private Sub cm_Clients_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Clients.SubObjectAdded
            _SubObjectAdded(sender, e, False)

        End Sub

        Private Sub cm_Clients_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles cm_Clients.SubObjectRemoved

            _SubObjectRemoved(sender, e, False)

        End Sub

        Private Sub m_SapRoot_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_SapRoot.SubObjectAdded

            _SubObjectAdded(sender, e, False)

        End Sub

        Private Sub m_SapRoot_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_SapRoot.SubObjectRemoved

            _SubObjectRemoved(sender, e, False)

        End Sub

        ''' <summary>
        ''' Matching happens first and sending afterwards. If matching throws, it is logged and the
        ''' messages collected so far are still sent. Service-redirect clients get the raw message
        ''' once, with no subscription check. Other clients get at most one plain message and at
        ''' most one cluster-change copy.
        ''' </summary>
        Private Sub ProcessMessageAgainstSubscriptions(message As SapMessage, clusterItem As IClusterItem, isPathMounted As Boolean)
            Dim sentMessages As New List(Of KeyValuePair(Of SapMessage, ISapClient))
            Try

                For Each client As ISapClient In cm_Clients
                    Dim quietCluster As Boolean = False
                    Dim newModifiedMessageSent As Boolean = False
                    Dim isMember As Boolean

                    Dim sc As SapInternalClient = TryCast(client, SapInternalClient)
                    If sc IsNot Nothing AndAlso Not quietCluster AndAlso sc.IsServiceRedirectClient Then
                        sentMessages.Add(New KeyValuePair(Of SapMessage, ISapClient)(message, client))
                        quietCluster = True
                    End If

                    'Run through subscriptions quick to see if theMessage qualifies
                    If Not quietCluster Then
                        For Each s As SapMessage In client.Settings.Subscriptions

                            If clusterItem IsNot Nothing Then
                                isMember = CompareSubscriptionToMessage(s, message, True, isPathMounted, client, clusterItem)
                            Else
                                isMember = CompareSubscriptionToMessage(s, message, True, isPathMounted, client, Nothing)
                            End If

                            If isMember Then
                                If s.SystemItem_ClusterChanges Then
                                    Dim messageTmp As SapMessage = message.ShallowCopy
                                    messageTmp.SystemItem_ClusterChanges = True
                                    If clusterItem IsNot Nothing Then
                                        messageTmp.SystemItem_LastUpdate = clusterItem.ClusterData.LastUpdate.ToSapDateTimeString
                                    End If
                                    If Not newModifiedMessageSent Then
                                        If Not messageTmp.SystemItem_ClusterQuiet Then
                                            sentMessages.Add(New KeyValuePair(Of SapMessage, ISapClient)(messageTmp, client))
                                            newModifiedMessageSent = True
                                        End If
                                    End If

                                Else
                                    If Not quietCluster = True Then
                                        sentMessages.Add(New KeyValuePair(Of SapMessage, ISapClient)(message, client))
                                        quietCluster = True
                                    End If

                                End If

                                ' Without a cluster item, the first matching subscription settles
                                ' the client. With one, scanning goes on until both a plain
                                ' message and a cluster copy are queued.
                                If clusterItem Is Nothing Then Exit For
                                If quietCluster Then If newModifiedMessageSent Then Exit For
                            End If

                        Next
                    End If
                Next

            Catch ex As Exception
                sm_Logger.Log(LogLevel.Error, "SapInterpreter_DirectSapPropertyChanged_Error:" & ex.Message & ":" & ex.StackTrace)

            End Try

            ' Service-redirect clients also receive the cluster item and mount state; all other
            ' clients get the message alone.
            For Each sentMessage As KeyValuePair(Of SapMessage, ISapClient) In sentMessages
                Dim sc As SapInternalClient = TryCast(sentMessage.Value, SapInternalClient)
                If sc IsNot Nothing AndAlso sc.IsServiceRedirectClient Then
                    sc.Submit_Message(sentMessage.Key, Nothing, clusterItem, isPathMounted)
                Else
                    sentMessage.Value.Submit_Message(sentMessage.Key)
                End If

            Next
        End Sub

        Private Sub m_SapRoot_ProcessMessageAgainstSubscriptions(sender As Object, e As SapRaiseMessageEventArgs) Handles m_SapRoot.ProcessClusterMessageAgainstSubscriptions
            ' Cluster messages raised by the root are always matched as non-mounted paths.
            ProcessMessageAgainstSubscriptions(e.RaisedMessage, e.ClusterItem, False)
        End Sub


        ''' <summary>
        ''' Property changes reported by the root, including ones caused by interpreter operations,
        ''' reach subscribers through the same matching as cluster messages.
        ''' </summary>
        Private Sub m_SapRoot_DirectSapPropertyChanged(sender As Object, e As SapPropertyChangedEventArgs) Handles m_SapRoot.DirectSapPropertyChanged

            'User object handling so this will work when Interpreter operations occur.
            ProcessMessageAgainstSubscriptions(e.Message, e.ClusterItem, e.IsMounted)

        End Sub

        Private Function FindUserSecurity(userName As String) As SapUsers.Security.IUserSecurity
            Dim ret As SapUsers.Security.IUserSecurity = Nothing

            ' Builds the path from the user list (id 0) to the user named userName to that user's
            ' security object, using the SAP object names of the three types and the library's id
            ' and object separators.
            Dim searchCriteria As String = SapObject.GetSapObjectNameByType(GetType(SapUsers.SapUserList)) & LwcpMessageBase.GetIdSeparator() & "0" & SapMessage.GetObjectSeparator() & SapObject.GetSapObjectNameByType(GetType(SapUsers.SapUser)) & LwcpMessageBase.GetIdSeparator() & userName & SapMessage.GetObjectSeparator() & SapObject.GetSapObjectNameByType(GetType(SapUsers.Security.UserSecurity)) & LwcpMessageBase.GetIdSeparator() & userName
            Dim objValue As ISapObject = SapDataRoot.FindObject(searchCriteria, False, False)

            ' A missing object gives no-access security named after the user. An object that is
            ' found but is not an IUserSecurity gives Nothing.
            If objValue IsNot Nothing Then
                ret = TryCast(objValue, SapUsers.Security.IUserSecurity)
            Else

                Return UserSecurity.GetNoAccessSecurity(userName)

            End If

            Return ret

        End Function

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim ret As Boolean = False
            ' The value is cleaned first. Only ShortId can change here; any other name changes
            ' nothing.
            Dim mValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, NameOf(ShortId), StringComparison.OrdinalIgnoreCase) Then
                If Not ShortId = mValue Then
                    ShortId = mValue
                    ret = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(AuthoritativeSource), StringComparison.OrdinalIgnoreCase) Then

            End If
            ' The returned list names the property only when its value actually changed, so
            ' setting the same ShortId again returns an empty list.
            Dim tmp As New List(Of String)
            If ret Then
                tmp.Add(PropertyName)
            End If
            Return tmp

        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim ret As Object = Nothing
            If String.Equals(propertyName, NameOf(Clients), StringComparison.OrdinalIgnoreCase) Then
                ret = Clients
            ElseIf String.Equals(propertyName, NameOf(ShortId), StringComparison.OrdinalIgnoreCase) Then
                ret = ShortId
            ElseIf String.Equals(propertyName, NameOf(AuthoritativeSource), StringComparison.OrdinalIgnoreCase) Then
                ret = Me.AuthoritativeSource
            End If
            ' Names not handled here, or ones whose value is Nothing, are answered by the base
            ' class. An empty ShortId is not Nothing, so it is returned as it is.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return ret

        End Function

#End Region 'Base Interpreter

#End Region 'Methods

    End Class

End Namespace
