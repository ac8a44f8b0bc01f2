' Holds one device's version record as a set of string properties, each read or written under the
' per-instance reader/writer lock stored in the base field m_ThreadLocker. Incoming data arrives
' through SetPropertyValueByName, which matches a property name case-insensitively and writes only
' when the cleaned value differs. Changes to DeviceName and SystemVersion raise events after the
' lock is released. The shared constructor builds a reverse map from the attribute-to-property
' map. The instance constructor must create the lock before any property is touched, and ToString
' serializes the record back through the base serializer.
#Region "Imports"

#End Region

Namespace Lwrp.Elements

    ''' <summary>
    ''' Registers the class under the object name "Version", which is the same literal that
    ''' GetSapObjectName returns, so the two must be kept in step.
    ''' </summary>
    <Sap2.SapObjectAttribute("Version", False, False, False)>
    Public Class Ver
        Inherits LwrpElement

#Region "Class Members"
        ''' <summary>
        ''' One NLog logger is shared by every instance and is named after the full type name.
        ''' </summary>
        Private Shared m_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(Ver).FullName)

        ''' <summary>
        ''' Maps each wire attribute token to the name of the property that holds its value. The
        ''' StringComparer makes lookups ignore case, so "devn" and "DEVN" both resolve to
        ''' DeviceName. LivewireSourceIoCount and LivewireSourceChannelCount have no entry; they are
        ''' only filled by splitting the LivewireSourceCount value.
        ''' </summary>
        Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"LWRP", "LwrpVersion"},
            {"DEVN", "DeviceName"},
            {"SYSV", "SystemVersion"},
            {"NSRC", "LivewireSourceCount"},
            {"NDST", "LivewireDestinationCount"},
            {"NGPI", "GeneralPurposeInputCount"},
            {"NGPO", "GeneralPurposeOutputCount"},
            {"ICOM", "LivewireIntercom"},
            {"AXIAICOM", "AxiaIcomVersion"},
            {"PRODUCT", "Product"},
            {"MODEL", "Model"},
            {"SVER", "SoftwareVersion"},
            {"FPSTAT", "FrontPanelStat"},
            {"KEY", "Key"},
            {"MIXCFG", "MixConfiguration"},
            {"MIX", "MixOutputCount"},
            {"INP", "MixInputCount"}
        }

        ''' <summary>
        ''' Starts empty and is filled by the shared constructor by inverting the map above, so it
        ''' always holds property name to token, with the same case-insensitive comparer.
        ''' </summary>
        Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' These tokens repeat the keys of sm_AttributeToPropertyNameLookup, but they are separate
        ''' mutable shared properties. Changing one here does not change the lookup. ToString hands
        ''' this type to the base serializer.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property LwrpVersion As String = "LWRP"
            Public Shared Property DeviceName As String = "DEVN"
            Public Shared Property SystemVersion As String = "SYSV"
            Public Shared Property LivewireSourceCount As String = "NSRC"
            Public Shared Property LivewireDestinationCount As String = "NDST"
            Public Shared Property GeneralPurposeInputCount As String = "NGPI"
            Public Shared Property GeneralPurposeOutputCount As String = "NGPO"
            Public Shared Property LivewireIntercom As String = "ICOM"
            Public Shared Property AxiaIcomVersion As String = "AXIAICOM"
            Public Shared Property Product As String = "PRODUCT"
            Public Shared Property Model As String = "MODEL"
            Public Shared Property SoftwareVersion As String = "SVER"
            Public Shared Property FrontPanelStat As String = "FPSTAT"
            Public Shared Property Key As String = "KEY"


            ''' <summary>
            ''' The mix tokens end the list and are mapped to the last three entries of the lookup.
            ''' </summary>
            Public Shared Property MixConfiguration As String = "MIXCFG"
            Public Shared Property MixOutputCount As String = "MIX"
            Public Shared Property MixInputCount As String = "INP"
        End Class


        ''' <summary>
        ''' Every shared String property of this class is read by reflection in _devIsDeviceKnown
        ''' and used as a Like pattern. Adding a property therefore adds a known device with no
        ''' other change. A value containing *, ?, # or [ would act as a wildcard rather than a
        ''' literal.
        ''' </summary>
        Public Class DeviceNames
            Public Shared Property AnalogAudioNode As String = "LiveIO"
            Public Shared Property MicrophoneAudioNode As String = "LiveMic"
            Public Shared Property AESAudioNode As String = "LiveAES"

            Public Shared Property RouterSelectorNode As String = "LiveRt"
            Public Shared Property GPIONode As String = "GPIO"

            Public Shared Property PowerStationIO As String = "iceio"
            Public Shared Property WindowsIPAudioDriver As String = "lwwd"

            Public Shared Property Element As String = "Element"
            Public Shared Property StudioEngine As String = "Engine"
            Public Shared Property PowerStationEngine As String = "PS_Engine"



            Public Shared Property IPort As String = "ZiPort"

            ''' <summary>
            ''' IQCoreEngine and Qor both hold "QOR", so a device reporting that name matches twice;
            ''' the loop stops comparing after the first match.
            ''' </summary>
            Public Shared Property IQCoreEngine As String = "QOR"
            Public Shared Property Omnia8x As String = "Omnia8x"
            ''' <summary>
            ''' Like treats the slash and the space here as literal characters, so only the exact
            ''' string matches.
            ''' </summary>
            Public Shared Property ZipOne As String = "Z/IP ONE"
            Public Shared Property Qor As String = "QOR"

            Public Shared Property Intercom As String = "ipcom"

            ''' <summary>
            ''' A dot has no special meaning to Like, so these dotted names must match character for
            ''' character.
            ''' </summary>
            Public Shared Property XNode_Combo As String = "axiaxnode.combo"
            Public Shared Property XNode_Switch As String = "axiaxnode.swps"
            Public Shared Property PDM257 As String = "257PDM"
            Public Shared Property Fusion As String = "Fusion"
            Public Shared Property ZephyrXStream As String = "ZXS2"

            Public Shared Property GarnoTorGpioService As String = "SA_GPIONode"

            Public Shared Property XNode_Mic As String = "axiaxnode.mic"
            Public Shared Property XNode_Gpio As String = "axiaxnode.gpio"
            Public Shared Property XNode_Analog As String = "axiaxnode.analog4x4"
            Public Shared Property XNode_Aes As String = "axiaxnode.aes4x4"
            Public Shared Property XNode_Sdi As String = "xnode.sdi"
            Public Shared Property XNode_X_Selector As String = "axiaxnode.router"
            Public Shared Property XNode_RouteController As String = "axiarcp.xy"

            Public Shared Property ProStream As String = "PROSTRM"
            Public Shared Property ParravelIRouter As String = "IROUTER"
            Public Shared Property LinuxDriver As String = "axiaalsa"
            Public Shared Property Iq6 As String = "iQ6"
            Public Shared Property Hx6 As String = "Hx6"
            Public Shared Property OmiaOne As String = "Omnia-ONE"
            Public Shared Property VxEngine As String = "VX Engine"
            Public Shared Property EngineAcl As String = "EngineACL"
            Public Shared Property Sound4Voco8 As String = "sound4streamer"
        End Class

