' Models a routing destination on top of RoutingIO by adding the source currently routed to it,
' the previous source and a lock state. Every field is read and written under the m_ThreadLocker
' reader/writer lock inherited from RoutingIO, so the base constructor must run first to create
' that lock. Two parallel histories are kept: CurrentSourcePath/PreviousSourcePath as PathIO
' values and CurrentSource/PreviousSource as strings, and each setter moves the old current value
' into the previous slot. SetPropertyValueByName and GetPropertyValueByName map text property
' names onto these members and hand any name they do not settle down to RoutingIO.
Imports Newtonsoft.Json.Linq
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Local.Data
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Sap2


Namespace Internal.Routing
    <SapObject()>
    Public Class RoutingDestination
        Inherits RoutingIO
        Implements IRoutableDestination


#Region "Member Variables"

        ''' <summary>
        ''' The property accessors pass these through ShallowCopy both on the way in and on the way
        ''' out, so callers get the copy's result rather than this field's instance.
        ''' </summary>
        Protected m_CurrentSourcePath As PathIO
        Protected m_PreviousSourcePath As PathIO
        ''' <summary>
        ''' Text history of the source, rotated by the CurrentSource setter independently of the
        ''' path pair above.
        ''' </summary>
        Protected m_CurrentSource As String
        Protected m_PreviousSource As String
        Private m_LockState As RoutableLockStates


#End Region

