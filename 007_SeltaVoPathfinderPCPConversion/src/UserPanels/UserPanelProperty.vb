' Holds one named string value inside a UserControl's Properties list, with its own
' ReaderWriterLockSlim around its fields. Changing Value raises the SapObject property-changed
' notification and PanelControlChanged carrying this property's Name and no control, which the
' owning UserControl re-raises under its own identity. OriginatingValue keeps the value given to
' the two-argument constructor and has no setter. FromXmlElement builds one from an element's tag
' and text, and the ByName overrides expose Name and Value to generic Sap property access.
Imports System.Threading
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Core

Namespace UserPanels
    ''' <summary>
    ''' A generic user panel property object.
    ''' </summary>
    ''' <remarks></remarks>
    <SapObjectAttribute()> _
    Public Class UserPanelProperty
        Inherits SapObject

        ''' <summary>
        ''' Guards m_Name, m_Value and m_OriginatingValue; it uses the default no-recursion policy,
        ''' and every wait is unbounded.
        ''' </summary>
        Private m_ThreadLocker As New ReaderWriterLockSlim

        Private m_Name As String
        ''' <summary>
        ''' The name/key of this property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute()> _
        Public Property Name() As String
            Get
                Dim ret As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(ByVal value As String)
                Dim update As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' VB equality treats Nothing and "" as equal, so that swap is not a change.
                    If Not m_Name = value Then
                        m_Name = value
                        update = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' A rename raises only the SapObject notification, not PanelControlChanged, so the
                ' owning control does not relay renames. SapId and lookups by name do follow the
                ' new Name.
                If update Then
                    Call OnSapObjectPropertyChanged("Name", Nothing)
                End If
            End Set
        End Property
        Private m_Value As String

        ''' <summary>
        ''' The value of this property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <SapPropertyAttribute()> _
        Public Property Value() As String
            Get
                Dim ret As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Value
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(ByVal value As String)
                Dim update As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not m_Value = value Then
                        m_Value = value
                        update = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' Events fire after the write lock is released because reading Name for the args
                ' takes the read lock, which a no-recursion lock refuses while this thread holds
                ' the write lock. The args carry Nothing as the control;
                ' UserControl.ControlPropertyChanged supplies it.
                If update Then
                    Call OnSapObjectPropertyChanged("Value", Nothing)
                    Call OnPanelControlChanged(New PanelControlChangedEventArgs(Nothing, Nothing, Name))
                End If
            End Set
        End Property
        ''' <summary>
        ''' Written only by the constructors, so it records the first value and never tracks later
        ''' Value changes.
        ''' </summary>
        Private m_OriginatingValue As String

        ''' <summary>
        ''' The originating value that this property was created with.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property OriginatingValue() As String
            Get
                Return m_OriginatingValue
            End Get
        End Property

        ''' <summary>
        ''' The Id of this user panel property group.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SapId() As String
            Get
                ' A property is identified by its Name, matching how UserControl looks properties
                ' up.
                Return Name
            End Get
        End Property

        Public Event PanelControlChanged As EventHandler(Of PanelControlChangedEventArgs)

        Private Sub OnPanelControlChanged(ByVal e As PanelControlChangedEventArgs)
            RaiseEvent PanelControlChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Creates a new empty user panel property.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Starts all three fields as String.Empty, so a property built this way has an empty
            ' OriginatingValue.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Name = String.Empty
                m_Value = String.Empty
                m_OriginatingValue = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Creates a new user panel property.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal name As String, ByVal value As String)
            ' The parameterless constructor runs first to set empty defaults, and then the given
            ' value is stored as both Value and OriginatingValue. No change events are raised
            ' here.
            Me.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Name = name
                m_Value = value
                m_OriginatingValue = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Given a xml element, create a user panel property.
        ''' </summary>
        ''' <param name="element"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromXmlElement(ByVal element As Xml.XmlElement) As UserPanelProperty
            ' Element.Name is the qualified tag, and InnerText joins all descendant text, so
            ' nested markup flattens. For example, <Color>Red</Color> gives Name "Color" with
            ' Value and OriginatingValue "Red".
            Dim ret As New UserPanelProperty(element.Name, element.InnerText)
            Return ret
        End Function

        ''' <summary>
        ''' Base implementation of SetPropertyValueByName() Do not call from overriding code.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim modifiedProperties As New List(Of String)
            Dim update As Boolean = False
            ' The incoming value is passed through CleanString before it is compared with the
            ' current value or stored.
            Dim stringValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                If Name <> stringValue Then
                    Name = stringValue
                    update = True
                End If
            ElseIf String.Equals(PropertyName, "Value", StringComparison.OrdinalIgnoreCase) Then
                ' Going through the Value setter means a real change also raises
                ' PanelControlChanged, which the owning control relays.
                If Me.Value <> stringValue Then
                    Me.Value = stringValue
                    update = True
                End If
            End If

            ' The returned list holds the caller's spelling of the property name, and only if
            ' something changed. Unknown names return an empty list.
            If update Then
                modifiedProperties.Add(PropertyName)
            End If
            Return modifiedProperties
        End Function

        ''' <summary>
        ''' Base implementation of GetPropertyValueByName() Do not call from overriding code.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim ret As Object = Nothing

            If String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                ret = Name
            ElseIf String.Equals(propertyName, "Value", StringComparison.OrdinalIgnoreCase) Then
                ret = Value
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FriendlyName
            End If
            ' The base lookup runs when no name matched or when the matched field holds Nothing.
            If ret Is Nothing Then
                ret = MyBase.GetBasePropertyValueByName(propertyName)
            End If
            Return ret
        End Function
    End Class
End Namespace
