' Represents a GPI source element: it adds a command string to the pin handling inherited from
' Gpio and always reports the GPI source device type. Attribute codes map to property names
' through two case-insensitive dictionaries built once in the shared constructor.
' SetPropertyValueByName and GetPropertyValueByName translate by-name access onto Command, the
' inherited PinStates and PortId, with reads falling back to the base class. Text formatting is
' delegated to the Gpio formatter under the GPI element name.
Imports NLog
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements

  <SapObject>
  Public Class Gpi
    Inherits Gpio
    Implements IDeviceSource

#Region "STATIC REGION"
    Private Shared m_Logger As Logger = LogManager.GetLogger(GetType(Gpi).FullName)
    Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)
    Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)
#End Region

#Region "PROPERTIES"

    ''' <summary>
    ''' The DeviceIoType as far as it is concerned with breaking away
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
    Public ReadOnly Property DeviceIoType As DeviceIoTypes Implements IDeviceSource.DeviceIoType
      Get
        ' This value is fixed for every instance, unlike Dst, which derives its type from its port
        ' data.
        Return DeviceIoTypes.AxiaGpiSource
      End Get
    End Property

#End Region

#Region "Gpi specific properties"
    ''' <summary>
    ''' The field has no initializer; the constructor sets it to String.Empty under the write lock,
    ''' so Command reads as empty rather than Nothing on a new object.
    ''' </summary>
    Private m_Command As String
#End Region

#Region "LWRP/LWCP PROPERTIES And Methods"

#Region "GPI ATTRIBUTE NAMES"
    ''' <summary>
    ''' Attribute codes for the formatter; the shared constructor repeats them as literals, so both
    ''' places must change together. PinStates has no named code, unlike Command, which uses CMD.
    ''' </summary>
    Public Class AttributeNames
      Public Shared Property PinStates As String = "" 'happens to the double quotes
      Public Shared Property Command As String = "CMD"
    End Class
#End Region

    ''' <summary>
    '''     This function define the Attribute mapping to the property name for this class
    ''' </summary>
    Shared Sub New()
      ' Keys compare with OrdinalIgnoreCase. The reverse table swaps each pair, so property names
      ' must stay unique or the type initializer fails.
      sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      sm_AttributeToPropertyNameLookup.Add("", "PinStates")
      sm_AttributeToPropertyNameLookup.Add("CMD", "Command")
      sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each aItem As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
        sm_PropertyNameToAttributeLookup.Add(aItem.Value, aItem.Key)
      Next
    End Sub

    Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
      Get
        Return sm_AttributeToPropertyNameLookup
      End Get
    End Property
    Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
      Get
        Return sm_PropertyNameToAttributeLookup
      End Get
    End Property
#End Region

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")> _
    Public Property Command As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_Command
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_Command = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

#Region "Sub New"

    Public Sub New()
      ' The implicit base constructor has already run, so the inherited lock exists here; if the
      ' write lock is not taken, m_Command stays Nothing.
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        m_Command = String.Empty
        m_ThreadLocker.ExitWriteLock()
      End If
    End Sub


#End Region

    Public Overrides Function GetLwrpName() As String
      Return LwrpRoot.ElementNames.Gpi
    End Function

    Public Overrides Function ToString() As String
      Return ToString(Me)
    End Function

    Public Overloads Overrides Function Equals(ByVal otherGpi As ILwrpIndexedElement) As Boolean
      Dim targetGpi As Gpi = TryCast(otherGpi, Gpi)
      If targetGpi IsNot Nothing Then
        Return Equals(Me, targetGpi)
      End If
      Return False
    End Function

    Public Overloads Function Equals(ByVal otherGpi As Gpi) As Boolean
      Return Equals(Me, otherGpi)
    End Function

    ' For lwrp formatting
    Public Overloads Shared Function ToString(ByVal source As Gpi) As String
      ' Casts to IGpio and hands off to the shared Gpio formatter with the GPI element name, so
      ' the text layout is decided by Gpio.ToString.
      Return Gpio.ToString(CType(source, IGpio), LwrpRoot.ElementNames.Gpi)
    End Function

    Public Function ShallowCopy() As Gpi
      ' This is a shallow copy, so reference fields from the base, including the lock object, are
      ' shared with the original.
      Return CType(Me.MemberwiseClone, Gpi)
    End Function

    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
      Dim valueChanged As Boolean = False
      Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
      ' Command and PortId are written only when the cleaned value differs from the current one.
      If String.Equals(PropertyName, "Command", StringComparison.OrdinalIgnoreCase) Then
        If Command <> cleanValue Then
          Command = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "PinStates", StringComparison.OrdinalIgnoreCase) Then
        ' PinStates is always assigned, and the old value is then compared, ignoring case, with
        ' what the property reads back. Any reshaping done by the setter is therefore included in
        ' the comparison. For example, old "lh" and new "LH" report no change, even though the
        ' stored value is now "LH".
        Dim oldValue As String = PinStates
        PinStates = cleanValue
        If Not String.Equals(oldValue, PinStates, StringComparison.OrdinalIgnoreCase) Then
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
        If PortId <> cleanValue Then
          PortId = cleanValue
          valueChanged = True
        End If
      End If

      ' Returns at most one name, spelled as the caller passed it; unmatched names return an empty
      ' list without reaching the base class.
      Dim changedProperties As New List(Of String)
      If valueChanged Then
        changedProperties.Add(PropertyName)
      End If
      Return changedProperties
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
      Dim returnObject As Object = Nothing
      ' Besides Command, this answers inherited members by name (the FriendlyName key held in
      ' sm_FriendlyName, PinStates, Pins and PortId) and the fixed DeviceIoType. Any other name,
      ' or a value that reads as Nothing, goes to the base lookup.
      If String.Equals(propertyName, "Command", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.Command
      ElseIf String.Equals(propertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.FriendlyName
      ElseIf String.Equals(propertyName, "PinStates", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.PinStates
      ElseIf String.Equals(propertyName, "Pins", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.Pins
      ElseIf String.Equals(propertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.PortId
      ElseIf String.Equals(propertyName, "DeviceIoType", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.DeviceIoType
      End If
      If returnObject Is Nothing Then
        returnObject = MyBase.GetPropertyValueByName(propertyName)
      End If
      Return returnObject
    End Function
  End Class
End Namespace