#End Region

#Region "Properties"
        ''' <summary>
        ''' Each instance returns the same shared dictionary. Any change made through this property
        ''' is seen by every Ver.
        ''' </summary>
        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Return sm_AttributeToPropertyNameLookup
            End Get
        End Property

        ''' <summary>
        ''' This returns the shared reverse map, which is already filled by the time any instance
        ''' exists because the shared constructor runs first.
        ''' </summary>
        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Return sm_PropertyNameToAttributeLookup
            End Get
        End Property


        ''' <summary>
        ''' Each plain property follows the same pattern: the getter copies the field under a read
        ''' lock, and the setter assigns under a write lock. It makes no comparison and raises no
        ''' event.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LwrpVersion As String
            Get
                Dim sTemp As String = String.Empty
                ' A timeout of -1 waits without limit. If the call still returns False, the getter
                ' returns String.Empty instead of the field.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LwrpVersion
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                ' The value is stored even when it equals the current one; only
                ' SetPropertyValueByName filters out unchanged values for this property.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LwrpVersion = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_LwrpVersion As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        <ForceQuotes()> Public Property DeviceName As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_DeviceName
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                ' isNew is decided inside the lock but acted on after release, so the event sees
                ' the value that was written.
                Dim isNew As Boolean = False

                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' VB string comparison treats Nothing and "" as equal. Replacing "" with
                    ' Nothing therefore counts as no change and raises no event.
                    If ((m_DeviceName <> value)) Then
                        isNew = True
                        m_DeviceName = value
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If


                ' The event is raised outside the lock because the lock uses the default
                ' no-recursion policy. A handler that read DeviceName while the write lock was
                ' still held would get a LockRecursionException.
                If (isNew) Then
                    Me.On_devNewDeviceName(value)
                End If
            End Set
        End Property
        Dim m_DeviceName As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property SystemVersion As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_SystemVersion
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                ' This follows the same change-then-notify order as DeviceName. The new string is
                ' passed to the event args so handlers do not need to read it back.
                Dim isNew As Boolean = False

                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    If (m_SystemVersion <> value) Then
                        m_SystemVersion = value
                        isNew = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If


                ' This is raised only after ExitWriteLock, for the same recursion reason as
                ' DeviceName.
                If (isNew) Then
                    Me.On_devSystemVersionChanged(value)
                End If
            End Set
        End Property
        Dim m_SystemVersion As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireSourceCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LivewireSourceCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                ' The raw value, slash included, is kept in m_LivewireSourceCount. The two derived
                ' fields are then updated separately, each under its own lock entry.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LivewireSourceCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If

                Dim sCount As String = value
                ' The value is split at the first slash only. For "16/2" the IO count becomes "16"
                ' and the channel count "2". For "8/2/1" the channel count becomes "2/1".
                If (value.Contains("/")) Then
                    Dim items() As String = value.Split({"/"c}, 2)

                    sCount = items(0)

                    ' setup channel count
                    Dim sCurrentValue As String = LivewireSourceChannelCount
                    ' items(1) always exists here because Contains found a slash, even if nothing
                    ' follows it. For "8/" it is "".
                    Dim sNewValue As String = items(1)

                    ' The current value was read through the getter before taking the write lock,
                    ' since calling the getter while holding the write lock would throw on this
                    ' non-recursive lock.
                    If (sCurrentValue <> sNewValue) Then
                        If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                            m_LivewireSourceChannelCount = sNewValue
                            m_ThreadLocker.ExitWriteLock()
                        End If
                    End If
                End If

                ' setup the count
                Dim currentCount As String = LivewireSourceIoCount
                ' Without a slash the whole value becomes the IO count and the channel count keeps
                ' whatever it held before. For example, after "16/2" then "12", the IO count is
                ' "12" and the channel count stays "2".
                Dim newCount As String = sCount
                ' The IO count is written only when it differs, but no event is raised either way.
                If (currentCount <> newCount) Then
                    If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                        m_LivewireSourceIoCount = newCount
                        m_ThreadLocker.ExitWriteLock()
                    End If
                End If
            End Set
        End Property
        Dim m_LivewireSourceCount As String

        ''' <summary>
        ''' This field is normally derived from LivewireSourceCount. Setting it directly does not
        ''' change LivewireSourceCount, so the two can disagree.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireSourceIoCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LivewireSourceIoCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LivewireSourceIoCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_LivewireSourceIoCount As String

        ''' <summary>
        ''' ToString appends this after the LivewireSourceCount value, substituting "0" when it is
        ''' empty.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireSourceChannelCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LivewireSourceChannelCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LivewireSourceChannelCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_LivewireSourceChannelCount As String

        ''' <summary>
        ''' The destination count is stored as the raw string, with no split on "/" as is done for
        ''' the source count.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireDestinationCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LivewireDestinationCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LivewireDestinationCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_LivewireDestinationCount As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property GeneralPurposeInputCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_GeneralPurposeInputCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_GeneralPurposeInputCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_GeneralPurposeInputCount As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property GeneralPurposeOutputCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_GeneralPurposeOutputCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_GeneralPurposeOutputCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_GeneralPurposeOutputCount As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property LivewireIntercom As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_LivewireIntercom
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_LivewireIntercom = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_LivewireIntercom As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property AxiaIcomVersion As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_AxiaIcomVersion
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_AxiaIcomVersion = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_AxiaIcomVersion As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property Product As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_Product
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Product = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_Product As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property Model As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_Model
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Model = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_Model As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property SoftwareVersion As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_SoftwareVersion
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_SoftwareVersion = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_SoftwareVersion As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property FrontPanelStat As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_FrontPanelStat
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_FrontPanelStat = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_FrontPanelStat As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property Key As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_Key
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Key = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_Key As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property MixConfiguration As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_MixConfiguration
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_MixConfiguration = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_MixConfiguration As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property MixOutputCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_MixOutputCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_MixOutputCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_MixOutputCount As String

        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property MixInputCount As String
            Get
                Dim sTemp As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sTemp = m_MixInputCount
                    m_ThreadLocker.ExitReadLock()
                End If
                Return sTemp
            End Get
            Set(value As String)
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_MixInputCount = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        Dim m_MixInputCount As String

        ''' <summary>
        ''' Identifies this element to the Sap2 layer with the Version root command id.
        ''' </summary>
        Public Overrides ReadOnly Property SapId As String
            Get
                Return Sap2.SapRootCommand.Id.Version
            End Get
        End Property
