' Provides the shared state and message handling for Livewire destinations, which report
' themselves as destinations and never as sources. It tracks what is routed here as a name, a SAP
' path, a PathIO and a numeric id, plus a lock state from which Locked is derived. Each field is
' guarded by m_ThreadLocker, and each setter raises OnRouterIoChanged outside the lock, only on a
' real change. SAP indications for this object's path update these values along with the inherited
' name, path, control address, host IO, description, device IO path and id. SetPropertyValueByName
' and GetPropertyValueByName give access by name and delegate whatever they do not handle to
' LivewireIO. GetStatString turns the current source id, own id and lock flag into a delimited
' string built with PcpCommand helpers.
Imports System.Net
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.VirtualDevices
Namespace Routers.Livewire.IOs
    <SapObject()>
    Public MustInherit Class LivewireDestination
        Inherits LivewireIO
        Implements IDestination

        Private m_CurrentSource As String
        Private m_CurrentSourceSapPath As SapMessageAsSapObject
        ''' <summary>
        ''' Reset to a new, empty PathIO by the constructors and whenever a "currentsourcepath"
        ''' indication fails to parse.
        ''' </summary>
        Private m_CurrentSourcePath As PathIO
        Private m_CurrentSourceId As Integer
        ''' <summary>
        ''' Starts as NoLock; the Locked property maps it to a Boolean.
        ''' </summary>
        Private m_LockState As RoutableLockStates
        ''' <summary>
        ''' Holds the same text that the CurrentSourceId setter reports as the property name in its
        ''' change event.
        ''' </summary>
        Public Shared sm_CurrentSourceId_PropertyName As String = "CurrentSourceId"

#Region "Properties"
        Public Property CurrentSource As String Implements IDestination.CurrentSource
            Get
                Dim m_return As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_return = m_CurrentSource
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_return
            End Get
            Set(ByVal value As String)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' VB string comparison treats Nothing and String.Empty as equal, so switching
                    ' between them raises no event.
                    If m_CurrentSource <> value Then
                        m_CurrentSource = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSource"))
            End Set
        End Property

        Public Property CurrentSourceSapPath As SapMessageAsSapObject Implements IDestination.CurrentSourceSapPath
            Get
                ' The new object is returned only if the read lock is not entered; otherwise the
                ' stored value replaces it.
                Dim m_return As New SapMessageAsSapObject
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_return = m_CurrentSourceSapPath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_return
            End Get
            Set(ByVal value As SapMessageAsSapObject)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' SapMessage.IsEquivalentTo decides whether the value changed, so assigning a
                    ' path it judges equivalent raises no event.
                    If Not SapMessage.IsEquivalentTo(m_CurrentSourceSapPath, value) Then
                        m_CurrentSourceSapPath = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourceSapPath"))
            End Set
        End Property

        Public Property CurrentSourcePath As PathIO Implements IDestination.CurrentSourcePath
            Get
                Dim m_return As New PathIO
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_return = m_CurrentSourcePath
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_return
            End Get
            Set(ByVal value As PathIO)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' Object.Equals is True for the same reference or when both are Nothing, and
                    ' False when only one is Nothing. Otherwise it defers to PathIO's Equals.
                    If Not Object.Equals(m_CurrentSourcePath, value) Then
                        m_CurrentSourcePath = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourcePath"))
            End Set

        End Property

        Public Property CurrentSourceId As Integer Implements IDestination.CurrentSourceId
            Get
                Dim m_return As Integer = 0
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_return = m_CurrentSourceId
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_return
            End Get
            Set(ByVal value As Integer)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_CurrentSourceId <> value Then
                        m_CurrentSourceId = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourceId"))
            End Set

        End Property

        Public Property LockState As RoutableLockStates Implements IDestination.LockState
            Get
                Dim m_return As RoutableLockStates = RoutableLockStates.NoLock
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_return = m_LockState
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_return
            End Get
            Set(ByVal value As RoutableLockStates)
                Dim m_SiteValue As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_LockState <> value Then
                        m_LockState = value
                        m_SiteValue = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If m_SiteValue Then OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "LockState"))
            End Set
        End Property
        ''' <summary>
        ''' ExternalLock, InternalSofwareLock, LockedUser and LockedSystem count as locked.
        ''' TransparentLock, OutOfService, NoLock and any unlisted value give False.
        ''' </summary>
        Public ReadOnly Property Locked As Boolean Implements IDestination.Locked
            Get
                Dim returnValue = False
                ' LockState is read once through its property, so the read lock is held only for
                ' that read.
                Select Case LockState
                    Case RoutableLockStates.ExternalLock
                        returnValue = True
                    Case RoutableLockStates.InternalSofwareLock, RoutableLockStates.LockedUser, RoutableLockStates.LockedSystem
                        returnValue = True
                    Case RoutableLockStates.NoLock
                        returnValue = False
                    Case RoutableLockStates.OutOfService
                        returnValue = False
                    Case RoutableLockStates.TransparentLock
                        returnValue = False
                End Select
                Return returnValue
            End Get
        End Property


        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadWrite, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsDestination As Boolean
            Get
                ' This value is fixed for every destination type, and GetPropertyValueByName
                ' reports it.
                Return True
            End Get
        End Property

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.ReadWrite, SapPropertyAttribute.SyntaxTypes.Bool, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property IsSource As Boolean
            Get
                Return False
            End Get
        End Property
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Every constructor gives these fields non-Nothing defaults under the write lock, so the
        ''' getters return empty objects until a setter replaces them.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_CurrentSource = String.Empty
                m_CurrentSourceSapPath = New SapMessageAsSapObject
                m_CurrentSourcePath = New PathIO
                m_CurrentSourceId = 0
                m_LockState = RoutableLockStates.NoLock
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_CurrentSource = String.Empty
                m_CurrentSourceSapPath = New SapMessageAsSapObject
                m_CurrentSourcePath = New PathIO
                m_CurrentSourceId = 0
                m_LockState = RoutableLockStates.NoLock
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_CurrentSource = String.Empty
                m_CurrentSourceSapPath = New SapMessageAsSapObject
                m_CurrentSourcePath = New PathIO
                m_CurrentSourceId = 0
                m_LockState = RoutableLockStates.NoLock
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' Each of the three values is followed by PcpCommand.sm_End255, and the string ends with a
        ''' space. For example, CurrentSourceId 12 and Id 3 give "12", separator, "3", separator,
        ''' GetTorF's text for Locked, separator, then " ".
        ''' </summary>
        Public Overridable Function GetStatString(ByVal source As ISource) As String Implements IDestination.GetStatString
            Dim retval As String = String.Empty
            Dim fmt As String = "{1}{0}{2}{0}{3}{0} "
            retval = String.Format(fmt, PcpCommand.sm_End255, CurrentSourceId, Id, PcpCommand.GetTorF(Locked))
            Return retval
        End Function

        ''' <summary>
        ''' Unlike the audio source, this override does not call the base method first. It applies
        ''' the listed fields only for messages whose ObjectPath matches SapPath, ignoring case.
        ''' </summary>
        Public Overrides Sub ProcessSapIoMessage(ByVal message As SapMessage)

            Dim classicId As Integer
            ' The "path" and "currentsourcepath" cases share io, and each TryParse overwrites it.
            Dim io As PathIO = New PathIO
            Dim ip As IPAddress = IPAddress.Any

            If String.Equals(message.ObjectPath, SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase) Then
                For Each prop As SapMessageProperty In message.GetPropertyList.Values
                    ' Property names are compared in lower case.
                    Select Case prop.Name.ToLower
                        Case "name"
                            Name = prop.Value
                        ' Cases with no body are accepted and change nothing.
                        Case "lastcontact"
                        Case "routeriotype"
                        Case "routerlevel"
                        Case "path"
                            ' Path is set first and then read back to derive ControlIp and HostIo,
                            ' so both follow the newly parsed path. A value that fails to parse
                            ' changes none of the three.
                            If PathIO.TryParse(prop.Value, io) Then
                                Path = io
                                ' If the cleaned ControlPortHostIp text is not a valid address,
                                ' ControlIp keeps its previous value.
                                If IPAddress.TryParse(Net.IpExtensions.CleanIpString(Path.ControlPortHostIp), ip) Then
                                    ControlIp = ip
                                End If
                                HostIo = Path.HostIoId
                            End If
                        Case "alias"
                        Case "description"
                            Description = prop.Value
                        Case "sapdeviceiopath"
                            ' Blank values are skipped, so an empty indication does not clear an
                            ' existing SapDeviceIoPath. Any other text is wrapped as an Indi
                            ' message object.
                            If Not String.IsNullOrWhiteSpace(prop.Value) Then
                                SapDeviceIoPath = New SapMessageAsSapObject(SapMessage.Operations.Indi, prop.Value, Nothing, Nothing)
                            End If
                        Case "hidden"
                        Case "currentsource"
                            CurrentSource = prop.Value
                        Case "previoussource"

                        Case "currentsourcepath"
                            ' A value that does not parse (a cleared route) leaves no source routed.
                            CurrentSourcePath = If(PathIO.TryParse(prop.Value, io), io, New PathIO)
                        Case "previoussourcepath"

                        Case "lockstate"
                            Dim state As RoutableLockStates
                            ' Names match without regard to case. Enum.TryParse also accepts
                            ' numeric text, so an undefined number becomes a LockState that Locked
                            ' reports as False. Unparseable text leaves the state unchanged.
                            If [Enum].TryParse(prop.Value, True, state) Then LockState = state

                        Case "classicid"

                            ' The SAP "classicid" value becomes this object's Id, which
                            ' GetStatString then reports.
                            If Int32.TryParse(prop.Value, classicId) Then
                                Me.Id = classicId
                            End If
                    End Select
                Next
            End If

        End Sub

        ''' <summary>
        ''' Returns a list holding PropertyName when a value here changed. An unknown name, an
        ''' unchanged value or text that fails to parse instead sends the original, uncleaned value
        ''' to LivewireIO.SetPropertyValueByName.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim changedProperties = New List(Of String)
            Dim hasChanged = False
            Dim test As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(PropertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase) Then
                If CurrentSource <> test Then
                    CurrentSource = test
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "CurrentSourceSapPath", StringComparison.OrdinalIgnoreCase) Then
                Dim inValue As SapMessageAsSapObject = Nothing
                ' CR LF is appended to the cleaned text before it is handed to Parse. A Nothing
                ' result leaves the path unchanged and lets the name reach the base.
                inValue = SapMessageAsSapObject.Parse(test & New String(ControlChars.CrLf))
                If inValue IsNot Nothing Then
                    If Not SapMessage.IsEquivalentTo(CurrentSourceSapPath, inValue) Then
                        CurrentSourceSapPath = inValue
                        hasChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "CurrentSourcePath", StringComparison.OrdinalIgnoreCase) Then
                Dim inValue As PathIO = Nothing
                ' inValue starts as Nothing and is filled only when TryParse succeeds.
                If PathIO.TryParse(test, inValue) Then
                    If Not Object.Equals(CurrentSourcePath, inValue) Then
                        CurrentSourcePath = inValue
                        hasChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "CurrentSourceId", StringComparison.OrdinalIgnoreCase) Then
                Dim inValue As Integer
                If Int32.TryParse(test, inValue) Then
                    If CurrentSourceId <> inValue Then
                        CurrentSourceId = inValue
                        hasChanged = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "LockState", StringComparison.OrdinalIgnoreCase) Then
            End If
            If hasChanged Then
                changedProperties.Add(PropertyName)
            ElseIf changedProperties.Count = 0 Then
                'Try the parent one
                changedProperties = MyBase.SetPropertyValueByName(PropertyName, value)
            End If
            Return changedProperties
        End Function

        ''' <summary>
        ''' Integer, enum and Boolean results box to non-Nothing values and never reach the base.
        ''' String or object properties holding Nothing, and unknown names, fall through to
        ''' LivewireIO.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnProperty As Object = Nothing
            If String.Equals(propertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = CurrentSource
            ElseIf String.Equals(propertyName, "CurrentSourceSapPath", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = CurrentSourceSapPath
            ElseIf String.Equals(propertyName, "CurrentSourcePath", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = CurrentSourcePath
            ElseIf String.Equals(propertyName, "CurrentSourceId", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = CurrentSourceId
            ElseIf String.Equals(propertyName, "LockState", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = LockState
            ElseIf String.Equals(propertyName, "Locked", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = Locked
            ElseIf String.Equals(propertyName, "IsDestination", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = IsDestination
            ElseIf String.Equals(propertyName, "IsSource", StringComparison.OrdinalIgnoreCase) Then
                returnProperty = IsSource
            End If
            If returnProperty Is Nothing Then
                'Try the parent one
                returnProperty = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnProperty
        End Function
#End Region


    End Class
End Namespace