#Region "Properties"

        Public Overridable Property CurrentSourcePath() As PathIO Implements IRoutableDestination.CurrentSourcePath
            Get
                ' Returns Nothing when no path is stored or the read lock is not obtained; a
                ' timeout of -1 makes TryEnterReadLock wait without limit instead of giving up.
                Dim oReturn As PathIO = Nothing
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    If (Me.m_CurrentSourcePath IsNot Nothing) Then
                        oReturn = Me.m_CurrentSourcePath.ShallowCopy
                    End If
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oReturn
            End Get
            Set(ByVal value As PathIO)
                Dim oActual As PathIO = Nothing

                If (value Is Nothing) Then
                    oActual = Nothing
                Else
                    ' The copy is made before the write lock is taken, so the lock covers only the
                    ' swap of the two fields.
                    oActual = value.ShallowCopy
                End If
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' The outgoing path becomes the previous one only when there was one, so
                    ' setting Nothing clears the current path but keeps the last previous path.
                    ' Because the constructors start the current path as a new, non-null PathIO,
                    ' the first assignment already replaces the seeded previous path with that
                    ' empty one.
                    If (Me.m_CurrentSourcePath IsNot Nothing) Then
                        Me.m_PreviousSourcePath = Me.m_CurrentSourcePath
                    End If
                    Me.m_CurrentSourcePath = oActual
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        Public Overridable ReadOnly Property PreviousSourcePath As PathIO Implements IRoutableDestination.PreviousSourcePath
            Get
                Dim oReturn As PathIO = Nothing
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    ' A previous path whose HostIOID is the text "undefined" counts as no history
                    ' yet, so a copy of the current path is reported in its place; otherwise a
                    ' copy of the stored previous path is returned.
                    If (Me.m_PreviousSourcePath.HostIOID = "undefined") Then
                        If (Me.m_CurrentSourcePath IsNot Nothing) Then
                            oReturn = Me.m_CurrentSourcePath.ShallowCopy
                        End If
                    Else
                        oReturn = Me.m_PreviousSourcePath.ShallowCopy
                    End If
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oReturn
            End Get
        End Property

        <SeltaVo.Pathfinder.Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overridable Property CurrentSource() As String Implements IRoutableDestination.CurrentSource
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_CurrentSource
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
            Set(ByVal value As String)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    ' The old value moves to PreviousSource on every set, even an equal one:
                    ' current "A" set to "B" gives previous "A", current "B", and setting "B"
                    ' again gives previous "B". SetPropertyValueByName only calls this when the
                    ' text differs, so that route keeps the two distinct.
                    Me.m_PreviousSource = Me.m_CurrentSource
                    Me.m_CurrentSource = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <SeltaVo.Pathfinder.Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overridable ReadOnly Property PreviousSource() As String Implements IRoutableDestination.PreviousSource
            Get
                Dim sReturn As String = String.Empty
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    sReturn = Me.m_PreviousSource
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return sReturn
            End Get
        End Property

        <SeltaVo.Pathfinder.Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.OPT, False, True, "Single:Undefined(Undefined),Unsupported(Unsupported),Unlocked(Unlocked),LockedUser(LockedUser),LockedSystem(LockedSystem)")>
        Public Overridable Property LockState() As RoutableLockStates Implements IRoutableDestination.LockState
            Get
                ' Undefined comes back only if the read lock is not obtained; the constructors
                ' start the state at Unlocked.
                Dim oReturn As RoutableLockStates = RoutableLockStates.Undefined
                If (Me.m_ThreadLocker.TryEnterReadLock(-1)) Then
                    oReturn = Me.m_LockState
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return oReturn
            End Get
            Set(ByVal value As RoutableLockStates)
                If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    Me.m_LockState = value
                    Me.m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

        <FriendlyName()>
        <SeltaVo.Pathfinder.Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Overrides ReadOnly Property FriendlyName As String
            Get
                ' Fixed-width label: "DST_", the control host IP padded with trailing spaces to 15
                ' characters, four spaces, the HostIOID left-padded with zeros to three
                ' characters, four spaces, then the name. HostIOID "7" with name "Out" ends in "
                ' 007    Out"; an id longer than three characters is kept whole.
                Return "DST_" &
                       Me.Path.ControlPortHostIp.PadRight(15) &
                       "    " &
                       Me.Path.HostIOID.PadLeft(3, "0"c) &
                       "    " &
                       Me.Name
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            ' Relies on the lock created by the base constructor. The previous path is seeded with
            ' a non-null PathIO so PreviousSourcePath has a path to inspect before any source was
            ' ever set.
            If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_CurrentSourcePath = New PathIO
                Me.m_PreviousSourcePath = New PathIO("tcp://127.0.0.1:93?l=SRC&d=src&i=undefined&t=undefined")
                Me.m_CurrentSource = String.Empty
                Me.m_PreviousSource = String.Empty
                Me.m_LockState = RoutableLockStates.Unlocked
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(routerIOType As RouterTypes)
            MyBase.New(routerIOType)
            ' Same initial state as the parameterless constructor; only the router IO type handed
            ' to the base differs.
            If (Me.m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_CurrentSourcePath = New PathIO
                Me.m_PreviousSourcePath = New PathIO("tcp://127.0.0.1:93?l=SRC&d=src&i=undefined&t=undefined")
                Me.m_CurrentSource = String.Empty
                Me.m_PreviousSource = String.Empty
                Me.m_LockState = RoutableLockStates.Unlocked
                Me.m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Builds a loopback TCP path with direction dst for a virtual IO on the default SAP port
        ''' from the master settings, with routerId as the Level and ioId as the HostIOID.
        ''' </summary>
        Public Shared Function CreateVirtualDestinationPath(routerId As String, ioId As String) As PathIO

            Dim oOutPath As New SeltaVo.Pathfinder.Net.PathIO

            With oOutPath
                .ConnectionType = PathIO.ConnectionTypes.tcp
                .ControlPortHostIp = "127.0.0.1"
                .ControlPort = File.MasterSettings.DEFAULT_SAP_PORT
                .Direction = PathIO.PathIODirectionType.dst
                .Level = routerId
                .HostIOID = ioId
                .IOType = Pathfinder.SystemIoTypes.Virtual
            End With

            Return oOutPath
        End Function

#End Region

#Region "Methods"

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bSuccess As Boolean = False
            ' Names match case-insensitively; a name handled here counts as success only after a
            ' real change, and otherwise the request falls through to RoutingIO so base properties
            ' such as Name or Path stay settable.
            Dim sActual As String = SeltaVo.Pathfinder.Lwcp.LwcpMessageProperty.CleanString(value)

            Select Case True
                Case String.Equals(PropertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase)
                    If (Me.CurrentSource <> sActual) Then
                        Me.CurrentSource = sActual
                        bSuccess = True
                    End If
                Case String.Equals(PropertyName, "LockState", StringComparison.OrdinalIgnoreCase)
                    Dim eBefore As RoutableLockStates = Me.LockState
                    ' The text is compared lowercased against the enum member names, so
                    ' "LOCKEDUSER" selects LockedUser; unknown text leaves the state as it was.
                    ' Success means the state actually changed, so setting Unlocked on an unlocked
                    ' destination ends in an empty list from the base.
                    Select Case sActual.ToLowerInvariant
                        Case RoutableLockStates.Unlocked.ToString.ToLowerInvariant
                            Me.LockState = RoutableLockStates.Unlocked
                        Case RoutableLockStates.LockedSystem.ToString.ToLowerInvariant
                            Me.LockState = RoutableLockStates.LockedSystem
                        Case RoutableLockStates.LockedUser.ToString.ToLowerInvariant
                            Me.LockState = RoutableLockStates.LockedUser
                        Case RoutableLockStates.Undefined.ToString.ToLowerInvariant
                            Me.LockState = RoutableLockStates.Undefined
                        Case RoutableLockStates.Unsupported.ToString.ToLowerInvariant
                            Me.LockState = RoutableLockStates.Unsupported
                    End Select
                    bSuccess = (Me.LockState <> eBefore)
                Case String.Equals(PropertyName, "Initialized", StringComparison.OrdinalIgnoreCase)

                    ' Accepts t, true or 1 and f, false or 0 in any case; other text changes
                    ' nothing.
                    Select Case sActual.ToLower
                        Case "t", "true", "1"
                            If (Me.Initialized <> True) Then
                                Me.Initialized = True
                                bSuccess = True
                            End If
                        Case "f", "false", "0"
                            If (Me.Initialized <> False) Then
                                Me.Initialized = False
                                bSuccess = True
                            End If
                    End Select
            End Select

            ' On a change the result holds PropertyName exactly as the caller spelled it;
            ' otherwise it is the base's list, which stays empty for unchanged values and for
            ' names neither class handles.
            Dim oOut As New List(Of String)
            If (bSuccess) Then
                oOut.Add(PropertyName)
            Else
                If (oOut.Count = 0) Then
                    oOut = MyBase.SetPropertyValueByName(PropertyName, value)
                End If
            End If

            Return oOut
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim oReturn As Object = Nothing

            ' Members of this class are tried first; an unmatched name or a value of Nothing is
            ' resolved by RoutingIO and, from there, by its own base.
            Select Case True
                Case String.Equals(propertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.CurrentSource
                Case String.Equals(propertyName, "PreviousSource", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.PreviousSource
                Case String.Equals(propertyName, "LockState", StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.LockState
                Case String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase)
                    oReturn = Me.FriendlyName
            End Select

            If (oReturn Is Nothing) Then
                oReturn = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return oReturn
        End Function


#End Region

    End Class
End Namespace
