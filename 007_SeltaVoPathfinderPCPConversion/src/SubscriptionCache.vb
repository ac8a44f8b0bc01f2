' Counts subscribers per object path, so only one subscription per path goes out however many
' clients ask. The outer dictionary maps a case-insensitive object path to a set of client ids.
' The first client for a path raises NeedsSubscription with its message, and removing the last
' client raises NeedsUnSubscription with an Unsub copy. Adding and removing run under one lock,
' while ContainsSubscriptions and GetClientList read without it.
Imports System.Collections.Concurrent
Imports NLog

Public Class SubscriptionCache
    ''' <summary>
    ''' The inner dictionaries use the default string comparer, so client ids are case-sensitive
    ''' while paths are not; each value just repeats its key.
    ''' </summary>
    Dim m_Subscriptions As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Lock As New Object

    Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(SubscriptionCache).FullName)

    Public Event NeedsSubscription As EventHandler(Of SendSapMessageEventArgs)
    Private Sub OnNeedsSubscription(e As SendSapMessageEventArgs)
        RaiseEvent NeedsSubscription(Me, e)
    End Sub

    Public Event NeedsUnSubscription As EventHandler(Of SendSapMessageEventArgs)
    Private Sub OnNeedsUnSubscription(e As SendSapMessageEventArgs)
        RaiseEvent NeedsUnSubscription(Me, e)
    End Sub

    ''' <summary>
    ''' Messages whose operation is not Sub are logged and dropped. A client already listed for a
    ''' path is not added twice and raises nothing.
    ''' </summary>
    Public Sub AddSubsription(message As Sap2.SapMessage, clientId As String)
        Dim subscriptionCount As ConcurrentDictionary(Of String, String) = Nothing
        If String.Equals(message.Operation, Sap2.SapMessage.Operations.Sub, StringComparison.OrdinalIgnoreCase) = False Then
            sm_Logger.Error("Trying to cache a Sap Subscription that is not a subscription message")
            Return
        End If
        SyncLock m_Lock
        If m_Subscriptions.TryGetValue(message.ObjectPath, subscriptionCount) Then
            If subscriptionCount.ContainsKey(clientId) = False Then
                If subscriptionCount.TryAdd(clientId, clientId) = False Then
                    sm_Logger.Error("Error adding client to subscription in SubscriptionCache")
                End If
            End If
        Else
            ' Only the first client for a path raises NeedsSubscription, and the handler runs
            ' while m_Lock is still held.
            subscriptionCount = New ConcurrentDictionary(Of String, String)
            'Send the first subscription out
            If subscriptionCount.TryAdd(clientId, clientId) = True AndAlso m_Subscriptions.TryAdd(message.ObjectPath, subscriptionCount) = True Then
                OnNeedsSubscription(New SendSapMessageEventArgs(message))
            End If
        End If
        End SyncLock
    End Sub
    Public Sub RemoveSubscription(message As Sap2.SapMessage, clientId As String)
        Dim subscriptionCount As ConcurrentDictionary(Of String, String) = Nothing
        Dim removedClientId As String = String.Empty

        SyncLock m_Lock
        ' The chain short-circuits: an unknown path or client does nothing, and the unsubscribe is
        ' raised only when this removal empties the set and its path entry is removed.
        If m_Subscriptions.TryGetValue(message.ObjectPath, subscriptionCount) AndAlso subscriptionCount.TryRemove(clientId, removedClientId) AndAlso subscriptionCount.Count = 0 AndAlso m_Subscriptions.TryRemove(message.ObjectPath, subscriptionCount) Then
            'Send that last unsubscribe
            Dim unsub As Sap2.SapMessage = message.ShallowCopy
            unsub.Operation = Sap2.SapMessage.Operations.Unsub
            OnNeedsUnSubscription(New SendSapMessageEventArgs(unsub))
        End If
        End SyncLock
    End Sub
    Public Function ContainsSubscriptions(message As Sap2.SapMessage) As Boolean
        Return m_Subscriptions.ContainsKey(message.ObjectPath)
    End Function
    ''' <summary>
    ''' Returns the stored set itself, so later adds and removes show through it; returns Nothing
    ''' when the path has no subscribers.
    ''' </summary>
    Public Function GetClientList(message As Sap2.SapMessage) As ConcurrentDictionary(Of String, String)
        Dim subscriptionCount As ConcurrentDictionary(Of String, String) = Nothing
        If m_Subscriptions.TryGetValue(message.ObjectPath, subscriptionCount) = False Then
            subscriptionCount = Nothing
        End If
        Return subscriptionCount
    End Function
End Class
