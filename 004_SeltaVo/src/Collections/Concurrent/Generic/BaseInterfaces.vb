Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Indexed

Namespace Collections.Concurrent.Generic

    'Dynamic Proxy component

    Public Interface IConcurrentCollection(Of T)
        Inherits IEnumerable(Of T)
        'The currently enumerated item must be known to effect changes
        'Changing the properties on the currently enumerated item must cause no exception
        'Enumerable collection must support having the CollectionChanged event raised in multi-threaded scenarios.
        ' Raising events must be Consumer-Reference based, not by proxy-object instance.  Wiring and spooling up events becomes complex when it comes to rehydrating instances of the originator.


        Sub Add(item As T)
        ''' <summary>
        ''' Mirrors the non-generic TryAdd. originatingData stays Object, so callers can attach
        ''' context of any type.
        ''' </summary>
        Function TryAdd(item As T, Optional originatingData As Object = Nothing) As Boolean
        ''' <summary>
        ''' The key is Object, not T, so items can be found by a key value rather than by the item
        ''' itself.
        ''' </summary>
        Function TryGetItem(key As Object, ByRef value As T) As Boolean
        Sub Clear()
        Function TryRemove(item As T, Optional originatingData As Object = Nothing) As Boolean
        Function ToArray() As T()

        Function RemoveFirst() As T 'Required to implement producer-consumer framework
        Function ToOrderedList(propertyName As String) As IList(Of T)
    End Interface

    Public Interface IConcurrentBindingCollection(Of T)
        Inherits IConcurrentCollection(Of T), IBindingEvents


#Region " Find "

        ''' <summary>
        ''' Only the result type differs from the non-generic version; the search arguments stay
        ''' Object.
        ''' </summary>
        Function FindItems(propertyValue As Object, Optional propertyName As String = "", Optional maxCount As Integer = -1) As IList(Of T)
        Function FindFirst(propertyValue As Object, Optional propertyName As String = "") As T

#End Region

    End Interface

End Namespace
