' Gives subclasses PropertyChanged and PropertyChanging events, with setters calling Assign. Each
' Assign overload forwards to a PropertyChangeNotifier that is built lazily from this instance and
' the extended-arguments flag. The notifier is not serialized, so after deserialization it is
' Nothing until the next call to Notifier rebuilds it.
Imports System.ComponentModel

Namespace ComponentModel

<Serializable()> _
Public MustInherit Class NotifyingClassBase
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements System.ComponentModel.INotifyPropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    <NonSerialized>
    Private m_Notifier As PropertyChangeNotifier

    ''' <summary>
    ''' Defaults to True, and only the Boolean constructor changes it.
    ''' </summary>
    Private ReadOnly m_UseExtendedEventArgs As Boolean = True

    Protected ReadOnly Property Notifier() As PropertyChangeNotifier
        Get
            ' The outer check skips the synchronized call once the notifier exists.
            If m_Notifier Is Nothing Then InitializeNotifier()
            Return m_Notifier
        End Get
    End Property

    ''' <summary>
    ''' Synchronized locks the instance. The inner recheck means two threads that both pass the
    ''' outer check still create only one notifier.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)> _
    Private Sub InitializeNotifier()
        If m_Notifier Is Nothing Then
            m_Notifier = New PropertyChangeNotifier(Me, m_UseExtendedEventArgs)
        End If
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal useExtendedEventArgs As Boolean)
        Me.m_UseExtendedEventArgs = useExtendedEventArgs
    End Sub

    ''' <summary>
    ''' ByRef lets the notifier write the caller's backing field directly.
    ''' </summary>
    Protected Function [Assign](Of TProperty)(ByVal expression As System.Linq.Expressions.Expression(Of Func(Of TProperty)), ByRef targetProperty As TProperty, ByVal newValue As TProperty) As AssignmentResult
        Return Me.Notifier.Assign(expression, targetProperty, newValue)
    End Function

    ''' <summary>
    ''' This overload stores the new value behind a WeakReference field.
    ''' </summary>
    Protected Function [Assign](Of TProperty)(ByVal expression As System.Linq.Expressions.Expression(Of Func(Of TProperty)), ByRef targetProperty As WeakReference, ByVal newValue As TProperty) As AssignmentResult
        Return Me.Notifier.Assign(expression, targetProperty, newValue)
    End Function

    Protected Function [Assign](Of TProperty)(ByVal propertyName As String, ByRef targetProperty As TProperty, ByVal newValue As TProperty) As AssignmentResult
        Return Me.Notifier.Assign(propertyName, targetProperty, newValue)
    End Function

    Protected Function [Assign](Of TProperty)(ByVal propertyName As String, ByRef targetProperty As WeakReference, ByVal newValue As TProperty) As AssignmentResult
        Return Me.Notifier.Assign(propertyName, targetProperty, newValue)
    End Function

End Class

End Namespace
