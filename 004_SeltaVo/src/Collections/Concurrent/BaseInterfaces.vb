Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Indexed

Namespace Collections.Concurrent


    'Dynamic Proxy component

    Public Interface IConcurrentCollection
        Inherits System.Collections.IEnumerable, ISACollectionChanged
        'The currently enumerated item must be known to effect changes
        'Changing the properties on the currently enumerated item must cause no exception
        'Enumerable collection must support having the CollectionChanged event raised in multi-threaded scenarios.
        ' Raising events must be Consumer-Reference based, not by proxy-object instance.  Wiring and spooling up events becomes complex when it comes to rehydrating instances of the originator.


        Sub Add(item As Object)
        ''' <summary>
        ''' Optional defaults are compiled into each call site, so changing them affects only
        ''' callers that are recompiled.
        ''' </summary>
        Function TryAdd(item As Object, Optional originatingData As Object = Nothing) As Boolean
        ''' <summary>
        ''' Lookup is by key, not by item, so the key type is left as Object.
        ''' </summary>
        Function TryGetItem(key As Object, ByRef value As Object) As Boolean
        Function TryRemove(item As Object, Optional originatingData As Object = Nothing) As Boolean
        Sub Clear()

        ''' <summary>
        ''' Returns the removed item itself, so a consumer can take work off the front in a single
        ''' call.
        ''' </summary>
        Function RemoveFirst() As Object 'Required to implement producer-consumer framework
        Function ToOrderedList(propertyName As String) As IList
    End Interface

    ''' <summary>
    ''' The raise flags can be set by consumers, while SupportsChangeNotification is read-only and
    ''' fixed by the implementation.
    ''' </summary>
    Public Interface IBindingEvents
        Inherits ISACollectionChanged
        Property RaiseCollectionChangedEvents As Boolean
        Property RaiseCollectionChangingEvents As Boolean
        ReadOnly Property SupportsChangeNotification As Boolean

        Event CollectionChanging(sender As Object, e As ISACollectionChangingEventArgs)
    End Interface

    Public Interface IConcurrentBindingCollection
        Inherits IConcurrentCollection, IBindingEvents

#Region " Find "

        ''' <summary>
        ''' The defaults for propertyName and maxCount are part of the contract and are compiled
        ''' into calling code.
        ''' </summary>
        Function FindItems(propertyValue As Object, Optional propertyName As String = "", Optional maxCount As Integer = -1) As IList(Of Object)
        Function FindFirst(propertyValue As Object, Optional propertyName As String = "") As Object

#End Region

    End Interface

End Namespace
