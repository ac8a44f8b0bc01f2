' Holds the settings of one LWRP Set element as seven text properties: clock priority, clock
' address, clock mode, advertisement IP, receive buffer, and NIC address and name. Every field
' read and write goes through the reader-writer lock m_ThreadLocker, which is not declared in this
' class. The shared constructor builds a case-insensitive map from wire attribute names to
' property names, plus its inverse, and the base-class overrides return both maps.
' SetPropertyValueByName and GetPropertyValueByName pick a property by its case-insensitive name.
' ToString passes the nested AttributeNames type to LwrpElement.ToString, and Equals compares
' through the LwrpElement equality operator.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwrp
Imports SeltaVo.Pathfinder.Lwrp.Elements
Imports System.ComponentModel
Imports SeltaVo.Pathfinder.Lwcp.LwcpMessageProperty

Namespace Lwrp.Elements
    <SapObjectAttribute()>
    Public Class [Set]
        Inherits LwrpElement
        ''' <summary>
        ''' Maps wire attribute names such as "LWCLK_PRIO" to property names, ignoring case. It is
        ''' filled once in the shared constructor and shared by every instance.
        ''' </summary>
        Private Shared ReadOnly sm_AttributeToPropertyNameLookup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Inverse of the attribute map, keyed by property name. It is assigned only in the shared
        ''' constructor, after the forward map is complete.
        ''' </summary>
        Private Shared ReadOnly sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)

        Public Overrides ReadOnly Property AttributeToPropertyNameLookup() As Dictionary(Of String, String)
            Get
                Return sm_AttributeToPropertyNameLookup
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup() As Dictionary(Of String, String)
            Get
                Return sm_PropertyNameToAttributeLookup
            End Get
        End Property

        ''' <summary>
        ''' Runs once, before the type is first used. A duplicate key in either Add sequence throws,
        ''' and inside a shared constructor that surfaces as a TypeInitializationException. A new
        ''' attribute needs an Add here, a property and a branch in both name-based methods below,
        ''' and an entry in AttributeNames.
        ''' </summary>
        Shared Sub New()
            sm_AttributeToPropertyNameLookup.Add("LWCLK_PRIO", NameOf(LivewireClockPriority))
            sm_AttributeToPropertyNameLookup.Add("LWCLK_ADDR", NameOf(LivewireClockAddress))
            sm_AttributeToPropertyNameLookup.Add("LWCLK_MODE", NameOf(LivewireClockMode))
            sm_AttributeToPropertyNameLookup.Add("ADIP", NameOf(AdvertisementIP))
            sm_AttributeToPropertyNameLookup.Add("RXBUFF", NameOf(StandardAudioReceiveBuffer))
            sm_AttributeToPropertyNameLookup.Add("NIC_IPADDR", NameOf(NetworkInterfaceController_IpAddress))
            sm_AttributeToPropertyNameLookup.Add("NIC_NAME", NameOf(NetworkInterfaceController_Name))

            ' Built only after all forward entries exist, so the loop sees the full set. For
            ' example, the pair "LWCLK_PRIO" -> "LivewireClockPriority" becomes
            ' "LivewireClockPriority" -> "LWCLK_PRIO". The comparer also ignores case, matching
            ' the forward map.
            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each kvLookup As KeyValuePair(Of String, String) In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(kvLookup.Value, kvLookup.Key)
            Next
        End Sub

        ''' <summary>
        ''' Sets every field to an empty string under the write lock, so the getters return ""
        ''' rather than Nothing on a new instance. With a timeout of -1 the call waits as long as
        ''' needed for the lock. If the call returns False, the fields keep their default of
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_LivewireClockPriority = ""
                m_LivewireClockAddress = ""
                m_LivewireClockMode = ""
                m_LiveAudio_802_1q_Tagging = ""
                m_LiveAudio_802_1q_VLan = ""
                m_LiveAudio_802_1p_Priority = ""
                m_LiveAudio_Ip_Tos = ""
                m_StanAudio_802_1q_Tagging = ""
                m_StanAudio_802_1q_VLan = ""
                m_StanAudio_802_1p_Priority = ""
                m_StanAudio_Ip_Tos = ""
                m_StanAudio_RxBuffer = ""
                m_AdvertisementIp = ""
                m_NetworkInterfaceController_IpAddress = ""
                m_NetworkInterfaceController_Name = ""
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Clock priority levels 0 to 7. The unassigned members take the next value:
        ''' AlmostAlwaysSlave 1, AlmostSlave 2, SecondaryMaster 4, PrimaryMaster 5 and
        ''' AlmostAlwaysMaster 6. The matching property stores its value as a string, not as this
        ''' enum.
        ''' </summary>
        Public Enum LivewireClockPriorities As Byte
            AlwaysSlave = 0
            AlmostAlwaysSlave
            AlmostSlave
            [Default] = 3
            SecondaryMaster
            PrimaryMaster
            AlmostAlwaysMaster
            AlwaysMaster = 7
        End Enum

        ''' <summary>
        ''' IpLowRate takes the value 2 because it follows Ethernet = 1. IpHighRate is set to 10, so
        ''' the values 3 to 9 are not members.
        ''' </summary>
        Public Enum LivewireClockModes As Byte
            Ethernet = 1
            IpLowRate
            IpHighRate = 10
        End Enum

        ''' <summary>
        ''' All of these fields are strings. Seven of them back the public properties below. Each
        ''' one is read or written only while m_ThreadLocker is held.
        ''' </summary>
        Private m_LivewireClockPriority As String
        Private m_LivewireClockAddress As String
        Private m_LivewireClockMode As String
        Private m_LiveAudio_802_1q_Tagging As String
        Private m_LiveAudio_802_1q_VLan As String
        Private m_LiveAudio_802_1p_Priority As String
        Private m_LiveAudio_Ip_Tos As String
        Private m_StanAudio_802_1q_Tagging As String
        Private m_StanAudio_802_1q_VLan As String
        Private m_StanAudio_802_1p_Priority As String
        Private m_StanAudio_Ip_Tos As String
        Private m_StanAudio_RxBuffer As String
        Private m_AdvertisementIp As String
        Private m_NetworkInterfaceController_IpAddress As String
        Private m_NetworkInterfaceController_Name As String

        ''' <summary>
        ''' The attribute marks the property read-only text for the Sap metadata, but the setter
        ''' stays public and SetPropertyValueByName uses it.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireClockPriority() As String
            Get
                ' Defaults to String.Empty, so a failed read-lock attempt returns "" instead of
                ' the field value.
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_LivewireClockPriority

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                ' Writes the value as given, with no check or change test. SetPropertyValueByName
                ' does the comparison before calling this setter.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_LivewireClockPriority = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireClockAddress() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_LivewireClockAddress

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_LivewireClockAddress = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property LivewireClockMode() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_LivewireClockMode

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_LivewireClockMode = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property AdvertisementIP() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_AdvertisementIp

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_AdvertisementIp = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property StandardAudioReceiveBuffer() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_StanAudio_RxBuffer

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_StanAudio_RxBuffer = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property NetworkInterfaceController_IpAddress() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_NetworkInterfaceController_IpAddress

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_NetworkInterfaceController_IpAddress = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Of the properties in this class, only this one also carries ForceQuotes.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO,
            SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", ""),
            ForceQuotes()>
        Public Property NetworkInterfaceController_Name() As String
            Get
                Dim rValue As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    rValue = m_NetworkInterfaceController_Name

                    m_ThreadLocker.ExitReadLock()
                End If

                Return rValue
            End Get
            Set(ByVal value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_NetworkInterfaceController_Name = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' These names must stay identical to the keys added in the shared constructor. ToString
        ''' reads this type to produce the wire output. The properties are shared and writable, so a
        ''' change to one affects every instance.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property LivewireClockPriority As String = "LWCLK_PRIO"
            Public Shared Property LivewireClockAddress As String = "LWCLK_ADDR"
            Public Shared Property LivewireClockMode As String = "LWCLK_MODE"
            Public Shared Property AdvertisementIP As String = "ADIP"
            Public Shared Property StandardAudioReceiveBuffer As String = "RXBUFF"
            Public Shared Property NetworkInterfaceController_IpAddress As String = "NIC_IPADDR"
            Public Shared Property NetworkInterfaceController_Name As String = "NIC_NAME"
        End Class

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Set
        End Function

        ''' <summary>
        ''' Delegates to the shared overload below, which formats through LwrpElement.ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function
        ''' <summary>
        ''' A Nothing argument throws the exception built by Validate.NotNothing instead of
        ''' returning False. Any other argument goes to the shared Equals.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim objException As Exception

            objException = Validate.NotNothing(Function() obj)

            If objException Is Nothing Then
                Return Equals(Me, obj)
            Else
                Throw objException
            End If
        End Function
        ''' <summary>
        ''' Returns a memberwise copy of this instance; see the shared overload.
        ''' </summary>
        Public Overloads Function ShallowCopy() As [Set]
            Return ShallowCopy(Me)
        End Function
        ''' <summary>
        ''' Passes the AttributeNames type and the Set element name to the base formatter. The last
        ''' argument is Nothing.
        ''' </summary>
        Public Overloads Shared Function ToString(ByVal source As [Set]) As String
            Return LwrpElement.ToString(source, GetType(AttributeNames), LwrpRoot.ElementNames.Set, Nothing)
        End Function
        ''' <summary>
        ''' If either argument is Nothing, this throws ArgumentNullException. If either argument is
        ''' not a Set, it returns False; for example, Equals(aSet, "x") leaves B as Nothing and
        ''' yields False. Only when both are Set does it compare them through the LwrpElement
        ''' equality operator.
        ''' </summary>
        Public Overloads Shared Function Equals(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
            Dim rValue As Boolean = False
            Dim A As [Set]
            Dim B As [Set]

            If (obj1) Is Nothing OrElse (obj2 Is Nothing) Then
                Throw New ArgumentNullException()
            Else
                A = TryCast(obj1, [Set])
                B = TryCast(obj2, [Set])

                If (Not (A Is Nothing)) AndAlso (Not (B Is Nothing)) Then
                    rValue = (CType(A, LwrpElement) = CType(B, LwrpElement))
                End If
            End If
            Return rValue
        End Function
        ''' <summary>
        ''' MemberwiseClone copies every instance field, inherited ones included, so any
        ''' reference-typed field is shared with the copy. The string values are immutable, so later
        ''' setter calls on one object do not change the other. A Nothing target throws
        ''' NullReferenceException.
        ''' </summary>
        Public Overloads Shared Function ShallowCopy(ByVal target As [Set]) As [Set]
            Return CType(target.MemberwiseClone(), [Set])
        End Function
        ''' <summary>
        ''' Cleans the value with CleanString, finds the property by case-insensitive name, and
        ''' writes only when the cleaned value differs from the current one. The return is a list
        ''' holding PropertyName, in the caller's casing, when a write happened, and an empty list
        ''' otherwise. Unknown names also give an empty list; unlike GetPropertyValueByName, this
        ''' method does not pass them to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim blnSuccess As Boolean = False
            Dim strValue As String = CleanString(value)

            If String.Equals(NameOf(LivewireClockPriority), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                ' The getter and setter take the lock separately, so the compare and the write are
                ' not one locked step. If LivewireClockPriority already equals the cleaned value,
                ' nothing is written and the result stays empty.
                If Not LivewireClockPriority = strValue Then
                    LivewireClockPriority = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(LivewireClockAddress), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not LivewireClockAddress = strValue Then
                    LivewireClockAddress = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(LivewireClockMode), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not LivewireClockMode = strValue Then
                    LivewireClockMode = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(AdvertisementIP), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not AdvertisementIP = strValue Then
                    AdvertisementIP = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(StandardAudioReceiveBuffer), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not StandardAudioReceiveBuffer = strValue Then
                    StandardAudioReceiveBuffer = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(NetworkInterfaceController_IpAddress), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not NetworkInterfaceController_IpAddress = strValue Then
                    NetworkInterfaceController_IpAddress = strValue
                    blnSuccess = True
                End If
            ElseIf String.Equals(NameOf(NetworkInterfaceController_Name), PropertyName, StringComparison.OrdinalIgnoreCase) Then
                If Not NetworkInterfaceController_Name = strValue Then
                    NetworkInterfaceController_Name = strValue
                    blnSuccess = True
                End If
            End If

            ' A caller can treat a non-empty list as "one property changed". For example, a call
            ' with "livewireclockmode" that changes the value returns a list holding
            ' "livewireclockmode".
            Dim lstChanged As New List(Of String)
            If blnSuccess Then
                lstChanged.Add(PropertyName)
            End If
            Return lstChanged
        End Function
        ''' <summary>
        ''' Returns the matching property value as Object. The name comparison ignores case, so
        ''' "adip" does not match; only property names such as "advertisementip" do.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim objRvalue As Object = Nothing

            If String.Equals(NameOf(LivewireClockPriority), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = LivewireClockPriority
            ElseIf String.Equals(NameOf(LivewireClockAddress), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = LivewireClockAddress
            ElseIf String.Equals(NameOf(LivewireClockMode), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = LivewireClockMode
            ElseIf String.Equals(NameOf(AdvertisementIP), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = AdvertisementIP
            ElseIf String.Equals(NameOf(StandardAudioReceiveBuffer), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = StandardAudioReceiveBuffer
            ElseIf String.Equals(NameOf(NetworkInterfaceController_IpAddress), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = NetworkInterfaceController_IpAddress
            ElseIf String.Equals(NameOf(NetworkInterfaceController_Name), propertyName, StringComparison.OrdinalIgnoreCase) Then
                objRvalue = NetworkInterfaceController_Name
            End If

            ' Reached both for unknown names and for a matched property whose value is Nothing. In
            ' either case the base class lookup is tried.
            If objRvalue Is Nothing Then
                objRvalue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return objRvalue
        End Function
    End Class
End Namespace
