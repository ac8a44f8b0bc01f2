' Adds three text properties (console_ip, console_type and audio_mix_mode) to the generic supv
' node. It routes them, together with the inherited state, device_type and version, through the
' name-based accessors used for LWCP properties. Each backing field is read under a read lock and
' written under a write lock on the inherited m_ThreadLocker. SetPropertyValueByName cleans the
' incoming text, compares it with the current value and writes only on a difference, reporting the
' name back. GetPropertyValueByName answers the names it knows and passes any name it cannot
' answer with a non-Nothing value to the base class.
Imports NLog

Imports SeltaVo.Core

Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.Interfaces
Imports SeltaVo.Pathfinder.Sap2


Namespace Lwcp.DataRoot.Specific.EngineAcl

    ''' <summary>
    ''' Derives from the generic supv rather than an engine type, so state, device_type and version
    ''' come from that base.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class supv
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.supv

#Region "Variables"
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType(supv).FullName)

        ''' <summary>
        ''' The constructor sets all three backing fields to String.Empty, so a read before any set
        ''' returns an empty string rather than Nothing.
        ''' </summary>
        Private m_Console_Ip As String

        Private m_Console_Type As String

        Private m_Audio_Mix_Mode As String

#End Region

#Region "Publics"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "Ip", False, "", "")>
        Public Property console_ip As String
            Get
                ' Returned as is when the read lock is not obtained, so a failed lock reads as an
                ' empty string instead of throwing.
                Dim Response As String = String.Empty

                ' A timeout of -1 waits without limit. The lock is released right after the field
                ' is copied.
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    Response = Me.m_Console_Ip
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return Response
            End Get
            Set(ByVal value As String)
                ' If the write lock is not obtained, the assignment is skipped without notice. The
                ' same pattern guards console_type and audio_mix_mode.
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_Console_Ip = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")>
        Public Property console_type As String
            Get
                Dim Response As String = String.Empty

                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    Response = Me.m_Console_Type
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return Response
            End Get
            Set(ByVal value As String)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_Console_Type = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property audio_mix_mode As String
            Get
                Dim Response As String = String.Empty

                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    Response = Me.m_Audio_Mix_Mode
                    Me.m_ThreadLocker.ExitReadLock()
                End If

                Return Response
            End Get
            Set(ByVal value As String)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_Audio_Mix_Mode = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

        Public Sub New()
            MyBase.New()

            ' The three fields are initialised inside one write-lock section. As a result, a first
            ' SetPropertyValueByName with an empty value reports no change.
            If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_Audio_Mix_Mode = System.String.Empty
                Me.m_Console_Ip = System.String.Empty
                Me.m_Console_Type = System.String.Empty
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal identifier As String)
            ' Chains to the parameterless constructor so the fields get initialised, then assigns
            ' the identifier to Id. The other node classes pass the identifier to their base
            ' constructor instead.
            Me.New()

            Me.Id = identifier
        End Sub

        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            ' CleanString runs once up front, so every branch compares and stores the cleaned
            ' text, not the raw value.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names match case-insensitively, and the first hit wins. ObjectFullName is matched
            ' but left unchanged, and an unknown name changes nothing; both return an empty list,
            ' and the base setter is never called.
            If (String.Equals(PropertyName, "console_ip", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.console_ip <> newValue) Then
                    Me.console_ip = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "console_type", StringComparison.OrdinalIgnoreCase)) Then
                ' For example, if console_type holds "A", setting "A" keeps ChangesMade False,
                ' while setting "B" stores "B" and flags a change.
                If (Me.console_type <> newValue) Then
                    Me.console_type = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "audio_mix_mode", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.audio_mix_mode <> newValue) Then
                    Me.audio_mix_mode = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase)) Then
                ' state, device_type and version are inherited members, compared and assigned
                ' through their inherited properties.
                If (Me.state <> newValue) Then
                    Me.state = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.device_type <> newValue) Then
                    Me.device_type = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.version <> newValue) Then
                    Me.version = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
            ElseIf (String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Name <> newValue) Then
                    Me.Name = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Id <> newValue) Then
                    Me.Id = newValue
                    ChangesMade = True
                End If
            End If

            ' The list holds at most one entry: PropertyName spelled exactly as the caller passed
            ' it. A changing call with "CONSOLE_TYPE" therefore returns {"CONSOLE_TYPE"}.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            If (String.Equals(propertyName, "console_ip", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.console_ip
            ElseIf (String.Equals(propertyName, "console_type", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.console_type
            ElseIf (String.Equals(propertyName, "audio_mix_mode", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.audio_mix_mode
            ElseIf (String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.state
            ElseIf (String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.device_type
            ElseIf (String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.version
            ElseIf (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                ' ObjectChildren and the three entries below it are inherited and can only be read
                ' by name, since SetPropertyValueByName has no branch for them.
                Response = Me.ObjectChildren
            ElseIf (String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectProperties
            End If

            ' The base lookup also runs when a name matched but its value is Nothing, such as an
            ' inherited version that was never set. String.Empty is not Nothing, so an empty
            ' result stops here.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function
    End Class

End Namespace