#End Region

#Region "Events"

        ''' <summary>
        ''' Event fires when the device name changes
        ''' </summary>
        Public Event _devNewDeviceName As EventHandler

        ''' <summary>
        ''' Event fires when we recieve a new system version MSG from the engine
        ''' </summary>
        Public Event _devSystemVersionChanged As EventHandler(Of SystemVersionChangedEventArgs)

        ''' <summary>
        ''' Handlers receive EventArgs.Empty. To get the new name they must read DeviceName from the
        ''' sender.
        ''' </summary>
        Private Sub On_devNewDeviceName(newDeviceName As String)
            RaiseEvent _devNewDeviceName(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A new SystemVersionChangedEventArgs is built for each change and carries the new value.
        ''' </summary>
        Private Sub On_devSystemVersionChanged(newSystemVersion As String)
            RaiseEvent _devSystemVersionChanged(Me, New SystemVersionChangedEventArgs(newSystemVersion))
        End Sub

#End Region

#Region "Event Handlers"


#End Region

#Region "Constructors"
        ''' <summary>
        ''' VB runs the shared field initializers before this body, so the forward map is already
        ''' full when it is inverted. Dictionary.Add throws on a duplicate key, so two tokens mapped
        ''' to the same property name (ignoring case) would make the type fail to initialize.
        ''' </summary>
        Shared Sub New()
            For Each pair As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(pair.Value, pair.Key)
            Next
        End Sub

        Sub New()
            ' Each instance gets its own ReaderWriterLockSlim with the default no-recursion
            ' policy. That policy is why every property in this class raises events and calls
            ' other getters only outside a held lock.
            MyBase.m_ThreadLocker = New System.Threading.ReaderWriterLockSlim()
            If (MyBase.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                ' Every backing field starts as "" rather than Nothing. Getters therefore return
                ' empty strings, and GetPropertyValueByName falls through to the base only for
                ' names it does not match.
                Me.m_LwrpVersion = String.Empty
                Me.m_DeviceName = String.Empty
                Me.m_SystemVersion = String.Empty
                Me.m_LivewireSourceCount = String.Empty
                Me.m_LivewireSourceIoCount = String.Empty
                Me.m_LivewireSourceChannelCount = String.Empty
                Me.m_LivewireDestinationCount = String.Empty
                Me.m_GeneralPurposeInputCount = String.Empty
                Me.m_GeneralPurposeOutputCount = String.Empty
                Me.m_LivewireIntercom = String.Empty
                Me.m_AxiaIcomVersion = String.Empty
                Me.m_Product = String.Empty
                Me.m_Model = String.Empty
                Me.m_SoftwareVersion = String.Empty
                Me.m_FrontPanelStat = String.Empty
                Me.m_Key = String.Empty
                Me.m_MixConfiguration = String.Empty
                Me.m_MixOutputCount = String.Empty
                Me.m_MixInputCount = String.Empty

                MyBase.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Returns the element name from LwrpRoot, which the base serializer uses as the element's
        ''' keyword.
        ''' </summary>
        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Ver
        End Function

        ''' <summary>
        ''' The instance form simply hands itself to the shared overload so both produce the same
        ''' text.
        ''' </summary>
        Public Overloads Overrides Function ToString() As String
            Return Ver.ToString(Me)
        End Function

        ''' <summary>
        ''' Delegates to the shared ShallowCopy, giving the same result as calling it with Me.
        ''' </summary>
        Public Overloads Function ShallowCopy() As Ver
            Return Ver.ShallowCopy(Me)
        End Function

        ''' <summary>
        ''' Generates the LWRP string representation of this object
        ''' </summary>
        ''' <param name="source"></param>
        ''' <returns></returns>
        Public Overloads Shared Function ToString(source As Ver) As String
            ' The base ToString walks the AttributeNames type and calls this lambda once per
            ' attribute with its name and value. Each fragment starts with a space so the pieces
            ' can be joined directly after the element name.
            Return ToString(source, GetType(Ver.AttributeNames), LwrpRoot.ElementNames.Ver, Function(attributeName, attributeValue)
                                                                                               Dim sAttributeValue As String = String.Format(" {0}:{1}", attributeName, attributeValue)

                                                                                               ' NameOf yields the member name
                                                                                               ' "LivewireSourceCount", not its token, so this
                                                                                               ' branch runs only when the base passes that exact
                                                                                               ' name.
                                                                                               If (attributeName = NameOf(Ver.AttributeNames.LivewireSourceCount)) Then
                                                                                                   ' The channel count is read from source when the
                                                                                                   ' text is built. With value "8" and an empty channel
                                                                                                   ' count the fragment is " LivewireSourceCount:8/0".
                                                                                                   sAttributeValue &= "/" & If(source.LivewireSourceChannelCount <> String.Empty, source.LivewireSourceChannelCount, "0")
                                                                                               End If

                                                                                               Return sAttributeValue
                                                                                           End Function)
        End Function

        ''' <summary>
        ''' Returns a shallow copy of the given ver device specific object
        ''' </summary>
        ''' <param name="target"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function ShallowCopy(target As Ver) As Ver
            ' MemberwiseClone copies field references, so the copy shares the original's lock
            ' object and its event subscriber lists. Its strings are immutable, so replacing a
            ' value on one does not affect the other.
            Return DirectCast(target.MemberwiseClone(), Ver)
        End Function

        ''' <summary>
        ''' Checks to ensure that this device is one we understand, return whether we know this device or not.
        ''' </summary>
        ''' <param name="devicename">The devicename to lookup in the devicenode representation.</param>
        ''' <returns>bool representing whether this is a device we use or not.</returns>
        ''' <remarks>
        ''' This should be used when parsing the VER string, if it is not a known device this should be handled appropriately.
        ''' </remarks>
        Public Shared Function _devIsDeviceKnown(devicename As String) As Boolean
            ' The result starts as False, and it stays False when no DeviceNames property value
            ' matches.
            Dim isKnown = False

            ' GetProperties returns only public properties, which here are all shared Strings;
            ' their order is not guaranteed, but the result does not depend on it.
            For Each pProp As System.Reflection.PropertyInfo In GetType(Ver.DeviceNames).GetProperties()
                If (pProp IsNot Nothing) Then
                    ' For a shared property the target passed to GetValue is ignored, so passing
                    ' pProp works. The Not isKnown guard skips further Like tests after the first
                    ' match. Like must match the whole string, and its case handling follows the
                    ' file's Option Compare setting.
                    If (Not isKnown AndAlso devicename Like pProp.GetValue(pProp, New Object() {}).ToString()) Then
                        isKnown = True
                    End If
                End If
            Next

            ' True means at least one DeviceNames value matched as a pattern.
            Return isKnown
        End Function

        ''' <summary>
        ''' This must match the name given in the SapObjectAttribute on the class.
        ''' </summary>
        Public Overrides Function GetSapObjectName() As String
            Return "Version"
        End Function

        ''' <summary>
        ''' Updates at most one property and returns a list naming it if its value changed, or an
        ''' empty list otherwise. An unrecognised name also yields an empty list, and unlike the
        ''' getter it is not passed to the base.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim hasChanged As Boolean = False
            ' The value is cleaned before any comparison, so a raw value that differs only in what
            ' CleanString removes counts as unchanged.
            Dim cleanValue As String = Lwcp.LwcpMessageProperty.CleanString(value)

            ' Names are matched ignoring case, so "lwrpversion" selects LwrpVersion.
            If (String.Equals(PropertyName, NameOf(LwrpVersion), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LwrpVersion <> cleanValue) Then
                    Me.LwrpVersion = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(DeviceName), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.DeviceName <> cleanValue) Then
                    ' Going through the property raises _devNewDeviceName as well as marking the
                    ' change.
                    Me.DeviceName = cleanValue
                    hasChanged = True
                End If


            ElseIf (String.Equals(PropertyName, NameOf(SystemVersion), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.SystemVersion <> cleanValue) Then
                    ' Going through the property raises _devSystemVersionChanged.
                    Me.SystemVersion = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(LivewireSourceCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LivewireSourceCount <> cleanValue) Then
                    ' This also re-derives LivewireSourceIoCount and LivewireSourceChannelCount,
                    ' but only the name passed in is reported as changed.
                    Me.LivewireSourceCount = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(LivewireSourceIoCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LivewireSourceIoCount <> cleanValue) Then
                    ' A direct write here leaves LivewireSourceCount as it was.
                    Me.LivewireSourceIoCount = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(LivewireSourceChannelCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LivewireSourceChannelCount <> cleanValue) Then
                    Me.LivewireSourceChannelCount = cleanValue
                    hasChanged = True
                End If

            ElseIf (String.Equals(PropertyName, NameOf(LivewireDestinationCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LivewireDestinationCount <> cleanValue) Then
                    Me.LivewireDestinationCount = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(GeneralPurposeInputCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.GeneralPurposeInputCount <> cleanValue) Then
                    Me.GeneralPurposeInputCount = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(GeneralPurposeOutputCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.GeneralPurposeOutputCount <> cleanValue) Then
                    Me.GeneralPurposeOutputCount = cleanValue
                    hasChanged = True
                End If

            ElseIf (String.Equals(PropertyName, NameOf(LivewireIntercom), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.LivewireIntercom <> cleanValue) Then
                    Me.LivewireIntercom = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(AxiaIcomVersion), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.AxiaIcomVersion <> cleanValue) Then
                    Me.AxiaIcomVersion = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(Product), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Product <> cleanValue) Then
                    Me.Product = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(Model), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Model <> cleanValue) Then
                    Me.Model = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(SoftwareVersion), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.SoftwareVersion <> cleanValue) Then
                    Me.SoftwareVersion = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(FrontPanelStat), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.FrontPanelStat <> cleanValue) Then
                    Me.FrontPanelStat = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(Key), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Key <> cleanValue) Then
                    Me.Key = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(MixConfiguration), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.MixConfiguration <> cleanValue) Then
                    Me.MixConfiguration = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(MixOutputCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.MixOutputCount <> cleanValue) Then
                    Me.MixOutputCount = cleanValue
                    hasChanged = True
                End If
            ElseIf (String.Equals(PropertyName, NameOf(MixInputCount), StringComparison.OrdinalIgnoreCase)) Then
                If (Me.MixInputCount <> cleanValue) Then
                    Me.MixInputCount = cleanValue
                    hasChanged = True
                End If
            End If


            ' A new list is returned on every call, so callers may keep or modify it freely.
            Dim propertyNames As List(Of String) = New List(Of String)

            If (hasChanged) Then
                ' The caller's spelling is echoed, not the canonical property name. For example,
                ' "devicename" comes back as "devicename".
                propertyNames.Add(PropertyName)
            End If

            Return propertyNames
        End Function

        ''' <summary>
        ''' Looks up a property by case-insensitive name and returns its string value, deferring to
        ''' the base class for names not handled here.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim sValue As Object = Nothing

            If (String.Equals(propertyName, NameOf(LwrpVersion), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LwrpVersion
            ElseIf (String.Equals(propertyName, NameOf(DeviceName), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.DeviceName

            ElseIf (String.Equals(propertyName, NameOf(SystemVersion), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.SystemVersion
            ElseIf (String.Equals(propertyName, NameOf(LivewireSourceCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LivewireSourceCount
            ElseIf (String.Equals(propertyName, NameOf(LivewireSourceIoCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LivewireSourceIoCount
            ElseIf (String.Equals(propertyName, NameOf(LivewireSourceChannelCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LivewireSourceChannelCount
            ElseIf (String.Equals(propertyName, NameOf(LivewireDestinationCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LivewireDestinationCount
            ElseIf (String.Equals(propertyName, NameOf(GeneralPurposeInputCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.GeneralPurposeInputCount
            ElseIf (String.Equals(propertyName, NameOf(GeneralPurposeOutputCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.GeneralPurposeOutputCount

            ElseIf (String.Equals(propertyName, NameOf(LivewireIntercom), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.LivewireIntercom
            ElseIf (String.Equals(propertyName, NameOf(AxiaIcomVersion), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.AxiaIcomVersion
            ElseIf (String.Equals(propertyName, NameOf(Product), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.Product
            ElseIf (String.Equals(propertyName, NameOf(Model), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.Model
            ElseIf (String.Equals(propertyName, NameOf(SoftwareVersion), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.SoftwareVersion
            ElseIf (String.Equals(propertyName, NameOf(FrontPanelStat), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.FrontPanelStat
            ElseIf (String.Equals(propertyName, NameOf(Key), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.Key
            ElseIf (String.Equals(propertyName, NameOf(MixConfiguration), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.MixConfiguration
            ElseIf (String.Equals(propertyName, NameOf(MixOutputCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.MixOutputCount
            ElseIf (String.Equals(propertyName, NameOf(MixInputCount), StringComparison.OrdinalIgnoreCase)) Then
                sValue = Me.MixInputCount
            End If

            ' The base is consulted when no name matched, or when the matched property holds
            ' Nothing. Because the constructor starts every field at "", the second case arises
            ' only after something has stored Nothing.
            If (sValue Is Nothing) Then
                sValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return sValue
        End Function
#End Region


    End Class
End Namespace
