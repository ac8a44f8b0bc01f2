' Engine-side node types ([SUB], supv, VMIX and [IN]) expose their values to generic code through
' string keys, all following one dispatch pattern. SetPropertyValueByName cleans the incoming text
' with LwcpMessageProperty.CleanString and writes it to the field that matches the key, ignoring
' case. It returns a list holding the key only when the stored value changed.
' GetPropertyValueByName turns a key into a field or a shared object member and passes anything
' unresolved to the base class. Only supv declares fields of its own: three text values, each read
' and written under the inherited m_ThreadLocker and set to String.Empty at construction.
Imports NLog
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.ENGINE

    <SapObject>
    Public Class [SUB] : Inherits Generic.Engine.[SUB]

        ''' <summary>
        ''' One logger per class, shared by its instances and named after the full type name.
        ''' </summary>
        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType([SUB]).FullName)

        Public Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.new(identifier)
        End Sub

        ''' <summary>
        ''' Only Master_Gain, ObjectName and ObjectId are written. ObjectFullName is accepted but
        ''' ignored, and any other key returns an empty list without consulting the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            ' The cleaned value, not the raw one, is what gets compared and stored.
            Dim newValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then

                ' Rewriting the same gain falls into the empty Then branch and is not reported, so
                ' callers see only real changes.
                If Master_Gain = newValue Then
                Else
                    Master_Gain = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            ' At most one entry is returned: PropertyName in the caller's own spelling.
            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function


        ''' <summary>
        ''' ObjectChildren is checked first here, but the keys are distinct, so the order of the
        ''' checks does not change the result.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase forces the base implementation even if a subclass overrides
                ' ObjectChildren.
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                ret = Master_Gain
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' A Nothing result, whether from an unknown key or a field that currently holds
            ' Nothing, defers to the base class.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

    <SapObject>
    Public Class supv : Inherits Generic.supv

        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(supv).FullName)
        ''' <summary>
        ''' Backing field for console_ip; in this class it is touched only inside the locked
        ''' property accessors and the locked constructor block.
        ''' </summary>
        Private m_Console_Ip As String
        ''' <summary>
        ''' SetPropertyValueByName below writes through this property's public setter even though
        ''' the attribute carries the RO marker.
        ''' </summary>
        <SapProperty(SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, _
                     SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.SyntaxTypes.TXT, _
                 False, True, "Ip")> _
        Public Property console_ip() As String

            Get
                ' Starts as String.Empty, which is also what the getter returns if the read lock
                ' is not obtained.
                Dim ret As String = String.Empty

                ' The field is copied to a local inside the read lock, and the local is returned
                ' after the lock is released.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Console_Ip
                    m_ThreadLocker.ExitReadLock()

                End If

                Return ret
            End Get

            Set(ByVal value As String)

                ' The assignment happens only if the write lock is obtained; otherwise the value
                ' is dropped without an error.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_Console_Ip = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Backing field for console_type, guarded by the same lock and pattern as console_ip.
        ''' </summary>
        Private m_Console_Type As String
        <SapProperty(SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, _
                     SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.SyntaxTypes.TXT, _
                 False, True)> _
        Public Property console_type() As String

            Get
                Dim ret As String = String.Empty

                ' Returns String.Empty rather than the field when the read lock is not taken.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Console_Type
                    m_ThreadLocker.ExitReadLock()

                End If

                Return ret
            End Get

            Set(ByVal value As String)

                ' The write is skipped if the lock is not obtained, as in console_ip.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_Console_Type = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Backing field for audio_mix_mode, guarded by the same lock pattern.
        ''' </summary>
        Private m_Audio_Mix_Mode As String
        ''' <summary>
        ''' This attribute differs from console_type's only in its fourth argument, False instead of
        ''' True.
        ''' </summary>
        <SapProperty(SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, _
                     SeltaVo.Pathfinder.Sap2.SapPropertyAttribute.SyntaxTypes.TXT, _
                 False, False)> _
        Public Property audio_mix_mode() As String

            Get
                Dim ret As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    ret = m_Audio_Mix_Mode
                    m_ThreadLocker.ExitReadLock()

                End If

                Return ret
            End Get

            Set(ByVal value As String)

                If m_ThreadLocker.TryEnterWriteLock(-1) Then

                    m_Audio_Mix_Mode = value

                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Runs the base constructor before touching the inherited m_ThreadLocker, then sets all
        ''' three fields to String.Empty under a single write lock. If that lock is not obtained,
        ''' they stay Nothing.
        ''' </summary>
        Sub New()
            MyBase.new()

            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Audio_Mix_Mode = String.Empty

                m_Console_Ip = String.Empty

                m_Console_Type = String.Empty

                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        ''' <summary>
        ''' Runs the parameterless constructor, then assigns Id through the property
        ''' afterwards, not through the base identifier constructor.
        ''' </summary>
        Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        ''' <summary>
        ''' Handles the three local fields first, then the inherited state, device_type and version
        ''' keys, then the name and id keys. Unknown keys return an empty list without reaching the
        ''' base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            ' The cleaned value is used for every comparison and assignment below.
            Dim newValue As String = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "console_ip", StringComparison.OrdinalIgnoreCase) Then
                ' The getter and the setter each take the lock on their own, so the comparison and
                ' the assignment are two separately locked steps. VB's = treats Nothing and
                ' String.Empty as equal, so an empty cleaned value against a field still holding
                ' Nothing reports no change.
                If console_ip = newValue Then
                Else
                    console_ip = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "console_type", StringComparison.OrdinalIgnoreCase) Then
                If console_type = newValue Then
                Else
                    console_type = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "audio_mix_mode", StringComparison.OrdinalIgnoreCase) Then
                If audio_mix_mode = newValue Then
                Else
                    audio_mix_mode = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then

                ' state, device_type and version are not declared in this class; they are reached
                ' through the base type.
                If state = newValue Then
                Else
                    state = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then

                If device_type = newValue Then
                Else
                    device_type = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then

                If version = newValue Then
                Else
                    version = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                ' ObjectFullName, matched just above, has no body, so it is accepted without
                ' effect.
                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            ' The list holds PropertyName only if one branch actually changed a value.
            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function


        ''' <summary>
        ''' The three local keys are read through their locked getters, so a failed read lock yields
        ''' String.Empty here.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "console_ip", StringComparison.OrdinalIgnoreCase) Then
                ret = console_ip
            ElseIf String.Equals(propertyName, "console_type", StringComparison.OrdinalIgnoreCase) Then
                ret = console_type
            ElseIf String.Equals(propertyName, "audio_mix_mode", StringComparison.OrdinalIgnoreCase) Then
                ret = audio_mix_mode
            ElseIf String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                ret = state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                ret = device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                ret = version

            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase skips any subclass override of ObjectChildren.
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' Also reached when a known member returns Nothing, not only for unknown keys.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

    <SapObject>
    Public Class VMIX : Inherits Generic.Engine.VMIX

        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(VMIX).FullName)

        Public Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.new(identifier)
        End Sub

        ''' <summary>
        ''' This class declares no fields of its own, so only ObjectName and ObjectId can change.
        ''' Every other key, including ObjectFullName, returns an empty list.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            Dim newValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                ' An unchanged name is not rewritten and produces no entry in the result.
                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function


        ''' <summary>
        ''' Only the shared object keys are resolved here; any other key goes straight to the base
        ''' lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' Unknown keys and Nothing-valued members both fall through to the base class.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

    <SapObject>
    Public Class [IN] : Inherits Generic.Engine.[IN]

        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType([IN]).FullName)

        Public Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.new(identifier)
        End Sub

        ''' <summary>
        ''' Handles the State, GAIN, TimeUp and TimeDown members, reached through the base type,
        ''' plus the name and id keys. Values are stored as cleaned text with no numeric parsing in
        ''' this method.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            Dim newValue As String = LwcpMessageProperty.CleanString(value)


            ' The match ignores case, so "state" and "STATE" both reach this branch, and the
            ' returned list repeats whichever spelling the caller used.
            If String.Equals(PropertyName, "State", StringComparison.OrdinalIgnoreCase) Then

                If State = newValue Then
                Else
                    State = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then

                ' Setting GAIN to its current cleaned value leaves it untouched and returns an
                ' empty list.
                If GAIN = newValue Then
                Else
                    GAIN = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then

                If TimeUp = newValue Then
                Else
                    TimeUp = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then

                If TimeDown = newValue Then
                Else
                    TimeDown = newValue
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                ' The ObjectFullName branch just above has no body, so full-name updates are
                ' ignored.
                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            ' One call yields at most one changed key.
            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function


        ''' <summary>
        ''' The four field keys come right after ObjectChildren, then the shared object keys, in the
        ''' same order as in the other types.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase forces the base ObjectChildren even if a subclass overrides it.
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                ret = State
            ElseIf String.Equals(propertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                ret = GAIN
            ElseIf String.Equals(propertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                ret = TimeUp
            ElseIf String.Equals(propertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                ret = TimeDown
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' Unresolved keys and members currently holding Nothing are handed to the base class.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

End Namespace
