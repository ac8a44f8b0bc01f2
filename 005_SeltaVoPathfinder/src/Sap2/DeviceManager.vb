Imports System.Threading
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2
''' <summary>
''' Main container for all devices the core will possibly open. Encapsulates methods to build and manipulate device trees.
''' </summary>
''' <remarks>Object List stay listed in load order.</remarks>
<SapObject("Devices", False, False, False),
SapSubObjectList(GetType(DeviceManagement.IDevice))>
Public Class DeviceManager
    Inherits Sap2.SapObjectList(Of DeviceManagement.IDevice)
    Implements IManager


    ''' <summary>
    ''' Describes whether the cores underlying device trees are all connected and tuning.
    ''' </summary>
    ''' <remarks>When set to true devices try to reestablish individual SapRedirectors everywhere. When set to false all redirectors are stopped.</remarks>
    Public Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs) Implements IManager.ReadyStateChanged
    ''' <summary>
    ''' Guarded by m_ThreadLocker, which also guards m_LastStarted.
    ''' </summary>
    Private m_Ready As Boolean
    Dim m_ThreadLocker As New ReaderWriterLockSlim
    Public Overridable Property Ready As Boolean Implements IManager.Ready
        Get
            Dim result = False
            ' An infinite timeout waits until the lock is free, so the False default is only a
            ' starting value.
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) = True Then
                result = m_Ready
                m_ThreadLocker.ExitReadLock()
            End If
            Return result
        End Get
        Set(value As Boolean)
            Dim changed As Boolean = False
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) = True Then
                If (m_Ready <> value) Then : m_Ready = value : changed = True
                End If
                m_ThreadLocker.ExitWriteLock()
                ' The event is raised after ExitWriteLock, so a handler that reads Ready does not
                ' reenter the lock. Only a real change of value raises it.
                If changed = True Then
                    OnReadyStateChanged(New ReadyStateChangedEventArgs(value))
                    OnSapObjectPropertyChanged(sm_AllServicesLoaded_PropertyName)
                End If
            End If
        End Set
    End Property
    Public Shared sm_Ping_PropertyName As String = "Ping"
    Public Shared sm_AllServicesLoaded_PropertyName As String = "AllServicesLoaded"

    ''' <summary>
    ''' Answers the keep-alive that clients and cluster nodes send to Devices#0.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
    Public ReadOnly Property Ping As String
        Get
            Return "Pong"
        End Get
    End Property

    ''' <summary>
    ''' True once the devices' services are all loaded, that is while the manager is Ready.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
    Public ReadOnly Property AllServicesLoaded As Boolean
        Get
            Return Ready
        End Get
    End Property

    Public Shared sm_LastStarted_PropertyName As String = "LastStarted"
    Private m_LastStarted As DateTimeOffset
    ReadOnly Property LastStarted As DateTimeOffset
        Get
            Dim result As DateTimeOffset = DateTimeOffset.MinValue
            ' Reads under the same lock as Ready.
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) = True Then
                result = m_LastStarted
                m_ThreadLocker.ExitReadLock()
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' There can be only one DeviceManagerobject, so the SAP-ID of it is always "0".
    ''' </summary>
    Public Overrides ReadOnly Property SapId As String
        Get
            Return "0"
        End Get
    End Property

    Protected Sub OnReadyStateChanged(e As ReadyStateChangedEventArgs)
        RaiseEvent ReadyStateChanged(Me, e)
    End Sub


    ''' <summary>
    ''' The manager starts ready, so a first set to True raises no event. LastStarted is taken at
    ''' construction.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)
        m_Ready = True
        m_LastStarted = DateTimeOffset.Now
    End Sub
    Public Overrides Function GetSapObjectName() As String
        Return "Devices"
    End Function

    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim propertyChanged As Boolean = False
        Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)
        Dim returnValue As New List(Of String)

        If propertyChanged = True Then : returnValue.Add(PropertyName) : End If

        Return returnValue
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim returnValue As Object = Nothing

        ' Matching ignores case. A boxed DateTimeOffset is never Nothing, so the base lookup below
        ' runs only for other names.
        If String.Equals(propertyName, sm_LastStarted_PropertyName, StringComparison.OrdinalIgnoreCase) = True Then
            returnValue = Me.LastStarted
        ElseIf String.Equals(propertyName, sm_Ping_PropertyName, StringComparison.OrdinalIgnoreCase) = True Then
            returnValue = Me.Ping
        ElseIf String.Equals(propertyName, sm_AllServicesLoaded_PropertyName, StringComparison.OrdinalIgnoreCase) = True Then
            returnValue = Me.AllServicesLoaded
        End If

        If returnValue Is Nothing Then
            returnValue = MyBase.GetPropertyValueByName(propertyName)
        End If
        Return returnValue
    End Function
End Class
End Namespace
