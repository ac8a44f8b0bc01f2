' Describes a proposed list change before it happens and lets handlers veto it. The raiser builds
' an instance and passes it to handlers, then reads Cancelled afterwards; a handler vetoes by
' calling Cancel. Cancelled starts False and nothing here resets it, so one cancelling handler
' fixes the outcome for all later handlers. The proposed value is set at construction and only
' readable afterwards.
Imports System.ComponentModel
Imports SeltaVo.ComponentModel

Namespace Collections.Concurrent
    Public Class ConcurrentCollectionChangingEventArgs
        Inherits EventArgs
        Implements IConcurrentCollectionChangingEventArgs

        ''' <summary>
        ''' Only Cancel sets this to True; being protected, subclasses can also change it.
        ''' </summary>
        Protected m_Cancelled As Boolean
        Protected m_ProposedItemValue As Object

        Public Property ListChangingType As ListChangingType Implements IConcurrentCollectionChangingEventArgs.ListChangingType
        Public Property ChangingItem As Object Implements IConcurrentCollectionChangingEventArgs.ChangingItem
        Public Property PropertyDescriptor As PropertyDescriptor Implements IConcurrentCollectionChangingEventArgs.PropertyDescriptor

        Public ReadOnly Property ProposedValue As Object Implements IConcurrentCollectionChangingEventArgs.ProposedValue
            Get
                Return m_ProposedItemValue
            End Get
        End Property

        Public ReadOnly Property Cancelled As Boolean Implements IConcurrentCollectionChangingEventArgs.Cancelled
            Get
                Return m_Cancelled
            End Get
        End Property

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor)
            Me.New(listChangingType, Nothing, propertyDescriptor, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As Object)
            Me.New(listChangingType, Nothing, propertyDescriptor, proposedValue)
        End Sub

        ''' <summary>
        ''' For item-level changes with no descriptor or proposed value; both stay Nothing.
        ''' </summary>
        Public Sub New(ByVal listChangingType As ListChangingType, ByVal changingItem As Object)
            Me.New(listChangingType, changingItem, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal changingItem As Object, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As Object)
            Me.ListChangingType = listChangingType
            Me.ChangingItem = changingItem
            Me.PropertyDescriptor = propertyDescriptor
            m_Cancelled = False
            m_ProposedItemValue = proposedValue
        End Sub

        ''' <summary>
        ''' Calling it again leaves Cancelled True; no public member of this class clears it.
        ''' </summary>
        Public Sub Cancel() Implements IConcurrentCollectionChangingEventArgs.Cancel
            m_Cancelled = True
        End Sub
    End Class
End Namespace
