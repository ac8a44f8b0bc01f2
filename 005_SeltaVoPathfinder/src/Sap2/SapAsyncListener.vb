' Supplies the shared machinery for listeners: one background thread, a listening flag guarded by
' a reader-writer lock, and a concurrent list of accepted clients. Start sets the flag and starts
' ListenLoop, which calls StartListener once, then repeats BeginActiveListening and blocks on
' m_ListenNext until that event is set, rereading the flag each time it wakes. Stop and Dispose
' clear the flag and set the event so the loop ends; Stop also waits for the thread. Derived
' classes supply the listening hooks and call AddClient for each new client, which is removed
' again on any of its four disconnect-type events.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp
Imports System.Threading

Namespace Sap2
    <SapObjectAttribute("async_listener", False, False, False)>
    Public MustInherit Class SapAsyncListener
        Inherits SapObject
        Implements IDisposable
        Implements ISapListener

#Region "Private Variables"
        ''' <summary>
        ''' Lets Dispose(Boolean) run its cleanup at most once.
        ''' </summary>
        Private m_Disposed As Boolean

        ''' <summary>
        ''' Guards m_Listening, m_Start_Backlog and m_ListenLoopThread. It uses the default
        ''' no-recursion policy, so code holding the write lock must not read Active, which takes
        ''' the read lock.
        ''' </summary>
        Protected m_ThreadLocker As System.Threading.ReaderWriterLockSlim = New System.Threading.ReaderWriterLockSlim
        ''' <summary>
        ''' AddClient and RemoveConnection cast this list to SAConcurrentCollection(Of ISapClient)
        ''' for TryAdd and TryRemove, so the instance must be of that type at run time or the cast
        ''' throws.
        ''' </summary>
        Protected WithEvents m_Clients As SapObjectList(Of ISapClient) = New SapObjectList(Of ISapClient)
        Protected m_Listening As Boolean
        ''' <summary>
        ''' An AutoResetEvent releases one wait per Set and then resets, so each Set wakes the
        ''' listen loop for exactly one pass.
        ''' </summary>
        Protected m_ListenNext As System.Threading.AutoResetEvent
        ''' <summary>
        ''' Created in the constructor. A Thread can be started only once, so Start makes a new one
        ''' when the last has already run.
        ''' </summary>
        Protected m_ListenLoopThread As System.Threading.Thread


        ''' <summary>
        ''' Written by derived Start overloads under the write lock and read once by ListenLoop
        ''' before it calls StartListener.
        ''' </summary>
        Protected m_Start_Backlog As Integer


#End Region


#Region "Abstract methods"
        Protected MustOverride Sub CompleteConnection(ByVal asyncResult As System.IAsyncResult)
        Protected MustOverride Sub BeginActiveListening()
        Protected MustOverride Sub StartListener(Optional ByVal backlog As Integer = -1)
#End Region

#Region "Events"
        ''' <summary>
        ''' Event raised when a connection is established to this listener
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ConnectionEstablished As EventHandler(Of ListenerConnectionEventArgs) Implements ISapListener.ConnectionEstablished

        Protected Sub OnConnectionEstablished(ByVal e As ListenerConnectionEventArgs)
            RaiseEvent ConnectionEstablished(Me, e)
        End Sub

#End Region

#Region "Properties"
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(SapAsyncListener).FullName)


        ''' <summary>
        ''' The number of connected clients
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.NUM)>
        Public ReadOnly Property ConnectionCount() As Integer Implements ISapListener.ConnectionCount
            Get
                Return Me.m_Clients.Count
            End Get
        End Property

        ''' <summary>
        ''' Whether we are listening or not
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
        Public ReadOnly Property Active() As Boolean Implements ISapListener.Active
            Get
                Dim result As Boolean = False
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    result = Me.m_Listening
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return result
            End Get
        End Property


#End Region

#Region "Constructors and Destructors"

        ''' <summary>
        ''' Creates a new async listener
        ''' </summary>
        Public Sub New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_ListenNext = New System.Threading.AutoResetEvent(False)
                Me.m_ListenLoopThread = New System.Threading.Thread(AddressOf Me.ListenLoop)
                Me.m_ListenLoopThread.Name = "SapAsyncListener_ListenLoop"
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing Then
                    ' Clearing the flag and then setting the event lets a loop blocked in WaitOne
                    ' wake, read False and end; unlike Stop, Dispose does not wait for the thread.
                    If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                        Me.m_Listening = False
                        Me.m_ThreadLocker.ExitWriteLock()
                    End If
                    Me.m_ListenNext.Set()
                    ' Free other state (managed objects).
                End If
            End If

            ' Set even when disposing is False, so a later Dispose(True) neither clears the flag
            ' nor signals the loop.
            Me.m_Disposed = True
        End Sub

