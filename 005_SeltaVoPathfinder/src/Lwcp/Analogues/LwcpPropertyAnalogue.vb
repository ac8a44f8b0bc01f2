Imports System.Threading
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Threading
Imports SeltaVo.ComponentModel

Namespace Lwcp.Analogues
  ''' <summary>
  ''' lwcp Platform Object Analog for Lower Window Compliance Protocol.
  ''' </summary>
  <SapObject()>
  Partial Public Class LwcpPropertyAnalogue
    Implements ILwcpMessageProperty
    Implements IThreadsafeBubblingNotifier

#Region "Private Members"
    ''' <summary>
    ''' threadLocker for lock object.
    ''' </summary>
    ''' <remarks>This object it how we will lock the class when accessing the DataMembers in multiple threads. 
    ''' The object can be locked by calling ThreadLocker.EnterReadLock or ThreadLocker.EnterWriteLock().
    ''' It must be unlocked with a corresponding call to ThreadLocker.ExitReadLock or ThreadLocker.ExitWriteLock()</remarks>
    Private m_Threadlocker As New ReaderWriterLockSlim

    Private m_PropertyName As String
    Private m_PropertyValue As String
    Private m_PropertyHelp As String
    Private m_PropertySyntaxType As String
    Private m_PropertyReadWriteAbility As String
    Private m_LastUpdated As DateTimeOffset
    Private m_Verified As Boolean

#End Region ' Private Members

#Region "Logging"
    ''' <summary>
    ''' Logger
    ''' </summary>
    Private Shared m_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpPropertyAnalogue).FullName)

#End Region

#Region "Constructors"

    Public Sub New()
      ' A timeout of -1 waits with no limit, so this only returns False if the lock refuses entry.
      ' The defaults are written under the write lock so later readers that take the read lock see
      ' them.
      If m_Threadlocker.TryEnterWriteLock(-1) Then
        Try
          m_PropertyName = String.Empty
          m_PropertyValue = String.Empty
          m_PropertyHelp = String.Empty
          m_PropertySyntaxType = String.Empty
          m_PropertyReadWriteAbility = String.Empty
          ' Until something changes it, LastUpdated reports DateTimeOffset.MinValue.
          m_LastUpdated = DateTimeOffset.MinValue
          m_Verified = False
        Finally
          m_Threadlocker.ExitWriteLock()
        End Try
      End If
    End Sub

    Public Sub New(ByVal propertyName As String)
      ' This must run first so the defaults exist before Name is assigned.
      Me.New
      Me.Name = propertyName
    End Sub
