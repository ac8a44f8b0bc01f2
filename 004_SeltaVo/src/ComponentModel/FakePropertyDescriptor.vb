' Supplies a name-only property descriptor, helpers that turn list change notifications into
' per-property change arguments, and arguments for a pending list change. Both helpers build a
' property name of the form "index." followed by the descriptor's name when there is one.
' ListChangingEventArgs stores the change type, position, descriptor and proposed value, and its
' Cancel method sets a flag that readers see through Cancelled. The generic subclass keeps a typed
' copy of the proposed value alongside the untyped one held by the base.
Imports System.ComponentModel

Namespace ComponentModel

    ''' <summary>
    ''' A descriptor that carries only a name: it reads as Nothing, reports read-only and never
    ''' serializable, and uses Object for both its component and property types.
    ''' </summary>
    Public Class FakePropertyDescriptor
        Inherits PropertyDescriptor

        Public Sub New(ByVal propertyName As String)
            ' An empty attribute array means the descriptor carries no attributes.
            MyBase.New(propertyName, New Attribute() {})
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides ReadOnly Property ComponentType As System.Type
            Get
                Return GetType(Object)
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return Nothing
        End Function

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As System.Type
            Get
                Return GetType(Object)
            End Get
        End Property

        ''' <summary>
        ''' ResetValue and SetValue do nothing, which matches IsReadOnly True and CanResetValue
        ''' False.
        ''' </summary>
        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function

    End Class

    Public Module ListChangedEventArgsExtensions
        ''' <summary>
        ''' Example: NewIndex 3 with a descriptor named Title gives "3.Title", and with no
        ''' descriptor gives "3.". The replaced and current values are passed through unchanged, in
        ''' that order.
        ''' </summary>
        Public Function ConvertToPropertyChanged(Of T As Class)(ByVal e As System.ComponentModel.ListChangedEventArgs, replacedValue As T, currentValue As T) As PropertyChangedEventArgs(Of T)
            Dim index = String.Format("{0}.", e.NewIndex)
            If e.PropertyDescriptor IsNot Nothing Then index += e.PropertyDescriptor.Name
            Return New PropertyChangedEventArgs(Of T)(index, replacedValue, currentValue)
        End Function
    End Module

    Public Module ListChangingEventArgsExtensions
        ''' <summary>
        ''' Same naming as ConvertToPropertyChanging's sibling above, but from e.Index. An args
        ''' object built without an index yields "-1.".
        ''' </summary>
        Public Function ConvertToPropertyChanging(Of T As Class)(ByVal e As IListChangingEventArgs, currentValue As T, proposedValue As T) As PropertyChangingEventArgs(Of T)
            Dim index = String.Format("{0}.", e.Index)
            If e.PropertyDescriptor IsNot Nothing Then index += e.PropertyDescriptor.Name
            Return New PropertyChangingEventArgs(Of T)(index, currentValue, proposedValue)
        End Function
    End Module

    Public Class ListChangingEventArgs
        Inherits EventArgs
        Implements IListChangingEventArgs

        ''' <summary>
        ''' Starts False and only Cancel sets it; nothing sets it back to False.
        ''' </summary>
        Protected m_Cancelled As Boolean
        ''' <summary>
        ''' Untyped proposed value, returned by ProposedValue and through the interface.
        ''' </summary>
        Protected ab As Object

        Property ListChangingType As ListChangingType Implements IListChangingEventArgs.ListChangingType
        Property Index As Integer Implements IListChangingEventArgs.Index
        Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor Implements IListChangingEventArgs.PropertyDescriptor
        ReadOnly Property ProposedValue As Object Implements IListChangingEventArgs.ProposedValue
            Get
                Return ab
            End Get
        End Property
        ReadOnly Property Cancelled As Boolean
            Get
                Return m_Cancelled
            End Get
        End Property

        ''' <summary>
        ''' Every shorter constructor chains to the four-argument one, using -1 when no index is
        ''' given and Nothing when no descriptor or value is given.
        ''' </summary>
        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor)
            Me.New(listChangingType, -1, propertyDescriptor, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As Object)
            Me.New(listChangingType, -1, propertyDescriptor, proposedValue)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal index As Integer)
            Me.New(listChangingType, index, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal index As Integer, ByVal propertyDescriptor As PropertyDescriptor, proposedValue As Object)
            Me.ListChangingType = listChangingType
            Me.Index = index
            Me.PropertyDescriptor = propertyDescriptor
            Me.m_Cancelled = False
            Me.ab = proposedValue
        End Sub

        ''' <summary>
        ''' One-way: after this call, Cancelled stays True for this instance.
        ''' </summary>
        Public Sub Cancel() Implements IListChangingEventArgs.Cancel
            Me.m_Cancelled = True
        End Sub

    End Class

    Public Class ListChangingEventArgs(Of TProperty)
        Inherits ListChangingEventArgs

        ''' <summary>
        ''' Typed copy of the same value the base stores in ab.
        ''' </summary>
        Protected m_ProposedValue As TProperty

        Public Sub New(ByVal ListChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor)
            ' Nothing passed as TProperty becomes its default value, so for Integer both copies
            ' hold 0 rather than Nothing.
            Me.New(ListChangingType, -1, propertyDescriptor, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal propertyDescriptor As PropertyDescriptor, ByVal proposedValue As TProperty)
            Me.New(listChangingType, -1, propertyDescriptor, proposedValue)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal index As Integer)
            Me.New(listChangingType, index, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal listChangingType As ListChangingType, ByVal index As Integer, ByVal propertyDescriptor As PropertyDescriptor, proposedValue As TProperty)
            MyBase.New(listChangingType, index, propertyDescriptor, proposedValue)
            Me.m_ProposedValue = proposedValue
        End Sub

        ''' <summary>
        ''' This hides the base ProposedValue. Callers holding the base type or the interface get
        ''' the Object copy, and callers holding this type get the typed copy.
        ''' </summary>
        ReadOnly Property ProposedValue() As TProperty
            Get
                Return Me.m_ProposedValue
            End Get
        End Property

    End Class

End Namespace
