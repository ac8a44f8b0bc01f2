Imports System.ComponentModel

Namespace Collections.Concurrent
    ''' <summary>
    ''' Provides data for the CollectionChanged event.
    ''' </summary>
    ''' <remarks>
    ''' This class is designed on the assumption that ChangedItems are dispatched one at a time.
    ''' Setting a ListChangedType of Reset will set both ChangedItem and ChangedItems to Nothing.
    ''' Adding or Removing a single item, will populate both ChangedItem and ChangedItems,
    ''' the latter will contain a collection of a single item.  This allows a consumer to monitor ListChangedType
    ''' and ChangedItems only without concern for ChangedItem.
    ''' </remarks>
    Public Interface IConcurrentCollectionChangedEventArgs

        ''' <summary>
        ''' Gets or sets the type of change that has occurred to the collection.
        ''' </summary>
        Property ListChangedType As ListChangedType

        ''' <summary>
        ''' Gets or set the item, if any, that has changed in the collection.
        ''' </summary>
        Property ChangedItem As Object

        ''' <summary>
        ''' If ListChangedType is ListChangedType.ItemChanged, gets or sets the <see cref="PropertyDescriptor"/> which best represents the property that has changed
        ''' If ListChangedType is ListChangedType.Reset, the argument will be Nothing.
        ''' Otherwise for all other actions, contains the <see cref="PropertyDescriptor"/> which best represents 
        ''' the item in the collection.  In the case of a list of primitives, this will be the actual value being added or removed.
        ''' </summary>
        Property PropertyDescriptor As PropertyDescriptor

    End Interface
End Namespace
