' Models the intercom settings of an LWRP element as six string properties, each read and written
' under the inherited m_ThreadLocker reader/writer lock. Values enter by name through
' SetPropertyValueByName, which cleans them and reports the names that changed. Values leave
' through GetPropertyValueByName or through ToString, which builds the attribute line by
' reflecting over AttributeNames and reading the Icom properties with the same names. IsSet and
' the read-only DeviceIncludesIcom derive presence from the stored values, and the = operator
' compares all six settings. The attribute/property lookups are static dictionaries built once in
' the shared constructor.
Imports System.ComponentModel
Imports System.Reflection
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements

    <SapObject()> _
    Public Class Icom
        Inherits LwrpElement

#Region "SAP Stuff"

        ''' <summary>
        ''' Shared properties whose values are the LWRP attribute tokens. ToString pairs each
        ''' property here with the Icom property of the same name, so a name added here must match
        ''' an Icom property to be emitted. The shared constructor repeats these tokens as literals,
        ''' so changing a value here does not change the lookup dictionaries.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property IntercomLabel As String = "LABL"
            Public Shared Property TriggerLevel As String = "TRGL"
            Public Shared Property DropFlash As String = "DROPFLASH"
            Public Shared Property DimLevel As String = "DIML"
            Public Shared Property EthernetInterfaceId As String = "IFID"
            Public Shared Property LatchTimeout As String = "LATCH"
        End Class

        ''' <summary>
        ''' Fields start empty so that IsSet reports False for a new instance.
        ''' </summary>
        Private m_IntercomLabel As String = String.Empty
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property IntercomLabel As String
            Get
                Dim returnValue = String.Empty
                ' A timeout of -1 waits without limit. If the lock is not taken, the getter
                ' returns String.Empty instead of the field.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_IntercomLabel
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                ' Writes under the same lock. If the lock is not taken, the assignment is skipped
                ' without notice.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_IntercomLabel = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_TriggerLevel As String = String.Empty
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property TriggerLevel As String
            Get
                Dim returnValue = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_TriggerLevel
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_TriggerLevel = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Byte values 1 to 8, with Description attributes carrying display text. TriggerLevel
        ''' itself stores text, so its setter does not enforce this range.
        ''' </summary>
        Public Enum TriggerLevels As Byte
            <Description("8 - Highest (Mute lower priority sources)")> Highest = 8
            <Description("7 - High (Mute lower proiority sources)")> High = 7
            <Description("6 - Above Normal - (Dim lower priority; Mute LP and IFB)")> AboveNormal = 6
            <Description("5 - Above Normal - (Dim lower priority; Mute LP and IFB)")> LessAboveNormal = 5
            <Description("4 - Normal - (Dim lower priority sources; Mute IFB)")> [Default] = 4
            <Description("3 - LowerPriority - (Dim lower priority sources; Mute IFB)")> LowPriority = 3
            <Description("2 - LowPriority - (Mute IFB)")> LowerPriority = 2
            <Description("1 - IFB")> IFB = 1
        End Enum

        Private m_DropFlash As String = String.Empty
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property DropFlash As String
            Get
                Dim returnValue = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_DropFlash
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_DropFlash = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_DimLevel As String = String.Empty
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property DimLevel As String
            Get
                Dim returnValue = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_DimLevel
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_DimLevel = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Private m_EthernetInterfaceId As String = String.Empty
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property EthernetInterfaceId As String
            Get
                Dim returnValue = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_EthernetInterfaceId
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_EthernetInterfaceId = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other fields, this one starts as Nothing. Until it is set, the getter returns
        ''' Nothing, ToString omits LATCH, and GetPropertyValueByName falls back to the base class
        ''' for this name.
        ''' </summary>
        Private m_LatchTimeout As String
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)> _
        Public Property LatchTimeout As String
            Get
                Dim returnValue = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    returnValue = m_LatchTimeout
                    m_ThreadLocker.ExitReadLock()
                End If
                Return returnValue
            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_LatchTimeout = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Computed from IsSet on each read, so it cannot be set and always follows the current
        ''' field values.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.BOL)> _
        Public ReadOnly Property DeviceIncludesIcom As Boolean
            Get
                Return IsSet()
            End Get
        End Property

        ''' <summary>
        ''' A shared dictionary; the property returns this same instance to every Icom.
        ''' </summary>
        Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)
        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Dim returnValue = sm_AttributeToPropertyNameLookup
                Return returnValue
            End Get
        End Property

        Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)
        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Dim returnReference = sm_PropertyNameToAttributeLookup
                Return returnReference
            End Get
        End Property

        ''' <summary>
        ''' Runs once for the type. The forward map goes from attribute token to property name, and
        ''' the reverse map is built by swapping each pair, so a repeated property name would make
        ''' Add throw. Both maps ignore case, so "labl" finds IntercomLabel.
        ''' </summary>
        Shared Sub New()

            sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            With sm_AttributeToPropertyNameLookup
                .Add("LABL", NameOf(IntercomLabel))
                .Add("TRGL", NameOf(TriggerLevel))
                .Add("DROPFLASH", NameOf(DropFlash))
                .Add("DIML", NameOf(DimLevel))
                .Add("IFID", NameOf(EthernetInterfaceId))
                .Add("LATCH", NameOf(LatchTimeout))
            End With

            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            For Each pair In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(pair.Value, pair.Key)
            Next

        End Sub

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Icom
        End Function

        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        ''' <summary>
        ''' Instance shortcut to the shared ShallowCopy, with the same sharing of reference-type
        ''' fields.
        ''' </summary>
        Public Function ShallowCopy() As Icom
            Return Icom.ShallowCopy(Me)
        End Function

        ''' <summary>
        ''' True when any one of label, trigger level, drop flash, dim level or Ethernet interface
        ''' id is non-empty. LatchTimeout is not considered, so an Icom with only a latch timeout
        ''' reports False. Fields are read directly, except TriggerLevel, which goes through its
        ''' locked getter.
        ''' </summary>
        Public Function IsSet() As Boolean

            Dim isICOM_Set = False

            If (m_IntercomLabel <> String.Empty) OrElse
                (TriggerLevel <> String.Empty) OrElse
                (m_DropFlash <> String.Empty) OrElse
                (m_DimLevel <> String.Empty) OrElse
                (m_EthernetInterfaceId <> String.Empty) Then

                isICOM_Set = True

            End If

            Return isICOM_Set

        End Function

        ''' <summary>
        ''' Starts from the ICOM element name and appends " TOKEN:value" for each AttributeNames
        ''' entry whose Icom property is non-empty. For example, a label of "Desk" and a trigger
        ''' level of "4", with the rest empty, yield the element name followed by " LABL:Desk
        ''' TRGL:4". The tokens appear in whatever order reflection returns the properties.
        ''' </summary>
        Public Overloads Shared Function ToString(source As Icom) As String

            Dim elementName As String = LwrpRoot.ElementNames.Icom

            Dim targetType As Type = GetType(Icom.AttributeNames)

            Dim sourceProperty As PropertyInfo

            Dim sourcePropertyValue As Object
            Dim sourcePropertyStringValue As String

            For Each LwrpPropertyName As PropertyInfo In targetType.GetProperties

                If (LwrpPropertyName IsNot Nothing) Then

                    ' Matches by property name, so AttributeNames property names must equal Icom
                    ' property names exactly; GetProperty is case-sensitive by default.
                    sourceProperty = source.GetType.GetProperty(LwrpPropertyName.Name)

                    If (sourceProperty IsNot Nothing) Then

                        sourcePropertyValue = sourceProperty.GetValue(source, New Object() {})

                        If (sourcePropertyValue IsNot Nothing) Then

                            sourcePropertyStringValue = sourcePropertyValue.ToString

                            If (Not String.IsNullOrEmpty(sourcePropertyStringValue)) Then

                                ' For a shared property the target object passed to GetValue is
                                ' ignored, so this reads the attribute token itself.
                                elementName &= String.Format(" {0}:{1}",
                                                             LwrpPropertyName.GetValue(LwrpPropertyName, New Object() {}),
                                                             sourcePropertyStringValue)

                            End If

                        End If

                    End If

                End If

            Next

            Return elementName

        End Function

        ''' <summary>
        ''' Defined through =, so the two operators stay consistent, including the Nothing cases.
        ''' </summary>
        Public Shared Operator <>(icom As Icom, icom2 As Icom) As Boolean
            Return Not icom = icom2
        End Operator

        Public Shared Operator =(icom As Icom, icom2 As Icom) As Boolean
            ' Two Nothing values are equal, and exactly one Nothing is not equal. Otherwise all
            ' six settings must match. And, not AndAlso, is used, so every property is read even
            ' after a mismatch, each under its own read lock. VB string = treats Nothing and "" as
            ' equal, so an unset LatchTimeout matches an empty one.
            If icom Is Nothing OrElse icom2 Is Nothing Then Return icom Is icom2
            Dim result As Boolean = True
            result = result And (icom.DimLevel = icom2.DimLevel)
            result = result And (icom.DropFlash = icom2.DropFlash)
            result = result And (icom.IntercomLabel = icom2.IntercomLabel)
            result = result And (icom.TriggerLevel = icom2.TriggerLevel)
            result = result And (icom.EthernetInterfaceId = icom2.EthernetInterfaceId)
            result = result And (icom.LatchTimeout = icom2.LatchTimeout)
            Return result
        End Operator

        ''' <summary>
        ''' MemberwiseClone copies fields one to one, so the copy shares every reference-type field
        ''' with target, including the lock object. A Nothing target raises NullReferenceException.
        ''' </summary>
        Public Shared Function ShallowCopy(target As Icom) As Icom

            Dim returnObject = CType(target.MemberwiseClone, Icom)

            Return returnObject

        End Function

        ''' <summary>
        ''' Cleans the value, compares it with the current property and assigns only when they
        ''' differ. Returns a one-item list holding the caller's PropertyName spelling when a value
        ''' changed, and an empty list otherwise. Names not listed here, including
        ''' DeviceIncludesIcom, change nothing and are not passed to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim changedProperties = New List(Of String)

            Dim isChanged As Boolean = False
            Dim cleansedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, NameOf(IntercomLabel), StringComparison.OrdinalIgnoreCase) Then

                If IntercomLabel <> cleansedValue Then
                    IntercomLabel = cleansedValue
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(TriggerLevel), StringComparison.OrdinalIgnoreCase) Then

                If TriggerLevel <> cleansedValue Then
                    TriggerLevel = cleansedValue
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(DropFlash), StringComparison.OrdinalIgnoreCase) Then

                If DropFlash <> cleansedValue Then
                    DropFlash = cleansedValue
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(DimLevel), StringComparison.OrdinalIgnoreCase) Then

                If DimLevel <> cleansedValue Then
                    DimLevel = cleansedValue
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(EthernetInterfaceId), StringComparison.OrdinalIgnoreCase) Then

                If EthernetInterfaceId <> cleansedValue Then
                    EthernetInterfaceId = cleansedValue
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(LatchTimeout), StringComparison.OrdinalIgnoreCase) Then

                If LatchTimeout <> cleansedValue Then
                    LatchTimeout = cleansedValue
                    isChanged = True
                End If

            End If

            If isChanged Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties

        End Function

        ''' <summary>
        ''' Matches names ignoring case. When none matches, or the matched value is Nothing (for
        ''' example an unset LatchTimeout), the base class lookup is used with the same name.
        ''' DeviceIncludesIcom comes back as a boxed Boolean and is never Nothing.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, NameOf(IntercomLabel), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.IntercomLabel

            ElseIf String.Equals(propertyName, NameOf(TriggerLevel), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.TriggerLevel

            ElseIf String.Equals(propertyName, NameOf(DropFlash), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.DropFlash

            ElseIf String.Equals(propertyName, NameOf(DimLevel), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.DimLevel

            ElseIf String.Equals(propertyName, NameOf(EthernetInterfaceId), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.EthernetInterfaceId

            ElseIf String.Equals(propertyName, NameOf(LatchTimeout), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.LatchTimeout

            ElseIf String.Equals(propertyName, NameOf(DeviceIncludesIcom), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.DeviceIncludesIcom

            End If

            If returnValue Is Nothing Then

                returnValue = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return returnValue

        End Function

#End Region

    End Class

End Namespace
