' Applies queued property-change requests on its own background thread, setting each requested
' property by reflection on the last object in the request's object path.
' QueueAuthoritativeUpdates enqueues a request under the write lock and signals the
' AutoResetEvent. UpdateLoop dequeues one request at a time into m_CurrentUpdate, applies it, then
' checks the queue again and reads the stop flag. An event passed to DataChanging that equals
' m_CurrentUpdate is routed to ProcessChangingUpdate, and any other event goes to
' ProcessNonChangingUpdate; subclasses supply both. The constructor starts the thread,
' Dispose(True) stops and joins it, and all shared fields are read and written under
' m_ThreadLocker.
Imports System.Threading
Imports SeltaVo.ComponentModel
Imports SeltaVo.Threading

Namespace Internal

    ''' <summary>
    ''' Must be thread safe to allow update events to be raised to the client application at exactly the right time.
    ''' </summary>
    Public MustInherit Class UpdateDirector
        Implements IThreadsafeBubblingNotifier

        ''' <summary>
        ''' Set at the end of Dispose whatever disposing is, so later Dispose calls do nothing.
        ''' </summary>
        Private m_DisposedValue As Boolean        ' To detect redundant calls

        ' The updates might need to be queued waiting for the "BeginXYZUpdate" command.
        Protected m_UpdateQueue As Queue(Of IBubblePropertyChangingEventArgs)
        ''' <summary>
        ''' The request UpdateLoop most recently dequeued; DataChanging clears it after the first
        ''' event that equals it.
        ''' </summary>
        Protected m_CurrentUpdate As IBubblePropertyChangingEventArgs
        ''' <summary>
        ''' Receives m_CurrentUpdate when DataChanging matches it, just before m_CurrentUpdate is
        ''' cleared.
        ''' </summary>
        Protected m_PreviousUpdate As IBubblePropertyChangingEventArgs
        Protected m_UpdateThread As Thread
        ''' <summary>
        ''' Each Set releases a single WaitOne and then resets, so several Sets before a wait count
        ''' as one.
        ''' </summary>
        Protected m_UpdateResetEvent As AutoResetEvent
        ''' <summary>
        ''' Written under the write lock in Dispose and read under the read lock in UpdateLoop.
        ''' </summary>
        Protected m_StopUpdateThread As Boolean
        Protected m_ThreadLocker As New ReaderWriterLockSlim
        Public ReadOnly Property ThreadLocker() As ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
            Get
                Return Me.m_ThreadLocker
            End Get
        End Property

        Public Event BubblePropertyChanged As SeltaVo.ComponentModel.BubblePropertyChangedEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanged.BubblePropertyChanged

        Public Event BubblePropertyChanging As SeltaVo.ComponentModel.BubblePropertyChangingEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanging.BubblePropertyChanging

        Public Event PropertyChanged As SeltaVo.ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Event PropertyChanging As SeltaVo.ComponentModel.PropertyChangingEventHandler Implements ComponentModel.INotifyPropertyChanging.PropertyChanging

        Protected Overridable Sub OnPropertyChanging(ByVal e As SeltaVo.ComponentModel.IPropertyChangingEventArgs)
            RaiseEvent PropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnPropertyChanged(ByVal e As SeltaVo.ComponentModel.IPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanging(ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangingEventArgs)
            RaiseEvent BubblePropertyChanging(Me, e)
        End Sub

        Protected Overridable Sub OnBubblePropertyChanged(ByVal e As SeltaVo.ComponentModel.IBubblePropertyChangedEventArgs)
            RaiseEvent BubblePropertyChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Instantiate the UpdateDirector object.
        ''' </summary>
        ''' <remarks>This constructor starts the m_UpdateThread.</remarks>
        Public Sub New()
            ' A timeout of -1 makes TryEnterWriteLock wait indefinitely.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_UpdateQueue = New Queue(Of IBubblePropertyChangingEventArgs)
                m_CurrentUpdate = Nothing
                m_PreviousUpdate = Nothing
                m_UpdateThread = New Thread(AddressOf UpdateLoop)
                m_UpdateResetEvent = New AutoResetEvent(False)
                m_StopUpdateThread = False

                m_ThreadLocker.ExitWriteLock()
            End If

            ' Started only after every field is assigned and the lock is released, so UpdateLoop
            ' never sees an unset queue or event.
            m_UpdateThread.Start()
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_DisposedValue Then
                If disposing Then
                    m_ThreadLocker.TryDuringWriteLock(Sub()
                                                          m_StopUpdateThread = True
                                                      End Sub, -1)
                    ' Setting the flag before signalling lets a loop blocked in WaitOne wake up,
                    ' read the flag and leave after that pass; Join then blocks until the thread
                    ' ends.
                    m_UpdateResetEvent.Set()
                    m_UpdateThread.Join()
                End If
            End If
            Me.m_DisposedValue = True
        End Sub

        ''' <summary>
        ''' This is the method that is executed by the m_UpdateThread.
        ''' </summary>
        Protected Sub UpdateLoop()
            Dim containsUpdateItem As Boolean
            Dim updateItem As IBubblePropertyChangingEventArgs
            Dim stopThread As Boolean

            While Not stopThread
                updateItem = Nothing

                ' Waits only when the last check found the queue empty. Example: A and B are
                ' queued with Sets that collapse into one; the first pass waits, takes A and sees
                ' 1 left, the second skips the wait and takes B, and the third waits again.
                If Not containsUpdateItem Then
                    m_UpdateResetEvent.WaitOne()
                End If

                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      containsUpdateItem = (m_UpdateQueue.Count > 0)
                                                      If containsUpdateItem Then
                                                          m_CurrentUpdate = m_UpdateQueue.Dequeue
                                                          updateItem = m_CurrentUpdate
                                                      End If
                                                  End Sub, -1)

                If containsUpdateItem Then
                    ' The setter runs outside the lock, so callers can keep enqueuing while it
                    ' runs, and code it triggers, such as DataChanging, can take the write lock.
                    Dim objRef = CType(updateItem.ObjectPath, List(Of Object)).Last()
                    Dim objType = objRef.GetType
                    Dim propInfo As System.Reflection.PropertyInfo
                    Dim propName = updateItem.PropertyName
                    Dim propValue = updateItem.ProposedValue
                    propInfo = objType.GetProperty(propName)
                    propInfo.SetValue(objRef, propValue, Nothing)

                    ' The result of this queue check decides whether the next pass skips WaitOne.
                    m_ThreadLocker.TryDuringReadLock(Function()
                                                         Return (m_UpdateQueue.Count > 0)
                                                     End Function, containsUpdateItem, -1)
                End If

                m_ThreadLocker.TryDuringReadLock(Function()
                                                     Return m_StopUpdateThread
                                                 End Function, stopThread, -1)
            End While
        End Sub

        Protected Sub QueueAuthoritativeUpdates(ByVal update As IBubblePropertyChangingEventArgs)
            ' A Nothing request is ignored; Set comes after the enqueue so the woken loop finds
            ' the item.
            If update IsNot Nothing Then
                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      Me.m_UpdateQueue.Enqueue(update)
                                                  End Sub, -1)
                m_UpdateResetEvent.Set()
            End If
        End Sub

        Protected Sub DataChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs)
            Dim isDerivedEvent As Boolean

            ' An event equal to m_CurrentUpdate counts as derived only once, because
            ' m_CurrentUpdate is cleared right after the match.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                If m_CurrentUpdate IsNot Nothing Then
                    isDerivedEvent = e.Equals(m_CurrentUpdate)
                End If

                If isDerivedEvent Then
                    m_PreviousUpdate = m_CurrentUpdate
                    m_CurrentUpdate = Nothing
                End If

                m_ThreadLocker.ExitWriteLock()
            End If

            ' The subclass handler runs after the lock is released, so it may take the lock
            ' itself.
            If isDerivedEvent Then
                ProcessChangingUpdate(e)
            Else
                ProcessNonChangingUpdate(e)
            End If
        End Sub

        Protected MustOverride Sub ProcessChangingUpdate(ByVal e As IBubblePropertyChangingEventArgs)
        Protected MustOverride Sub ProcessNonChangingUpdate(ByVal e As IBubblePropertyChangingEventArgs)
    End Class
End Namespace
