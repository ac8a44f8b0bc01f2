' Models an Lwrp source element as a set of string attributes that can be read and written by
' name. A static constructor builds a case-insensitive table from short attribute codes to
' property names, plus its reverse, and the base class reaches both through the two overriding
' lookup properties. Each value sits in its own string field guarded by the inherited
' m_ThreadLocker read/write lock. SetPropertyValueByName and GetPropertyValueByName dispatch a
' name to those properties, and the getter falls back to the base class for names it does not
' handle. Only the three properties that make up CombinedState raise a change notification, and
' they raise it under CombinedState's name.
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements

	<SapObject()> _
	Public Class Src
		Inherits LwrpIndexedElement
		Implements IDeviceSource

		''' <summary>
		''' Holds the attribute codes as shared, publicly settable properties, and its type is
		''' handed to LwrpIndexedElement.ToString. The codes repeat the keys added in the static
		''' constructor, so a code changed in one place must be changed in the other.
		''' </summary>
		Public Class AttributeNames
			Public Shared Property PrimarySourceName As String = "PSNM" 'Primary Source Name
			Public Shared Property RtpStreamEnabled As String = "RTPE" 'Rtp Stream Enabled
			Public Shared Property RtpStreamAddress As String = "RTPA" 'RtpStreamAddress
			Public Shared Property InputGain As String = "INGN" 'Input Gain (linear gain value (ushort 0-32768) → dB)
			Public Shared Property SourceLabel As String = "LABL" 'Source Label (user editable text for front panel display - 7 characters)
			Public Shared Property NumberOfChannels As String = "NCHN" 'Number Of Channels
			Public Shared Property ForwardAudioStreamMode As String = "FASM" 'Forward Audio Stream Mode
			Public Shared Property SourceShareable As String = "SHAB" 'Ch Source Shareable - Big
			Public Shared Property PhantomPower As String = "PHPW" 'Phantom Power
			Public Shared Property RtpPacketPayloadSize As String = "RTPP" 'Rtp Packet Payload Size
			Public Shared Property AesMode As String = "AESM" 'AES Mode
			Public Shared Property MicrophoneMute As String = "MICM" 'Microphone Mute
			Public Shared Property TransmitTimeout As String = "TXTO" 'Transmit Timeout (seconds)
			Public Shared Property IoData As String = "IO" 'Input / Output Routing Data, mono audio signifies the name of the assumed sum bus to pass this on to.
		End Class

		''' <summary>
		''' Maps an attribute code such as "PSNM" to a property name such as "PrimarySourceName",
		''' ignoring case; one instance is shared by every Src.
		''' </summary>
		Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)
		''' <summary>
		''' Maps a property name back to its attribute code, built from the forward table once it is
		''' complete.
		''' </summary>
		Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)

		''' <summary>
		''' Runs once before first use of Src and fills both tables; any exception here surfaces as
		''' a TypeInitializationException on every later use of the type.
		''' </summary>
		Shared Sub New()
			sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

			'Attributes:
			sm_AttributeToPropertyNameLookup.Add("PSNM", NameOf(Src.PrimarySourceName)) 'Primary Source Name
			sm_AttributeToPropertyNameLookup.Add("RTPE", NameOf(Src.RtpStreamEnabled)) 'Rtp Stream Enabled
			sm_AttributeToPropertyNameLookup.Add("RTPA", NameOf(Src.RtpStreamAddress)) 'RtpStreamAddress
			sm_AttributeToPropertyNameLookup.Add("INGN", NameOf(Src.InputGain)) 'Input Gain (linear gain value (ushort 0-32768) → dB)
			sm_AttributeToPropertyNameLookup.Add("LABL", NameOf(Src.SourceLabel)) 'Source Label (user editable text for front panel display - 7 characters)
			sm_AttributeToPropertyNameLookup.Add("NCHN", NameOf(Src.NumberOfChannels)) 'Number Of Channels
			sm_AttributeToPropertyNameLookup.Add("FASM", NameOf(Src.ForwardAudioStreamMode)) 'Forward Audio Stream Mode
			sm_AttributeToPropertyNameLookup.Add("SHAB", NameOf(Src.SourceShareable)) 'Ch Source Shareable - Big
			sm_AttributeToPropertyNameLookup.Add("PHPW", NameOf(Src.PhantomPower)) 'Phantom Power
			sm_AttributeToPropertyNameLookup.Add("RTPP", NameOf(Src.RtpPacketPayloadSize)) 'Rtp Packet Payload Size
			sm_AttributeToPropertyNameLookup.Add("AESM", NameOf(Src.AesMode)) 'AES Mode
			sm_AttributeToPropertyNameLookup.Add("MICM", NameOf(Src.MicrophoneMute)) 'Microphone Mute
			sm_AttributeToPropertyNameLookup.Add("TXTO", NameOf(Src.TransmitTimeout)) 'Transmit Timeout (seconds)
			' Maps to a literal name rather than a NameOf result, so a rename would not be checked
			' here.
			sm_AttributeToPropertyNameLookup.Add("CTRL", "Control") 'Control
			sm_AttributeToPropertyNameLookup.Add("IO", NameOf(Src.IoData)) 'Input / Output Routing Data, mono audio signifies the name of the assumed sum bus to pass this on to.

			'Build reverse-lookup dictionary:
			sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			' Dictionary.Add throws on a duplicate key, so no two codes may map to the same
			' property name, compared without regard to case, or type initialization fails.
			For Each pair In sm_AttributeToPropertyNameLookup
				sm_PropertyNameToAttributeLookup.Add(pair.Value, pair.Key)
			Next
		End Sub

		''' <summary>
		''' Returns the shared static instance, not a copy, so anything a caller adds or removes is
		''' seen by every Src.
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

		''' <summary>
		''' Values are listed for reference only; the AesMode property below stores raw text and
		''' does not convert to this enum.
		''' </summary>
		Public Enum AesModes
			Asynchronous = 0
			Synchronous = 1
		End Enum

		''' <summary>
		''' Numbering starts at 1, so a default-initialized variable of this type holds 0, which
		''' matches no named member.
		''' </summary>
		Public Enum ForwardAudioStreamModes As Byte
			Stereo = 1
			LeftOnly = 2
			RightOnly = 3
			DoubleMono = 4
		End Enum

		''' <summary>
		''' Backed by UShort; the property RtpPacketPayloadSize holds text, so any mapping to these
		''' members must be done by the caller.
		''' </summary>
		Public Enum RtpPacketPayloadSizes As UShort
			LiveStereo = 12
			LowLatencyStereo = 48
			StandardStereo = 240
		End Enum

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public ReadOnly Property DeviceIoType As DeviceIoTypes Implements IDeviceSource.DeviceIoType
			Get
				Dim ioTypeToReturn As DeviceIoTypes
				If (IoData.StartsWith("lwcp://ENC#")) OrElse (PortId.StartsWith("ENC#")) Then
					ioTypeToReturn = DeviceIoTypes.AxiaIportEncoder
				Else
					ioTypeToReturn = DeviceIoTypes.AxiaAudioSource
				End If
				Return ioTypeToReturn
			End Get
		End Property

		<FriendlyName()>
		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, isFullySupported:=True)>
		<ForceDisplayInToString()>
		<ForceQuotes()>
		Public Overridable Property PrimarySourceName As String
			Get
				Dim value As String = String.Empty
				' If the read lock is not taken the getter returns String.Empty rather than a
				' stale or partial value.
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_PrimarySourceName
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' The flag records a change made under the write lock so that the notification can
				' be raised only after the lock is released; handlers can then read properties
				' back without waiting on this lock.
				Dim didSetValue As Boolean = False
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					' Assigning the same text again changes nothing and raises no notification.
					If Me.m_PrimarySourceName <> value Then
						Me.m_PrimarySourceName = value
						didSetValue = True
					End If
					Me.m_ThreadLocker.ExitWriteLock()
				End If
				If didSetValue Then
					' Raises the change under CombinedState's name, not PrimarySourceName's,
					' because this value is one of the three parts of CombinedState.
					Me.RaiseSapPropertyChanged(sm_CombinedState_PropertyName)
				End If
			End Set
		End Property
		Private m_PrimarySourceName As String = String.Empty
		''' <summary>
		''' Public shared copy of the property name for callers that match on names; it is not used
		''' inside this class.
		''' </summary>
		Public Shared sm_PrimarySourceName_PropertyName As String = NameOf(Src.PrimarySourceName)

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		<ForceDisplayInToString()>
		Public Property RtpStreamEnabled As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_RtpStreamEnabled
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				Dim didSetValue As Boolean = False
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					' Same compare-then-notify pattern as PrimarySourceName: a change raises
					' CombinedState, an identical value raises nothing.
					If Me.m_RtpStreamEnabled <> value Then
						Me.m_RtpStreamEnabled = value
						didSetValue = True
					End If
					Me.m_ThreadLocker.ExitWriteLock()
				End If
				If didSetValue Then
					Me.RaiseSapPropertyChanged(sm_CombinedState_PropertyName)
				End If
			End Set
		End Property
		Private m_RtpStreamEnabled As String = String.Empty
		Public Shared sm_RtpStreamEnabled_PropertyName As String = NameOf(Src.RtpStreamEnabled)

		<ForceQuotes()>
		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		<ForceDisplayInToString()>
		Public Overridable Property RtpStreamAddress As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_RtpStreamAddress
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				Dim didSetValue As Boolean = False
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					' Same compare-then-notify pattern; the address also drives IsBackfeed, which
					' has no notification of its own.
					If Me.m_RtpStreamAddress <> value Then
						Me.m_RtpStreamAddress = value
						didSetValue = True
					End If
					Me.m_ThreadLocker.ExitWriteLock()
				End If
				If didSetValue Then
					Me.RaiseSapPropertyChanged(sm_CombinedState_PropertyName)
				End If
			End Set
		End Property
		Private m_RtpStreamAddress As String = String.Empty
		Public Shared sm_RtpStreamAddress_PropertyName As String = NameOf(Src.RtpStreamAddress)

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property InputGain As String
			'linear gain value (ushort 0-32768) → dB
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_InputGain
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' Unlike the three CombinedState parts, this setter neither compares nor notifies;
				' the value is stored as given, with no conversion of the gain to dB.
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_InputGain = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_InputGain As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property SourceLabel As String
			'user editable text for front panel display - 7 characters
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_SourceLabel
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' Stored as given; this setter does not enforce the 7-character limit named above.
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_SourceLabel = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_SourceLabel As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property NumberOfChannels As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_NumberOfChannels
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' The RO flag in the SapProperty attribute does not block writes here;
				' SetPropertyValueByName assigns this property like any other.
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_NumberOfChannels = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_NumberOfChannels As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property ForwardAudioStreamMode As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_ForwardAudioStreamMode
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' Holds the mode as text; it is not parsed into ForwardAudioStreamModes.
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_ForwardAudioStreamMode = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_ForwardAudioStreamMode As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property SourceShareable As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_SourceShareable
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_SourceShareable = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_SourceShareable As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property PhantomPower As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_PhantomPower
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_PhantomPower = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_PhantomPower As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property AesMode As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_AESMode
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_AESMode = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_AESMode As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public Property RtpPacketPayloadSize As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_RTPPacketPayloadSize
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					' Marked RO for the Sap layer but writable from code; a write stores text and
					' raises nothing.
					Me.m_RTPPacketPayloadSize = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_RTPPacketPayloadSize As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, Unwatched:=True)>
		Public Property MicrophoneMute As String
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_MicrophoneMute
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_MicrophoneMute = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_MicrophoneMute As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public Property TransmitTimeout As String
			'seconds
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_TransmitTimeout
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_TransmitTimeout = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_TransmitTimeout As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public Property IoData As String
			'Input / Output Routing Data, mono audio signifies the name of the assumed sum bus to pass this on to.
			Get
				Dim value As String = String.Empty
				If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
					value = Me.m_IoData
					Me.m_ThreadLocker.ExitReadLock()
				End If
				Return value
			End Get
			Set(ByVal value As String)
				' DeviceIoType reads this value, so writing it can change whether the source
				' counts as an encoder, though no notification is raised.
				If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
					Me.m_IoData = value
					Me.m_ThreadLocker.ExitWriteLock()
				End If
			End Set
		End Property
		Private m_IoData As String = String.Empty

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public ReadOnly Property CombinedState As String
			Get
				' Joins the three notifying properties with underscores, so a change to any one
				' yields a new string; for example RtpStreamEnabled "1", an empty address and name
				' "Mic" give "1__Mic". Each part is read under its own lock, so the three are not
				' read as one snapshot.
				Return RtpStreamEnabled + "_" + RtpStreamAddress + "_" + PrimarySourceName
			End Get
		End Property
		''' <summary>
		''' Name passed to RaiseSapPropertyChanged by the three setters that feed CombinedState.
		''' </summary>
		Public Shared sm_CombinedState_PropertyName As String = NameOf(Src.CombinedState)

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)>
		Public ReadOnly Property IsBackfeed As Boolean
			Get
				' True only when the stream address begins with the prefix tested here; an empty
				' address gives False.
				If RtpStreamAddress.StartsWith("239.193.") Then
					Return True
				Else
					Return False
				End If
			End Get
		End Property

		<SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
		Public Overrides ReadOnly Property FriendlyName As String
			Get
				' Builds the display name as the Sap object name with id, two spaces, then the
				' primary source name; an empty source name leaves the two trailing spaces.
				Return Me.GetSapObjectNameWithId() + "  " + Me.PrimarySourceName
			End Get
		End Property

		Public Overrides ReadOnly Property SapId As String
			Get
				' Uses the port id as the Sap identifier, so two Src objects with the same PortId
				' share a SapId.
				Return MyBase.PortId
			End Get
		End Property

		Public Overrides Function GetLwrpName() As String
			' The same element-name constant is passed to the shared ToString below.
			Return LwrpRoot.ElementNames.Src
		End Function

		Public Overrides Function ToString() As String
			Return Src.ToString(Me)
		End Function
		Public Overrides Function Equals(otherObject As ILwrpIndexedElement) As Boolean
			' Any element that is not a Src compares as not equal, including Nothing.
			Dim otherToCastTo = TryCast(otherObject, Src)
			If otherToCastTo IsNot Nothing Then
				Return Me.Equals(otherToCastTo)
			End If
			Return False
		End Function
		Public Overloads Function Equals(otherObject As Src) As Boolean
			' Defers to Object.Equals(Me, other), so the result follows the Equals(Object)
			' behaviour of the class chain, not the field values declared here.
			Return Object.Equals(Me, otherObject)
		End Function
		Public Shared Overloads Function ToString(ByVal source As Src) As String
			' Passes the AttributeNames type, the Src element name and Nothing to the base
			' formatter, which produces the text.
			Return LwrpIndexedElement.ToString(source, GetType(Src.AttributeNames), LwrpRoot.ElementNames.Src, Nothing)
		End Function

		Public Function ShallowCopy() As Src
			' MemberwiseClone copies field values only, so reference-typed fields, including
			' whatever m_ThreadLocker refers to if it is a field, are shared between the original
			' and the copy; the string values stay independent only because strings are immutable.
			Return CType(MemberwiseClone(), Src)
		End Function

		Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
			Dim didChangeSomething As Boolean = False
			Dim cleanedValue As String

			' Cleans the incoming text once, before any comparison, so the stored value and the
			' change test both use the cleaned form.
			cleanedValue = LwcpMessageProperty.CleanString(value)

			' Names match without regard to case, so "primarysourcename" selects
			' PrimarySourceName; the name is returned in the list exactly as the caller passed it.
			If String.Equals(PropertyName, NameOf(Me.PrimarySourceName), StringComparison.OrdinalIgnoreCase) Then
				' This outer comparison decides the returned list; the setter repeats the check
				' under its lock and decides the notification.
				If Me.PrimarySourceName <> cleanedValue Then
					Me.PrimarySourceName = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.RtpStreamEnabled), StringComparison.OrdinalIgnoreCase) Then
				If Me.RtpStreamEnabled <> cleanedValue Then
					Me.RtpStreamEnabled = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.RtpStreamAddress), StringComparison.OrdinalIgnoreCase) Then
				If Me.RtpStreamAddress <> cleanedValue Then
					Me.RtpStreamAddress = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.InputGain), StringComparison.OrdinalIgnoreCase) Then
				If Me.InputGain <> cleanedValue Then
					Me.InputGain = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.SourceLabel), StringComparison.OrdinalIgnoreCase) Then
				If Me.SourceLabel <> cleanedValue Then
					Me.SourceLabel = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.NumberOfChannels), StringComparison.OrdinalIgnoreCase) Then
				If Me.NumberOfChannels <> cleanedValue Then
					Me.NumberOfChannels = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.ForwardAudioStreamMode), StringComparison.OrdinalIgnoreCase) Then
				If Me.ForwardAudioStreamMode <> cleanedValue Then
					Me.ForwardAudioStreamMode = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.SourceShareable), StringComparison.OrdinalIgnoreCase) Then
				If Me.SourceShareable <> cleanedValue Then
					Me.SourceShareable = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.PhantomPower), StringComparison.OrdinalIgnoreCase) Then
				If Me.PhantomPower <> cleanedValue Then
					Me.PhantomPower = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.AesMode), StringComparison.OrdinalIgnoreCase) Then
				If Me.AesMode <> cleanedValue Then
					Me.AesMode = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.RtpPacketPayloadSize), StringComparison.OrdinalIgnoreCase) Then
				If Me.RtpPacketPayloadSize <> cleanedValue Then
					Me.RtpPacketPayloadSize = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.MicrophoneMute), StringComparison.OrdinalIgnoreCase) Then
				If Me.MicrophoneMute <> cleanedValue Then
					Me.MicrophoneMute = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.TransmitTimeout), StringComparison.OrdinalIgnoreCase) Then
				If Me.TransmitTimeout <> cleanedValue Then
					Me.TransmitTimeout = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.PortId), StringComparison.OrdinalIgnoreCase) Then
				' PortId comes from the base class; changing it also changes SapId and can change
				' DeviceIoType.
				If Me.PortId <> cleanedValue Then
					Me.PortId = cleanedValue
					didChangeSomething = True
				End If
			ElseIf String.Equals(PropertyName, NameOf(Me.IoData), StringComparison.OrdinalIgnoreCase) Then
				' Only writable names are handled; CombinedState, IsBackfeed, DeviceIoType or an
				' unknown name fall through every branch and change nothing.
				If Me.IoData <> cleanedValue Then
					Me.IoData = cleanedValue
					didChangeSomething = True
				End If
			End If

			' Returns an empty list when nothing changed and a one-item list holding the given
			' name when the stored value differed from the cleaned value.
			Dim listToReturn = New List(Of String)
			If didChangeSomething Then
				listToReturn.Add(PropertyName)
			End If

			Return listToReturn
		End Function

		Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
			Dim returnedValue As Object = Nothing

			' Matches names without regard to case, in the same way as the setter dispatch, but
			' also covers the computed CombinedState, IsBackfeed and DeviceIoType.
			If String.Equals(propertyName, NameOf(Me.PrimarySourceName), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.PrimarySourceName
			ElseIf String.Equals(propertyName, NameOf(Me.RtpStreamEnabled), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.RtpStreamEnabled
			ElseIf String.Equals(propertyName, NameOf(Me.RtpStreamAddress), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.RtpStreamAddress
			ElseIf String.Equals(propertyName, NameOf(Me.CombinedState), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.CombinedState
			ElseIf String.Equals(propertyName, NameOf(Me.IsBackfeed), StringComparison.OrdinalIgnoreCase) Then
				' Boolean and enum results are boxed into Object, so they are never Nothing and
				' never reach the base fallback.
				returnedValue = Me.IsBackfeed
			ElseIf String.Equals(propertyName, NameOf(Me.InputGain), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.InputGain
			ElseIf String.Equals(propertyName, NameOf(Me.SourceLabel), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.SourceLabel
			ElseIf String.Equals(propertyName, NameOf(Me.NumberOfChannels), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.NumberOfChannels
			ElseIf String.Equals(propertyName, NameOf(Me.ForwardAudioStreamMode), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.ForwardAudioStreamMode
			ElseIf String.Equals(propertyName, NameOf(Me.SourceShareable), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.SourceShareable
			ElseIf String.Equals(propertyName, NameOf(Me.PhantomPower), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.PhantomPower
			ElseIf String.Equals(propertyName, NameOf(Me.AesMode), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.AesMode
			ElseIf String.Equals(propertyName, NameOf(Me.RtpPacketPayloadSize), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.RtpPacketPayloadSize
			ElseIf String.Equals(propertyName, NameOf(Me.MicrophoneMute), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.MicrophoneMute
			ElseIf String.Equals(propertyName, NameOf(Me.TransmitTimeout), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.TransmitTimeout
			ElseIf String.Equals(propertyName, NameOf(Me.PortId), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.PortId
			ElseIf String.Equals(propertyName, NameOf(Me.DeviceIoType), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.DeviceIoType
			ElseIf String.Equals(propertyName, NameOf(Me.IoData), StringComparison.OrdinalIgnoreCase) Then
				returnedValue = Me.IoData
			End If

			' Falls back to the base lookup both for names not listed here and for a listed
			' property whose current value is Nothing.
			If returnedValue Is Nothing Then
				returnedValue = MyBase.GetPropertyValueByName(propertyName)
			End If
			Return returnedValue
		End Function

	End Class

End Namespace
