Imports System.Threading
Imports SeltaVo.ComponentModel

Namespace Lwrp.Devices
    ''' <summary>
    ''' An interpreter over a bubbling data tree: the base interpreter, a bubbling notifier itself,
    ''' and the update pipeline. QueueUpdates writes authoritative changes (from the devices) into
    ''' the tree; the changing event each write raises comes back through m_DataRoot_DataRootChanging
    ''' and goes to ProcessChangingUpdate, while every other change of the tree (a SAP write, say)
    ''' goes to ProcessNonChangingUpdate, which may cancel it.
    ''' </summary>
    Public MustInherit Class InterpreterBase
        Inherits Pathfinder.InterpreterBase
        Implements IThreadsafeBubblingNotifier

        Private ReadOnly m_UpdateLock As New Object
        Private m_CurrentUpdate As IBubblePropertyChangingEventArgs
        Private m_UpdateThreadId As Integer

        Public Sub New(Optional ByVal authoritativeSource As AuthoritativeSource = AuthoritativeSource.Clients)
            MyBase.New(authoritativeSource)
            cm_Clients = New Sap2.SapObjectList(Of IProtocolClient)
        End Sub

        ''' <summary>The protocol clients of this interpreter, as the subclass keeps them.</summary>
        Public Overridable Shadows ReadOnly Property Clients As IList(Of IProtocolClient)
            Get
                Return MyBase.Clients.ToList()
            End Get
        End Property

        Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
            Get
                Return m_ThreadLocker
            End Get
        End Property

        Public Event BubblePropertyChanging As BubblePropertyChangingEventHandler Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging
        Public Event BubblePropertyChanged As BubblePropertyChangedEventHandler Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged
        Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
            RaiseEvent BubblePropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
            RaiseEvent BubblePropertyChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Writes each change's ProposedValue into the property PropertyName of its source object
        ''' (the last of its ObjectPath), in order, on the caller's thread.
        ''' </summary>
        Protected Sub QueueUpdates(ByVal sender As Object, ByVal updates As IList(Of IBubblePropertyChangingEventArgs))
            If updates Is Nothing Then Return
            SyncLock m_UpdateLock
                For Each update As IBubblePropertyChangingEventArgs In updates
                    Dim target As Object = update.ObjectPath.Last()
                    m_UpdateThreadId = Thread.CurrentThread.ManagedThreadId
                    m_CurrentUpdate = update
                    Try
                        target.GetType().GetProperty(update.PropertyName).SetValue(target, update.ProposedValue, Nothing)
                    Finally
                        m_CurrentUpdate = Nothing
                    End Try
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' A change of the same property of the same object, raised on the thread that is writing
        ''' the current queued update, is that update; anything else is not.
        ''' </summary>
        Protected Sub m_DataRoot_DataRootChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs)
            Dim current As IBubblePropertyChangingEventArgs = m_CurrentUpdate
            If current IsNot Nothing AndAlso m_UpdateThreadId = Thread.CurrentThread.ManagedThreadId _
                AndAlso e.ObjectPath.Last() Is current.ObjectPath.Last() _
                AndAlso String.Equals(e.PropertyName, current.PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ProcessChangingUpdate(e)
            Else
                ProcessNonChangingUpdate(e)
            End If
        End Sub

        ''' <summary>Nothing to do here: subclasses pass the change on themselves.</summary>
        Protected Overridable Sub m_DataRoot_DataRootChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs)
        End Sub

        Protected MustOverride Sub m_Client_StringRx(ByVal sender As Object, ByVal e As TimestampedStringEventArgs)
        Protected MustOverride Sub ProcessChangingUpdate(ByVal e As IBubblePropertyChangingEventArgs, Optional ByVal excludedClients As IList(Of IStringProtocolClient) = Nothing)
        Protected MustOverride Sub ProcessNonChangingUpdate(ByVal e As IBubblePropertyChangingEventArgs, Optional ByVal excludedClients As IList(Of IStringProtocolClient) = Nothing)
    End Class
End Namespace
