Namespace Sap2.SubscriptionCache
    ''' <summary>
    ''' Pairs the SAP message that made a subscription with the item it refers to.
    ''' </summary>
    Public Interface ISubscriptionCacheItem(Of T)
        Property SubscriptionMessage As SapMessage
        Property SubscribedItem As T
    End Interface

    Public Interface ISubscriptionChangeEventArgs(Of T)
        Property Item As T
        Property ChangeType As SubscriptionChangeEnum
        Property ChangeMessageKey As SapMessage
    End Interface

    ''' <summary>
    ''' Tells whether a change added a subscription or removed one.
    ''' </summary>
    Public Enum SubscriptionChangeEnum
        AddSubscription
        RemoveSubscription
    End Enum
End Namespace
