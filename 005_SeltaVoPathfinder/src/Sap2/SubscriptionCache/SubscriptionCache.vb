' Tracks which subscribers want each subscription message, keyed by the message's string form
' ignoring case, with an inner dictionary per key holding one item per subscriber. AddCacheItem
' and RemoveCacheItem change the dictionaries under a write lock and raise events only after
' releasing it: NeedSubscriptionChangeSend when a key gains its first subscriber or loses its
' last, NeedSendGetOnly when a subscriber joins or repeats an existing key. GetItems and
' ContainsKey read the concurrent dictionaries without the lock. SubscriptionCacheItem pairs a
' message with its subscriber, and SubscriptionChangeEventArgs carries each change to handlers.
Imports System.Threading
Imports System.Collections.Concurrent
Imports NLog

Namespace Sap2.SubscriptionCache
    Public Class SubscriptionCache(Of T)
        Implements IDisposable


        Public Event NeedSubscriptionChangeSend As EventHandler(Of SubscriptionChangeEventArgs(Of T))
        Public Event NeedSendGetOnly As EventHandler(Of SubscriptionChangeEventArgs(Of T))

        Protected Sub OnNeedSubscriptionChangeSend(ByVal e As SubscriptionChangeEventArgs(Of T))
            RaiseEvent NeedSubscriptionChangeSend(Me, e)
        End Sub

        Protected Sub OnNeedSendGetOnly(ByVal e As SubscriptionChangeEventArgs(Of T))
            RaiseEvent NeedSendGetOnly(Me, e)
        End Sub

        Protected Shared sm_Logger As Logger = LogManager.GetLogger(GetType(SubscriptionCache(Of T)).FullName)

        ''' <summary>
        ''' Serializes add and remove so the check-then-act steps across the outer and inner
        ''' dictionaries see a consistent state.
        ''' </summary>
        Protected m_Threadlocker As New ReaderWriterLockSlim
        ''' <summary>
        ''' Inner dictionaries compare subscribers with T's default equality.
        ''' </summary>
        Protected cm_Cache As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T)))(StringComparer.OrdinalIgnoreCase)


        ''' <summary>
        ''' First subscriber A for message M creates the key and raises NeedSubscriptionChangeSend;
        ''' subscriber B for M is added and raises NeedSendGetOnly; A again adds nothing but still
        ''' raises NeedSendGetOnly. Both events carry AddSubscription, and an existing item keeps
        ''' its original message.
        ''' </summary>
        Public Overridable Sub AddCacheItem(ByVal subscriptionMessage As SapMessage, ByVal subscribedItem As T)
            Dim isNew As Boolean = False
            Dim cacheKey = subscriptionMessage.ToMessageString
            Dim sendSubscribeMessage As Boolean = False
            ' Events are raised after ExitWriteLock, so a handler that calls back into the cache
            ' does not hit a lock recursion error.
            If m_Threadlocker.TryEnterWriteLock(-1) Then
                Try
                    Dim cacheItem As ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T))
                    If cm_Cache.ContainsKey(cacheKey) Then
                        cacheItem = cm_Cache(cacheKey)
                        If cacheItem IsNot Nothing Then
                            If cacheItem.ContainsKey(subscribedItem) Then
                                sendSubscribeMessage = True
                            Else
                                cacheItem.TryAdd(subscribedItem, New SubscriptionCacheItem(Of T)(subscriptionMessage, subscribedItem))
                                sendSubscribeMessage = True
                            End If
                        End If
                    Else
                        cacheItem = New ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T))
                        cacheItem.TryAdd(subscribedItem, New SubscriptionCacheItem(Of T)(subscriptionMessage, subscribedItem))
                        cm_Cache.TryAdd(cacheKey, cacheItem)
                        isNew = True
                    End If
                Catch ex As Exception
                    ' Errors are only logged; ExitWriteLock sits after the Try so the lock is
                    ' released either way.
                    sm_Logger.Log(LogLevel.Error, "SubscriptionCache(Of T)_AddCacheItem Error:" & ex.Message)
                End Try
                m_Threadlocker.ExitWriteLock()
            End If


            If isNew Then
                OnNeedSubscriptionChangeSend(New SubscriptionChangeEventArgs(Of T)(subscribedItem, SubscriptionChangeEnum.AddSubscription, subscriptionMessage))
            Else
                If sendSubscribeMessage Then
                    OnNeedSendGetOnly(New SubscriptionChangeEventArgs(Of T)(subscribedItem, SubscriptionChangeEnum.AddSubscription, subscriptionMessage))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only removing the last subscriber of a key raises an event; removing one of several, or
        ''' an unknown subscriber or key, is silent.
        ''' </summary>
        Public Overridable Sub RemoveCacheItem(ByVal subscriptionMessage As SapMessage, ByVal subscribedItem As T)
            Dim cacheKey = subscriptionMessage.ToMessageString
            Dim didRemove As Boolean = False
            Dim removeditem As ISubscriptionCacheItem(Of T) = Nothing
            Dim removedDictionary As ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T)) = Nothing
            If m_Threadlocker.TryEnterWriteLock(-1) Then
                Try
                    If cm_Cache.ContainsKey(cacheKey) Then
                        Dim d1 As ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T)) = cm_Cache(cacheKey)
                        If d1 IsNot Nothing Then
                            If d1.ContainsKey(subscribedItem) Then
                                d1.TryRemove(subscribedItem, removeditem)
                                ' Dropping the empty inner dictionary means the next AddCacheItem
                                ' for this key is treated as new and raises AddSubscription again.
                                If d1.Count = 0 Then
                                    cm_Cache.TryRemove(cacheKey, removedDictionary)
                                    didRemove = True
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    sm_Logger.Log(LogLevel.Error, "SubscriptionCache(Of T)_RemoveCacheItem Error:" & ex.Message)

                End Try
                m_Threadlocker.ExitWriteLock()
            End If
            If didRemove Then
                OnNeedSubscriptionChangeSend(New SubscriptionChangeEventArgs(Of T)(subscribedItem, SubscriptionChangeEnum.RemoveSubscription, subscriptionMessage))
            End If

        End Sub


        ''' <summary>
        ''' Returns a fresh list, empty for an unknown key, in no particular order.
        ''' </summary>
        Public Function GetItems(ByVal subscriptionMessage As SapMessage) As List(Of T)
            Dim m_Return As New List(Of T)
            Dim key As String = subscriptionMessage.ToMessageString
            Dim d1 As ConcurrentDictionary(Of T, ISubscriptionCacheItem(Of T)) = Nothing


            If cm_Cache.TryGetValue(key, d1) Then
                For Each aCacheItem In d1.Values
                    m_Return.Add(aCacheItem.SubscribedItem)
                Next
            End If
            Return m_Return
        End Function

        ''' <summary>
        ''' The key must be a message string as produced by ToMessageString; it is matched ignoring
        ''' case.
        ''' </summary>
        Public Function ContainsKey(ByVal key As String) As Boolean
            Return cm_Cache.ContainsKey(key)
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Clears the cache without raising any remove events; later calls still set the flag but
        ''' do nothing else.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    cm_Cache.Clear()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

    Public Class SubscriptionCacheItem(Of T)
        Implements ISubscriptionCacheItem(Of T)


        Protected m_ThreadLocker As New ReaderWriterLockSlim

        Protected m_SubscriptionMessage As SapMessage
        Public Property SubscriptionMessage() As SapMessage Implements ISubscriptionCacheItem(Of T).SubscriptionMessage
            Get
                ' The new empty message is returned only if the read lock cannot be entered.
                Dim m_Return As New SapMessage
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_SubscriptionMessage
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As SapMessage)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_SubscriptionMessage = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Protected m_SubscribedItem As T
        Public Property SubscribedItem() As T Implements ISubscriptionCacheItem(Of T).SubscribedItem
            Get
                Dim m_Return As T
                Dim defaultValue As T = Nothing
                m_Return = defaultValue
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_SubscribedItem
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As T)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_SubscribedItem = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Sub New(ByVal subscriptionMessage As SapMessage, ByVal subscribedItem As T)
            ' Takes the write lock even in the constructor so both fields are set together under
            ' the same lock the accessors use.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_SubscriptionMessage = subscriptionMessage
                m_SubscribedItem = subscribedItem
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
    End Class


    ''' <summary>
    ''' Tells handlers which subscriber changed, whether it was an add or a remove, and the
    ''' subscription message involved.
    ''' </summary>
    Public Class SubscriptionChangeEventArgs(Of T)
        Inherits EventArgs
        Implements ISubscriptionChangeEventArgs(Of T)

        Public Property Item() As T Implements ISubscriptionChangeEventArgs(Of T).Item
        Public Property ChangeType() As SubscriptionChangeEnum Implements ISubscriptionChangeEventArgs(Of T).ChangeType
        Public Property ChangeMessageKey() As SapMessage Implements ISubscriptionChangeEventArgs(Of T).ChangeMessageKey

        Public Sub New(ByVal item As T, ByVal changeType As SubscriptionChangeEnum, ByVal changeMessageKey As SapMessage)
            Me.Item = item
            Me.ChangeType = changeType
            Me.ChangeMessageKey = changeMessageKey
        End Sub

    End Class

End Namespace