#End Region ' Constructors
    ''' <summary>
    ''' Sets verified to True.
    ''' </summary>
    Public Sub Verify()
      ' Only the write lock is taken here and no change event is raised. Nothing in this class
      ' sets the flag back to False after construction.
      Me.ThreadLocker.TryDuringWriteLock(Sub() m_Verified = True)
    End Sub
    Public Overrides Function ToString() As String
      Return LwcpMessageProperty.ToString(Me, False)
    End Function

#Region " IThreadsafeBubblingNotifier "

    ''' <summary>
    ''' Threadlocker
    ''' </summary>
    Public ReadOnly Property ThreadLocker As ReaderWriterLockSlim Implements IThreadsafeBubblingNotifier.ThreadLocker
      Get
        Return m_Threadlocker
      End Get
    End Property

    ''' <summary>
    ''' SapObject Id 
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> <SapObjectId()> _
    Public Property Name As String Implements ILwcpMessageProperty.Name
      Get
        Dim result As String = String.Empty
        ' The starting value is what the getter returns if TryDuringReadLock leaves result
        ' unassigned.
        Me.ThreadLocker.TryDuringReadLock(Function() m_PropertyName, result)
        Return result
      End Get
      Set(ByVal v As String)
        Me.SetProperty(Function() Me.Name, Function() m_PropertyName, v)
      End Set
    End Property
    ''' <summary>
    ''' The value...
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public Property Value As String Implements ILwcpMessageProperty.Value
      Get
        Dim result As String = String.Empty
        Me.ThreadLocker.TryDuringReadLock(Function() m_PropertyValue, result)
        Return result
      End Get
      Set(ByVal v As String)
        Me.SetProperty(Function() Me.Value, Function() m_PropertyValue, v)
      End Set
    End Property

    ''' <summary>
    ''' The Help Text associated with the property
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public Property PropertyHelp As String
      Get
        Dim result As String = String.Empty
        Me.ThreadLocker.TryDuringReadLock(Function() m_PropertyHelp, result)
        Return result
      End Get
      Set(ByVal v As String)
        ' The first lambda names the public property and the second its backing field. If either
        ' is renamed, the pair must still match.
        Me.SetProperty(Function() Me.PropertyHelp, Function() m_PropertyHelp, v)
      End Set
    End Property

    ''' <summary>
    ''' The Syntax Type associated with the property
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public Property PropertySyntaxType As String
      Get
        Dim result As String = String.Empty
        Me.ThreadLocker.TryDuringReadLock(Function() m_PropertySyntaxType, result)
        Return result
      End Get
      Set(ByVal v As String)
        ' The property lambda and field lambda must refer to the same member, as in PropertyHelp.
        Me.SetProperty(Function() Me.PropertySyntaxType, Function() m_PropertySyntaxType, v)
      End Set
    End Property

    ''' <summary>
    ''' The Read/Write Ability associated with the property
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public Property PropertyReadWriteAbility As String
      Get
        Dim result As String = String.Empty
        Me.ThreadLocker.TryDuringReadLock(Function() m_PropertyReadWriteAbility, result)
        Return result
      End Get
      Set(ByVal v As String)
        ' The property lambda and field lambda must refer to the same member, as in PropertyHelp.
        Me.SetProperty(Function() Me.PropertyReadWriteAbility, Function() m_PropertyReadWriteAbility, v)
      End Set
    End Property

    ''' <summary>
    ''' LastUpdated
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public ReadOnly Property LastUpdated As DateTimeOffset
      Get
        ' An unassigned DateTimeOffset equals DateTimeOffset.MinValue, the same value the
        ' constructor stores. A failed read therefore looks like "never updated".
        Dim result As DateTimeOffset
        Me.ThreadLocker.TryDuringReadLock(Function() m_LastUpdated, result)
        Return result
      End Get
    End Property

    ''' <summary>
    ''' Verified
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")> _
    Public ReadOnly Property Verified As Boolean
      Get
        ' An unassigned Boolean is False, so a failed read reports the property as not verified.
        Dim result As Boolean
        Me.ThreadLocker.TryDuringReadLock(Function() m_Verified, result)
        Return result
      End Get
    End Property

#Region "Events"

    ''' <summary>
    ''' Raised prior to the setting the property's value
    ''' </summary>
    Public Event PropertyChanging(ByVal sender As Object, ByVal e As IPropertyChangingEventArgs) Implements INotifyPropertyChanging.PropertyChanging


    ''' <summary>
    ''' Raised after the property was set to a new value.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As IPropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Raised by a member when it wants to know if a change is about occur.
    ''' This event bubbles up through the object hierarchy to the root object.
    ''' For instance a Property value wants to change. The Property Raises this event. Its owning Then raises the event passing itself As the sender.
    ''' And so on up the chain.
    ''' </summary>
    Public Event BubblePropertyChanging(ByVal sender As Object, ByVal e As IBubblePropertyChangingEventArgs) Implements IBubbleNotifyPropertyChanging.BubblePropertyChanging


    ''' <summary>
    ''' Raised by a member when it wants to announce that is has changed.
    ''' This event bubbles up through the object hierarchy to the root object.
    ''' </summary>
    Public Event BubblePropertyChanged(ByVal sender As Object, ByVal e As IBubblePropertyChangedEventArgs) Implements IBubbleNotifyPropertyChanged.BubblePropertyChanged


    ''' <summary>
    ''' Raises the PropertyChanging event.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanging(ByVal e As IPropertyChangingEventArgs)
      ' Handlers run one after another on the thread that calls this method. With no subscribers,
      ' RaiseEvent does nothing.
      RaiseEvent PropertyChanging(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the PropertyChanged event.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As IPropertyChangedEventArgs)
      RaiseEvent PropertyChanged(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the BubblePropertyChanging event.
    ''' </summary>
    Protected Overridable Sub OnBubblePropertyChanging(ByVal e As IBubblePropertyChangingEventArgs)
      ' The sender is always this object. Each level of the hierarchy re-raises with itself as
      ' sender, so a handler sees the nearest child, not the origin.
      RaiseEvent BubblePropertyChanging(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the BubblePropertyChanged event.
    ''' </summary>
    Protected Overridable Sub OnBubblePropertyChanged(ByVal e As IBubblePropertyChangedEventArgs)
      RaiseEvent BubblePropertyChanged(Me, e)
    End Sub

#End Region ' Events

#End Region ' IThreadsafeBubblingNotifier

  End Class
End Namespace
