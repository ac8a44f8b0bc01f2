' Records a completed list change: the change kind, the affected item and a property descriptor,
' all settable through the interface. The two shorter constructors pass Nothing for whichever of
' item or descriptor they omit, so consumers must expect either one to be Nothing.
Imports System.ComponentModel

Namespace Collections.Concurrent
    Public Class ConcurrentCollectionChangedEventArgs
        Inherits EventArgs
        Implements IConcurrentCollectionChangedEventArgs

        Public Property ListChangedType As ListChangedType Implements IConcurrentCollectionChangedEventArgs.ListChangedType
        Public Property ChangedItem As Object Implements IConcurrentCollectionChangedEventArgs.ChangedItem
        Public Property PropertyDescriptor As PropertyDescriptor Implements IConcurrentCollectionChangedEventArgs.PropertyDescriptor

        Public Sub New(ByVal listChangedType As ListChangedType, ByVal propertyDescriptor As PropertyDescriptor)
            Me.New(listChangedType, Nothing, propertyDescriptor)
        End Sub

        Public Sub New(ByVal listChangedType As ListChangedType, ByVal changedItem As Object)
            Me.New(listChangedType, changedItem, Nothing)
        End Sub

        ''' <summary>
        ''' Plain assignment with no checks, so any argument may be Nothing.
        ''' </summary>
        Public Sub New(ByVal listChangedType As ListChangedType, ByVal changedItem As Object, ByVal propertyDescriptor As PropertyDescriptor)
            Me.ListChangedType = listChangedType
            Me.ChangedItem = changedItem
            Me.PropertyDescriptor = propertyDescriptor
        End Sub
    End Class
End Namespace
