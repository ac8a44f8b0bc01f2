' Models one destination element of the routing protocol as a set of string settings: name,
' address, channel count, volumes, gain, load, speaker settings, lock state and IO data. Each
' setting is guarded by the inherited reader/writer lock. Incoming attribute codes translate to
' property names through the case-insensitive lookups built once in the shared constructor.
' SetPropertyValueByName then stores cleaned values and reports which property changed, while
' GetPropertyValueByName reads them back by name and falls back to the base class. ToString
' produces the protocol text through the base formatter and appends a LOCKED field that the
' attribute table does not cover.
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements

  <SapObject> _
  Public Class Dst
    Inherits LwrpIndexedElement
    Implements IDeviceDestination

    Public Shared Property Modifier As String = "Locked"

#Region "PROPERTIES"

    ''' <summary>
    ''' The DeviceIoType as far as it is concerned with breaking away
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
    Public ReadOnly Property DeviceIoType As DeviceIoTypes Implements IDeviceDestination.DeviceIoType
      Get
        Return If(IoData.StartsWith("lwcp://DEC#") _
                     OrElse PortId.StartsWith("DEC#"), _
         DeviceIoTypes.AxiaIportDecoder, DeviceIoTypes.AxiaAudioDestination)
      End Get
    End Property
#End Region

#Region "Destination specific properties"

    ''' <summary>
    ''' The backing fields start as String.Empty, so a property that was never set reads back as an
    ''' empty string; the change checks below and the Locked test in ToString work on that.
    ''' </summary>
    Private m_Name As String = String.Empty
    Private m_Address As String = String.Empty
    Private m_NumberOfChannels As String = String.Empty
    Private m_AudioVolume As String = String.Empty
    Private m_OutputLoad As String = String.Empty
    Private m_OutputGain As String = String.Empty
    Private m_SpeakerMute As String = String.Empty
    Private m_SpeakerVolume As String = String.Empty
    Private m_Locked As String = String.Empty
    Private m_IoData As String = String.Empty

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
    <FriendlyName()> _
    <ForceDisplayInToString()> _
    <ForceQuotes()> _
    Public Overridable Property Name As String
      Get
        ' A timeout of -1 waits for the read lock indefinitely; if the lock is not taken, the
        ' getter returns String.Empty instead of the field. Every property in this region follows
        ' the same pattern, with the write lock in the setter, so readers and writers of one
        ' element are serialised.
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_Name
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        ' If the write lock is not taken, the assignment is skipped without raising an error.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_Name = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    <ForceDisplayInToString()> _
    <ForceQuotes()> _
    Public Overridable Property Address As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_Address
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_Address = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Marked read-only for the Sap layer, yet the setter stays public because
    ''' SetPropertyValueByName writes it when the NCHN attribute is applied.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property NumberOfChannels As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_NumberOfChannels
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_NumberOfChannels = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property AudioVolume As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_AudioVolume
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_AudioVolume = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property OutputLoad As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_OutputLoad
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_OutputLoad = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property OutputGain As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_OutputGain
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_OutputGain = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property SpeakerMute As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_SpeakerMute
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_SpeakerMute = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property SpeakerVolume As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_SpeakerVolume
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_SpeakerVolume = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Read-only to the Sap layer and absent from the attribute lookups, so no attribute code
    ''' reaches it; it is set through SetPropertyValueByName with the name "Locked" or directly, and
    ''' ToString emits it separately.
    ''' </summary>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", True, "", "")> _
    Public Property Locked As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_Locked
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_Locked = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
    Public Property IoData As String
      Get
        Dim retrunItem As String = String.Empty
        If m_ThreadLocker.TryEnterReadLock(-1) Then
          retrunItem = m_IoData
          m_ThreadLocker.ExitReadLock()
        End If
        Return retrunItem
      End Get
      Set(ByVal value As String)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
          m_IoData = value
          m_ThreadLocker.ExitWriteLock()
        End If
      End Set
    End Property

#End Region

#Region "SapID and FriendlyName Functions"

    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
    Public Overrides ReadOnly Property FriendlyName As String
      Get
        ' Joins the base object name-with-id, two spaces and Name. For example, a Name of "Out 1"
        ' ends the text with "  Out 1", and an empty Name leaves the two trailing spaces.
        Return Me.GetSapObjectNameWithId() & "  " & Name
      End Get
    End Property
    Public Overrides ReadOnly Property SapId As String
      Get
        ' The port id doubles as the Sap identifier, so writing PortId through
        ' SetPropertyValueByName also changes SapId.
        Return PortId
      End Get
    End Property

