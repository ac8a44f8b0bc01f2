' Carries a typed proposed value for a collection-changing notification. Every constructor chains
' into the four-argument one. That constructor passes the value to the base class as Object and
' also stores it in its own typed field, so both ProposedValue properties start out with the same
' value. When a constructor omits the value, it passes Nothing, which becomes the default of
' TProperty.
Imports System.ComponentModel
Imports SeltaVo.ComponentModel

Namespace Collections.Concurrent
    Public Class BubblingCollectionChangingEventArgs(Of TProperty)
        Inherits ConcurrentCollectionChangingEventArgs

        Protected m_ProposedValue As TProperty

        ''' <summary>
        ''' Shadows rather than overrides, so code holding the base type still reads the
        ''' Object-typed base property.
        ''' </summary>
        Public Shadows ReadOnly Property ProposedValue As TProperty
            Get
                Return m_ProposedValue
            End Get
        End Property

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor)
            Me.New(listChangingType, Nothing, propertyDescriptor, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As TProperty)
            Me.New(listChangingType, Nothing, propertyDescriptor, proposedValue)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal changingItem As Object)
            Me.New(listChangingType, changingItem, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal changingItem As Object, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As TProperty)
            MyBase.New(listChangingType, changingItem, propertyDescriptor, proposedValue)
            m_ProposedValue = proposedValue
        End Sub
    End Class
End Namespace
