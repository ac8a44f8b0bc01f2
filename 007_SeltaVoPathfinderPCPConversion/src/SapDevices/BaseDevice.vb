' Holds the identity fields common to discovered devices and turns an incoming SapMessage into a
' typed device object. GetNewDevice reads the message's object path and property list, picks
' AxiaRoutingAudioDevice or AxiaRoutingDevice, and records the type name from the last path
' segment. It then calls FillProperties, which copies matching message properties onto the new
' object by reflection. Later updates arrive by name through SetPropertyValueByName and are read
' back through GetPropertyValueByName, which subclasses override and chain back into. Field reads
' and writes here and in BaseRoutingDevice go through one shared reader/writer lock.
Imports System.Threading
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp


Namespace SapDevices
<SapObject()> _
Public MustInherit Class BaseDevice
    Inherits SapObject
    Implements IPcpSapDevice

    ''' <summary>
    ''' Protected so subclasses guard their own fields with the same lock, letting readers run
    ''' concurrently while each write is exclusive.
    ''' </summary>
    Protected m_ThreadLocker As New ReaderWriterLockSlim
    Private m_DeviceType As String
    Private m_DeviceTypeSapName As String
    Private m_DiscoveredDateTime As String
    Private m_Name As String
    Private m_PathId As String
    Private m_ShortId As String

    ''' <summary>
    ''' Exposes the property name text so callers can refer to the PathId property without repeating
    ''' the literal.
    ''' </summary>
    Public Shared sm_PathIdPropertyName As String = "PathId"

    ''' <summary>
    ''' Every property below follows the same pattern. A get takes the read lock, and a set takes
    ''' the write lock. If a lock could not be taken, a get falls back to String.Empty and a set is
    ''' skipped.
    ''' </summary>
    Public Property DeviceType As String Implements IPcpSapDevice.DeviceType
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_DeviceType
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_DeviceType = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property DeviceTypeSapName As String Implements IPcpSapDevice.DeviceTypeSapName
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_DeviceTypeSapName
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_DeviceTypeSapName = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property DiscoveredDateTime As String
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_DiscoveredDateTime
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_DiscoveredDateTime = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property Name As String Implements IPcpSapDevice.Name
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_Name
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_Name = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property PathId As String Implements IPcpSapDevice.PathId
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_PathId
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_PathId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    Public Property ShortId As String Implements IPcpSapDevice.ShortId
        Get
            Dim returnValue As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_ShortId
                m_ThreadLocker.ExitReadLock()
            End If
            Return returnValue
        End Get
        Set(value As String)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_ShortId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The object's SAP identity is its PathId, so changing PathId changes the id this object
    ''' reports.
    ''' </summary>
    Public Overrides ReadOnly Property SapId() As String
        Get
            Return PathId
        End Get
    End Property

    ''' <summary>
    ''' Starts every string field as String.Empty, so the getters do not return Nothing unless a
    ''' setter later assigns Nothing.
    ''' </summary>
    Public Sub New()
        If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
            m_DeviceType = String.Empty
            m_DeviceTypeSapName = String.Empty
            m_DiscoveredDateTime = String.Empty
            m_Name = String.Empty
            m_PathId = String.Empty
            m_ShortId = String.Empty

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the type name or id from the last path segment is empty, or when the
    ''' message has neither flag. Otherwise it returns a new device with its type name set and its
    ''' properties filled.
    ''' </summary>
    Public Shared Function GetNewDevice(ByVal message As SapMessage) As IPcpSapDevice
        Dim returnValue As IPcpSapDevice = Nothing
        ' The device type and id come from the final segment of the message's object path.
        Dim devicePath As IList(Of String) = message.GetEnumeratedObjectPath(False)
        Dim lastObjectPath As String = devicePath.Last
        Dim objectTypeKVP As KeyValuePair(Of String, String) = lastObjectPath.SplitSapObjectId
        Dim hasAudio As Boolean = False
        Dim hasGpios As Boolean = False
        ' Double quotes are stripped before the case-insensitive compare, so a property of
        ' HasAudio="TRUE" also sets the flag.
        For Each propertyString As String In message.PropertyList
            If String.Equals(propertyString.Replace(Chr(34), ""), "HasAudio=True", StringComparison.OrdinalIgnoreCase) Then hasAudio = True
            If String.Equals(propertyString.Replace(Chr(34), ""), "HasGpios=True", StringComparison.OrdinalIgnoreCase) Then hasGpios = True
        Next
        If Not String.IsNullOrEmpty(objectTypeKVP.Key) AndAlso Not String.IsNullOrEmpty(objectTypeKVP.Value) Then
            ' Audio takes precedence over GPIOs. A message with both flags yields
            ' AxiaRoutingAudioDevice.
            If hasAudio Then
                returnValue = New SapDevices.AxiaRoutingAudioDevice()
            ElseIf hasGpios Then
                returnValue = New SapDevices.AxiaRoutingDevice
            End If
            If Not returnValue Is Nothing Then
                ' This is set before FillProperties, so a DeviceTypeSapName entry in the property
                ' list would overwrite it.
                returnValue.DeviceTypeSapName = objectTypeKVP.Key
                FillProperties(returnValue, message.PropertyList)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Each parsed message property is matched to a public property of the device's runtime type
    ''' with the same name. Its string value is converted to that property's type and assigned.
    ''' </summary>
    Public Shared Sub FillProperties(ByRef device As IPcpSapDevice, ByVal propertyList As IList(Of String))
        Dim devicePropertyType As Type = device.GetType()
        Dim messagePropertyList As Dictionary(Of String, SapMessageProperty) = SapMessage.GetPropertyList(propertyList)
        For Each messageProperty As SapMessageProperty In messagePropertyList.Values
            ' GetProperty is used without binding flags, so the name match is case-sensitive.
            ' Properties with no match are ignored.
            Dim pi As System.Reflection.PropertyInfo = devicePropertyType.GetProperty(messageProperty.Name)
            If pi IsNot Nothing Then
                ' If conversion returns Nothing, the property is skipped and the device keeps its
                ' current value.
                Dim o As Object = LwcpMessageProperty.ConvertStringToObject(messageProperty.Value, pi.PropertyType, False)
                If o IsNot Nothing Then
                    ' Read-only properties such as SapId are left untouched even when the name
                    ' matches.
                    If pi.CanWrite Then
                        pi.SetValue(device, o, Nothing)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a list holding PropertyName when the stored value actually changed. It returns an
    ''' empty list for an unchanged value or for a name this class does not own, which lets
    ''' subclasses tell a miss from a hit.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim returnValues As New List(Of String)
        Dim IsDirty As Boolean = False
        ' The value is cleaned before comparing, so a new value that only differs from the stored
        ' one in what CleanString removes counts as no change.
        Dim CleanValue = LwcpMessageProperty.CleanString(value)
        If String.Equals(PropertyName, "DeviceType", StringComparison.OrdinalIgnoreCase) Then
            ' Assigns only on a real change, so repeated updates with the same value produce no
            ' dirty report.
            If Not DeviceType = CleanValue Then
                DeviceType = CleanValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "DeviceTypeSapName", StringComparison.OrdinalIgnoreCase) Then
            If Not DeviceTypeSapName = CleanValue Then
                DeviceTypeSapName = CleanValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "DiscoveredDateTime", StringComparison.OrdinalIgnoreCase) Then
            If Not DiscoveredDateTime = CleanValue Then
                DiscoveredDateTime = CleanValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
            If Not Name = CleanValue Then
                Name = CleanValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "PathId", StringComparison.OrdinalIgnoreCase) Then
            If Not PathId = CleanValue Then
                PathId = CleanValue
                IsDirty = True
            End If
        ElseIf String.Equals(PropertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then
            If Not ShortId = CleanValue Then
                ShortId = CleanValue
                IsDirty = True
            End If
        End If
        ' The name is returned as the caller passed it, not in the property's own casing.
        If IsDirty Then returnValues.Add(PropertyName)
        Return returnValues
    End Function

    ''' <summary>
    ''' Matches names case-insensitively against this class's properties and the FriendlyName
    ''' property name. Anything unresolved goes to the base lookup.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim returnValue As Object = Nothing
        If String.Equals(propertyName, "DeviceType", StringComparison.OrdinalIgnoreCase) Then
            returnValue = DeviceType
        ElseIf String.Equals(propertyName, "DeviceTypeSapName", StringComparison.OrdinalIgnoreCase) Then
            returnValue = DeviceTypeSapName
        ElseIf String.Equals(propertyName, "DiscoveredDateTime", StringComparison.OrdinalIgnoreCase) Then
            returnValue = DiscoveredDateTime
        ElseIf String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
            returnValue = Name
        ElseIf String.Equals(propertyName, "PathId", StringComparison.OrdinalIgnoreCase) Then
            returnValue = PathId
        ElseIf String.Equals(propertyName, "ShortId", StringComparison.OrdinalIgnoreCase) Then
            returnValue = ShortId
        ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            returnValue = FriendlyName
        End If

        ' Also reached when a matched property holds Nothing, in which case the base lookup gets a
        ' chance to supply a value.
        If returnValue Is Nothing Then returnValue = GetBasePropertyValueByName(propertyName)
        Return returnValue
    End Function

End Class
End Namespace
