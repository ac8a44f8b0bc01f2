Imports System.ComponentModel
Imports SeltaVo.ComponentModel

Namespace Collections.Concurrent
    ''' <summary>
    ''' Provides data for the CollectionChanging event.
    ''' </summary>
    ''' <remarks>
    ''' This class is designed on the assumption that ChangingItems are dispatched one at a time.
    ''' Adding or Removing a single item, will populate both ChangingItem and ChangingItems,
    ''' the latter will contain a collection of a single item.  This allows a consumer to monitor ListChangingType
    ''' and ChangingItems only without concern for ChangingItem/ProposedValue.
    ''' </remarks>
    Public Interface IConcurrentCollectionChangingEventArgs

        ''' <summary>
        ''' Gets or sets the Type of change that is occurring to the collection.
        ''' </summary>
        Property ListChangingType As ListChangingType

        ''' <summary>
        ''' Gets or sets the item, if any, that is being changed in the collection.
        ''' </summary>
        Property ChangingItem As Object

        ''' <summary>
        ''' If ListChangedType is ListChangedType.ItemChanged, gets or sets the <see cref="PropertyDescriptor"/> which best represents the property that is changing
        ''' If ListChangedType is ListChangedType.Reset, the argument will be Nothing.
        ''' Otherwise for all other actions, contains the <see cref="PropertyDescriptor"/> which best represents 
        ''' the item in the collection.  In the case of a list of primitives, this will be the actual value being added or removed.
        ''' </summary>
        Property PropertyDescriptor As PropertyDescriptor

        ''' <summary>
        ''' If ListChangingType is ListChangingType.ItemChangeing, gets or sets the value that is proposed to be set for the ChangingItem.  If the action has been cancelled,
        ''' gets the value assumed before the change was proposed to be made.
        ''' <remarks>This property will be of a type described by the list as its "ItemType"  In the case
        ''' of a list of primitives, it will be the type of primtive (eg. String, Integer, etc).  Otherwise, in the case of a generic
        ''' list of object this will be of type object.</remarks>
        ''' </summary>
        ReadOnly Property ProposedValue As Object

        ''' <summary>
        ''' Returns whether or not the change contained within this object has been cancelled
        ''' </summary>
        ReadOnly Property Cancelled As Boolean

        ''' <summary>
        ''' Cancels what is being done, when possible
        ''' </summary>
        Sub Cancel()

    End Interface
End Namespace