#End Region

#Region "LWRP/LWCP PROPERTIES And Methods"
    ''' <summary>
    ''' Protocol attribute codes per property, handed by type to the base formatter in ToString. The
    ''' shared constructor spells the same codes as literals, so editing a code here does not update
    ''' the lookups; both places must change together. Locked has no code here.
    ''' </summary>
    Public Class AttributeNames
      Public Shared Property Name As String = "NAME"
      Public Shared Property Address As String = "ADDR"

      ''' <summary>
      ''' Number of channels
      ''' </summary>
      Public Shared Property NumberOfChannels As String = "NCHN"

      Public Shared Property AudioVolume As String = "AVOL"

      Public Shared Property OutputLoad As String = "LOAD"

      Public Shared Property OutputGain As String = "OUGN"
      Public Shared Property SpeakerMute As String = "SPKM"
      Public Shared Property SpeakerVolume As String = "SPKV"
      Public Shared Property IoData As String = "IO"
    End Class

    ''' <summary>
    ''' These property-name constants match the literal names that SetPropertyValueByName and
    ''' GetPropertyValueByName compare against.
    ''' </summary>
    Public Shared sm_Name_PropertyName As String = "Name"
    Public Shared sm_Address_PropertyName As String = "Address"
    Public Shared sm_Locked_PropertyName As String = "Locked"
    Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)
    Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)

    ''' <summary>
    '''     This function define the Attribute mapping to the property name for this class
    ''' </summary>
    Shared Sub New()
      ' OrdinalIgnoreCase makes "addr" and "ADDR" hit the same entry.
      sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      sm_AttributeToPropertyNameLookup.Add("NAME", "Name")
      sm_AttributeToPropertyNameLookup.Add("ADDR", "Address")
      sm_AttributeToPropertyNameLookup.Add("NCHN", "NumberOfChannels")
      sm_AttributeToPropertyNameLookup.Add("AVOL", "AudioVolume")
      sm_AttributeToPropertyNameLookup.Add("LOAD", "OutputLoad")
      sm_AttributeToPropertyNameLookup.Add("OUGN", "OutputGain")
      sm_AttributeToPropertyNameLookup.Add("SPKM", "SpeakerMute")
      sm_AttributeToPropertyNameLookup.Add("SPKV", "SpeakerVolume")
      sm_AttributeToPropertyNameLookup.Add("IO", "IoData")

      ' The reverse table is built by swapping each pair, so property names must stay unique in
      ' the forward table; a duplicate makes Add throw inside the type initializer, and the class
      ' can no longer be used.
      sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each aItem As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
        sm_PropertyNameToAttributeLookup.Add(aItem.Value, aItem.Key)
      Next
    End Sub

    ''' <summary>
    ''' Both dictionaries are shared by all instances, so a caller that modifies a returned
    ''' dictionary changes it for every Dst.
    ''' </summary>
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


#Region "Sub New"

    Public Sub New()
      MyBase.New()
    End Sub

#End Region

    Public Overrides Function GetLwrpName() As String
      ' This is the same element keyword that ToString passes to the base formatter.
      Return LwrpRoot.ElementNames.Dst
    End Function

    Public Overrides Function ToString() As String
      ' Routes to the shared overload, so instance and shared formatting give identical text.
      Return ToString(Me)
    End Function

    Public Overloads Overrides Function Equals(ByVal otherObject As ILwrpIndexedElement) As Boolean
      ' TryCast yields Nothing for any other element type and for Nothing, so those compare as
      ' unequal without reaching the two-argument comparison.
      Dim targetDst As Dst = TryCast(otherObject, Dst)
      If targetDst IsNot Nothing Then
        Return Equals(Me, targetDst)
      End If
      Return False
    End Function

    Public Overloads Function Equals(ByVal otherObject As Dst) As Boolean
      Return Equals(Me, otherObject)
    End Function

    ' For lwrp formatting
    Public Shared Overloads Function ToString(ByVal source As Dst) As String
      ' The base formatter writes only the attributes listed in AttributeNames, so Locked is
      ' missing from its output. When Locked holds non-blank text, the last two characters (the
      ' closing CR LF) are cut, " LOCKED=" plus the untrimmed value is appended, and CR LF is
      ' restored. For example, a line ending in CR LF with Locked "1" becomes the same line ending
      ' in " LOCKED=1" followed by CR LF.
      Dim retrunString As String = LwrpIndexedElement.ToString(source, GetType(AttributeNames), LwrpRoot.ElementNames.Dst, Nothing)

      '' for devio dst
      If Not StringExtensions.IsNullOrEmpty(source.Locked.Trim) Then
        ' Remove crlf
        retrunString = retrunString.Remove(retrunString.Length - 2, 2)
        ' Add locked value with a space before it
        retrunString &= " " & "LOCKED=" & source.Locked
        ' Add crlf
        retrunString &= vbCrLf
      End If

      Return retrunString
    End Function

    Public Function ShallowCopy() As Dst
      ' MemberwiseClone copies field values. The string fields are immutable, so the copy can
      ' change them independently, but reference fields inherited from the base, such as the lock
      ' object, are shared with the original.
      Return CType(Me.MemberwiseClone, Dst)
    End Function

    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
      Dim valueChanged As Boolean = False
      ' Every incoming value passes through CleanString first, so both the change test and the
      ' stored value use the cleaned form.
      Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)
      ' Names match case-insensitively, and each branch writes only when the cleaned value
      ' differs, so reapplying the same value reports nothing. Unknown names, including
      ' DeviceIoType, fall through with no write and no call to the base class.
      If String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
        If Name <> cleanValue Then
          Name = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "Address", StringComparison.OrdinalIgnoreCase) Then
        If Address <> cleanValue Then
          Address = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "NumberOfChannels", StringComparison.OrdinalIgnoreCase) Then
        If NumberOfChannels <> cleanValue Then
          NumberOfChannels = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "AudioVolume", StringComparison.OrdinalIgnoreCase) Then
        If AudioVolume <> cleanValue Then
          AudioVolume = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "OutputLoad", StringComparison.OrdinalIgnoreCase) Then
        If OutputLoad <> cleanValue Then
          OutputLoad = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "OutputGain", StringComparison.OrdinalIgnoreCase) Then
        If OutputGain <> cleanValue Then
          OutputGain = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "SpeakerMute", StringComparison.OrdinalIgnoreCase) Then
        If SpeakerMute <> cleanValue Then
          SpeakerMute = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "SpeakerVolume", StringComparison.OrdinalIgnoreCase) Then
        If SpeakerVolume <> cleanValue Then
          SpeakerVolume = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "Locked", StringComparison.OrdinalIgnoreCase) Then
        If Locked <> cleanValue Then
          Locked = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
        ' PortId is inherited; it also serves as SapId and feeds DeviceIoType through the DEC#
        ' prefix.
        If PortId <> cleanValue Then
          PortId = cleanValue
          valueChanged = True
        End If
      ElseIf String.Equals(PropertyName, "IoData", StringComparison.OrdinalIgnoreCase) Then
        If IoData <> cleanValue Then
          IoData = cleanValue
          valueChanged = True
        End If
      End If

      ' The list holds at most one entry, spelled as the caller passed it. For example, "address"
      ' changed from "" to "x" returns ["address"], and repeating the same call returns an empty
      ' list.
      Dim changedProperties As New List(Of String)
      If valueChanged Then
        changedProperties.Add(PropertyName)
      End If
      Return changedProperties
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
      Dim returnObject As Object = Nothing
      ' Covers every property that can be set by name, plus the computed DeviceIoType.
      If String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.Name
      ElseIf String.Equals(propertyName, "Address", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.Address
      ElseIf String.Equals(propertyName, "NumberOfChannels", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.NumberOfChannels
      ElseIf String.Equals(propertyName, "AudioVolume", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.AudioVolume
      ElseIf String.Equals(propertyName, "OutputLoad", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.OutputLoad
      ElseIf String.Equals(propertyName, "OutputGain", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.OutputGain
      ElseIf String.Equals(propertyName, "SpeakerMute", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.SpeakerMute
      ElseIf String.Equals(propertyName, "SpeakerVolume", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.SpeakerVolume
      ElseIf String.Equals(propertyName, "Locked", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.Locked
      ElseIf String.Equals(propertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.PortId
      ElseIf String.Equals(propertyName, "DeviceIoType", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.DeviceIoType
      ElseIf String.Equals(propertyName, "IoData", StringComparison.OrdinalIgnoreCase) Then
        returnObject = Me.IoData
      End If
      ' Names not matched above reach the base lookup. Matched string properties read as
      ' String.Empty by default rather than Nothing, and a boxed DeviceIoType is never Nothing.
      If returnObject Is Nothing Then
        returnObject = MyBase.GetPropertyValueByName(propertyName)
      End If
      Return returnObject
    End Function

  End Class
End Namespace