#End Region

#Region "Generic Listener Functions"
        Public Sub Start() Implements ISapListener.Start
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    ' A live thread is left alone; an Unstarted one is started; one that has
                    ' already run is replaced, because a Thread can be started only once.
                    If Not Me.m_ListenLoopThread.IsAlive Then
                        If Me.m_ListenLoopThread.ThreadState <> System.Threading.ThreadState.Unstarted Then
                            Me.m_ListenLoopThread = New System.Threading.Thread(AddressOf Me.ListenLoop)
                            Me.m_ListenLoopThread.Name = "SapAsyncListener_ListenLoop"
                        End If
                        ' The new thread's ListenLoop first asks for the write lock this method
                        ' still holds, so it reads m_Listening only after the flag is set below
                        ' and the lock is released.
                        Me.m_ListenLoopThread.Start()
                    End If
                    Me.m_Listening = True
                Catch ex As Exception
                    ' An exception from creating or starting the thread is logged and swallowed,
                    ' leaving the flag unchanged; the lock is still released because ExitWriteLock
                    ' follows the Try block.
                    sm_Logger.Log(NLog.LogLevel.Error, "SapAsyncListener_Start Error:" & ex.Message)
                End Try
                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' Active is read only after the write lock is released, since taking its read lock
            ' while holding the write lock would throw under the no-recursion policy.
            If Me.Active Then
                Me.OnSapObjectPropertyChanged("Active")
            End If
        End Sub

        ''' <summary>
        ''' Stops listening for new connections 
        ''' </summary>
        Public Overridable Sub [Stop]() Implements ISapListener.Stop
            Dim listening As Boolean
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    ' Only a live thread needs waking; if the loop never started or has already
                    ' ended, the event is not set.
                    listening = Me.m_ListenLoopThread.IsAlive
                    Me.m_Listening = False
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "SapAsyncListener_Stop Error:" & ex.Message)
                End Try
                Me.m_ThreadLocker.ExitWriteLock()
            End If

            If listening Then
                Me.m_ListenNext.Set()
                ' Waits at most 10000 ms for the loop to read the cleared flag and exit; if it has
                ' not, Stop returns anyway and the thread keeps running until it does.
                Me.m_ListenLoopThread.Join(10000)
            End If

            If Me.Active = False Then
                Me.OnSapObjectPropertyChanged("Active")
            End If
        End Sub


#End Region


#Region "Listener Specific Functions"

        Public Function RemoveConnection(ByVal connection As IStringProtocolClient) As Boolean Implements ISapListener.RemoveConnection
            ' Connections that are not ISapClient are ignored and the result is False.
            Dim clientAsISapClient As ISapClient = TryCast(connection, ISapClient)
            Dim startCount As Integer
            Dim endCount As Integer
            Dim result As Boolean
            If clientAsISapClient Is Nothing = False Then
                startCount = Me.m_Clients.Count
                ' result stays False when the client is not in the list; the handlers are detached
                ' either way, and removing a handler that is not attached does nothing.
                If m_Clients.Contains(clientAsISapClient) Then
                    result = CType(Me.m_Clients, SAConcurrentCollection(Of ISapClient)).TryRemove(clientAsISapClient, Nothing)
                End If
                endCount = Me.m_Clients.Count
                RemoveHandler clientAsISapClient.Connection_Disconnected, AddressOf client_LostConnection
                RemoveHandler clientAsISapClient.Connection_Lost, AddressOf client_LostConnection
                RemoveHandler clientAsISapClient.Connection_Refused, AddressOf client_LostConnection
                RemoveHandler clientAsISapClient.Connection_TimedOut, AddressOf client_LostConnection
                ' The count comparison, not result, decides whether ConnectionCount is announced,
                ' e.g. 3 before and 2 after raises the change.
                If startCount <> endCount Then
                    'We removed an item, announce we did it
                    Me.OnSapObjectPropertyChanged("ConnectionCount")
                End If
            End If
            Return result
        End Function

        Protected Sub AddClient(target As ISapClient)
            If target Is Nothing = False Then
                ' The client is added and its four disconnect-type events hooked before
                ' ConnectionEstablished is raised and before StartReceiving, so a disconnect
                ' during either step still reaches client_LostConnection and removes it.
                CType(Me.m_Clients, SAConcurrentCollection(Of ISapClient)).TryAdd(target, Nothing)
                AddHandler target.Connection_Disconnected, AddressOf client_LostConnection
                AddHandler target.Connection_Lost, AddressOf client_LostConnection
                AddHandler target.Connection_Refused, AddressOf client_LostConnection
                AddHandler target.Connection_TimedOut, AddressOf client_LostConnection

                Me.OnConnectionEstablished(New ListenerConnectionEventArgs(target))
                Me.OnSapObjectPropertyChanged("ConnectionCount")

                target.StartReceiving()
            End If
        End Sub

        ''' <summary>
        ''' Shared by all four events; the sender is the client that went away.
        ''' </summary>
        Private Sub client_LostConnection(sender As Object, e As EventArgs)
            Dim connection As ISapClient = TryCast(sender, ISapClient)
            If connection Is Nothing = False Then
                Me.RemoveConnection(connection)
            End If
        End Sub

#End Region

#Region "Private Functions only"

        Protected Sub ListenLoop()
            sm_Logger.Trace("SapAsyncListener ListenLoop Thread Starting")
            Dim backlog As Integer
            Dim listen As Boolean
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' Start sets the flag before it starts this thread. A Stop that came first has
                ' cleared it again, and the loop does not run.
                listen = Me.m_Listening
                backlog = Me.m_Start_Backlog
                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' StartListener runs once per thread start, even when a Stop came first and the loop
            ' body never runs.
            Me.StartListener(backlog)

            While listen
                Me.BeginActiveListening()
                ' Blocks until m_ListenNext is set, as Stop and Dispose do; BeginActiveListening
                ' is called again only if the flag is still set after waking.
                Me.m_ListenNext.WaitOne()


                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                    ' Example: Stop clears the flag and sets the event; the loop wakes, reads
                    ' False here, leaves the While and logs its end, which lets Stop's Join
                    ' return.
                    listen = Me.m_Listening
                    Me.m_ThreadLocker.ExitReadLock()
                End If
            End While
            sm_Logger.Trace("SapAsyncListener ListenLoop Thread Ending")
        End Sub
#End Region


#Region "IDisposable Support"

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


#Region "Inherited Functions"

        ''' <summary>
        ''' Gets the Type String for a listener, used in the TI statement list query
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSapObjectName() As String
            Return "async_listener"
        End Function
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim changed As Boolean = False
            Dim tmp As String

            tmp = LwcpMessageProperty.CleanString(value)

            Dim changes As New List(Of String)
            If changed = True Then
                changes.Add(PropertyName)
            End If

            Return changes
        End Function


        ''' <summary>
        ''' Names are matched ignoring case; anything not listed here, including names
        ''' SapInternalListener passes on through MyBase, falls back to GetBasePropertyValueByName.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "ConnectionCount", StringComparison.OrdinalIgnoreCase) Then
                result = Me.ConnectionCount
            ElseIf String.Equals(propertyName, "Active", StringComparison.OrdinalIgnoreCase) Then
                result = Me.Active
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                result = Me.FriendlyName
            End If

            If result Is Nothing Then
                result = Me.GetBasePropertyValueByName(propertyName)
            End If

            Return result
        End Function

#End Region

    End Class
End Namespace
