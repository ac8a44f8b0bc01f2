' Models a virtual destination: a VirtualIo that reports itself as a destination and tracks which
' source currently feeds it, by name, SAP path, PathIO and id, together with its lock state. Each
' tracked property is read and written under the inherited m_ThreadLocker and raises
' OnRouterIoChanged only when a write actually changes the value. ProcessSapIoMessage applies an
' incoming SAP message addressed to this object. SetPropertyValueByName and GetPropertyValueByName
' map property names onto the same accessors, and GetStatString renders the current source id, own
' id and lock flag as one delimited string.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Lwcp

Namespace Routers.Virtual.IOs
    <SapObject()> Public Class VirtualDestination
        Inherits VirtualIo
        Implements IVirtualDestination
        ''' <summary>
        ''' Backing fields for the current-source properties below. All are guarded by the inherited
        ''' m_ThreadLocker and reset by every constructor.
        ''' </summary>
        Private m_CurrentSource As String
        Private m_CurrentSourceSapPath As SapMessageAsSapObject
        Private m_CurrentSourceId As Int32
        Private m_LockState As RoutableLockStates

        Public Property CurrentSource() As String Implements IVirtualDestination.CurrentSource
            Get
                Dim retItem As String = String.Empty
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_CurrentSource
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As String)
                ' The comparison and the write happen under the write lock, but the change event
                ' is raised only after the lock is released, so handlers run without it held.
                ' Assigning an unchanged value raises nothing.
                Dim report As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    If Not Me.m_CurrentSource = value Then

                        Me.m_CurrentSource = value
                        report = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If report Then

                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSource"))
                End If
            End Set
        End Property

        Public Property CurrentSourceSapPath() As SapMessageAsSapObject Implements IVirtualDestination.CurrentSourceSapPath
            Get
                ' The new instance is overwritten by the stored value once the read lock is held,
                ' so callers receive the stored object itself.
                Dim retItem As New SapMessageAsSapObject
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_CurrentSourceSapPath
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As SapMessageAsSapObject)
                Dim report As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    ' Change detection uses SapMessage.IsEquivalentTo rather than reference
                    ' equality, so assigning an equivalent but distinct message raises no event.
                    If Not SapMessage.IsEquivalentTo(Me.m_CurrentSourceSapPath, value) Then

                        Me.m_CurrentSourceSapPath = value
                        report = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If report Then

                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourceSapPath"))
                End If
            End Set
        End Property

        Public Property CurrentSourcePath() As PathIO Implements IVirtualDestination.CurrentSourcePath
            Get
                Dim retItem As New PathIO
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_CurrentSourcePath
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As PathIO)
                Dim report As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    ' Object.Equals tolerates Nothing on either side and uses PathIO's own
                    ' equality for non-null values.
                    If Not Object.Equals(Me.m_CurrentSourcePath, value) Then

                        Me.m_CurrentSourcePath = value
                        report = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If report Then

                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourcePath"))
                End If
            End Set
        End Property
        ''' <summary>
        ''' Backing field for CurrentSourcePath, guarded by the same lock as the fields above.
        ''' </summary>
        Private m_CurrentSourcePath As PathIO

        ''' <summary>
        ''' Compared and stored as a plain Int32; a freshly constructed destination reports 0.
        ''' </summary>
        Public Property CurrentSourceId() As Int32 Implements IVirtualDestination.CurrentSourceId

            Get
                Dim retItem As Int32
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_CurrentSourceId
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As Int32)
                Dim report As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    If Not Me.m_CurrentSourceId = value Then

                        Me.m_CurrentSourceId = value
                        report = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If report Then

                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "CurrentSourceId"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored as given. The transition values GoLocked and GoUnlocked are kept as distinct
        ''' states and are only interpreted by Locked below.
        ''' </summary>
        Public Property LockState() As RoutableLockStates Implements IVirtualDestination.LockState
            Get
                Dim retItem As RoutableLockStates = Nothing
                If Me.m_ThreadLocker.TryEnterReadLock(-1) Then

                    retItem = Me.m_LockState
                    Me.m_ThreadLocker.ExitReadLock()
                End If
                Return retItem
            End Get

            Set(value As RoutableLockStates)
                Dim report As Boolean = False
                If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                    If Not Me.m_LockState = value Then

                        Me.m_LockState = value
                        report = True
                    End If

                    Me.m_ThreadLocker.ExitWriteLock()
                End If
                If report Then

                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "LockState"))
                End If
            End Set
        End Property


        ''' <summary>
        ''' Derived from LockState alone. GoLocked and Locked count as locked; GoUnlocked, Unlocked
        ''' and Unknown_Uninitialized do not, and any value not listed also yields False.
        ''' </summary>
        Public ReadOnly Property Locked As Boolean Implements IVirtualDestination.Locked
            Get
                Dim retItem As Boolean = False
                Dim currentLockState As RoutableLockStates = Me.LockState

                Select Case currentLockState
                    Case RoutableLockStates.GoLocked
                        retItem = True
                    Case RoutableLockStates.Locked
                        retItem = True
                    Case RoutableLockStates.GoUnlocked
                        retItem = False
                    Case RoutableLockStates.Unlocked
                        retItem = False
                    Case RoutableLockStates.Unknown_Uninitialized
                        retItem = False
                End Select


                Return retItem
            End Get
        End Property


        ''' <summary>
        ''' Fixed flags marking this I/O as a destination and never a source; both are exposed as
        ''' SAP properties.
        ''' </summary>
        <SapPropertyAttribute()> _
        Public Overrides ReadOnly Property IsDestination As Boolean
            Get
                Return True
            End Get
        End Property

        <SapPropertyAttribute()> _
        Public Overrides ReadOnly Property IsSource As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Every constructor first runs the base constructor, then resets the current-source state
        ''' under the write lock. It sets an empty source name, a fresh SapMessageAsSapObject and
        ''' PathIO, source id 0 and the zero value of RoutableLockStates.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                Me.m_CurrentSource = String.Empty
                Me.m_CurrentSourceSapPath = New SapMessageAsSapObject
                Me.m_CurrentSourceId = Nothing
                Me.m_CurrentSourcePath = New PathIO
                Me.m_LockState = Nothing

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Int32, ByVal name As String)
            MyBase.New(id, name)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                Me.m_CurrentSource = String.Empty
                Me.m_CurrentSourceSapPath = New SapMessageAsSapObject
                Me.m_CurrentSourcePath = New PathIO
                Me.m_CurrentSourceId = Nothing
                Me.m_LockState = Nothing

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Int32, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                Me.m_CurrentSource = String.Empty
                Me.m_CurrentSourceSapPath = New SapMessageAsSapObject
                Me.m_CurrentSourcePath = New PathIO
                Me.m_CurrentSourceId = Nothing
                Me.m_LockState = Nothing

                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(ByVal id As Int32, ByVal name As String, ByVal description As String, ByVal reference As String)
            MyBase.New(id, name, description, reference)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

                Me.m_CurrentSource = String.Empty
                Me.m_CurrentSourceSapPath = New SapMessageAsSapObject
                Me.m_CurrentSourcePath = New PathIO
                Me.m_CurrentSourceId = Nothing
                Me.m_LockState = Nothing

                Me.m_ThreadLocker.ExitWriteLock()


            End If
        End Sub

        ''' <summary>
        ''' Produces the current source id, the own Id and the lock flag from PcpCommand.GetTorF,
        ''' each followed by PcpCommand.sm_End255, then a single space. With source id 5, Id 12 and
        ''' Locked True the result is "5", separator, "12", separator, GetTorF(True), separator, "
        ''' ".
        ''' </summary>
        Public Function GetStatString(ByVal source As ISource) As String Implements IVirtualDestination.GetStatString
            Dim retVal As String = String.Empty
            ' Argument 0 is the separator and arguments 1 to 3 are the fields, so the separator
            ' follows every field, including the last.
            Dim format As String = "{1}{0}{2}{0}{3}{0} "
            ' is locked

            retVal = String.Format(format, _
                                   PcpCommand.sm_End255, _
                                   Me.CurrentSourceId, _
                                   Me.Id, _
                                   PcpCommand.GetTorF(Me.Locked)
                                  )

            Return retVal
        End Function

        ''' <summary>
        ''' Ignores messages whose ObjectPath differs, case-insensitively, from this object's
        ''' SapPath.ObjectPath. Otherwise each property is dispatched by its lower-cased name. Names
        ''' with empty branches, such as lastcontact or lockstate, have no effect, and unlisted
        ''' names are skipped. Assignments go through the property setters, so the current-source
        ''' fields raise change events.
        ''' </summary>
        Public Overrides Sub ProcessSapIoMessage(ByVal message As SapMessage)
            Dim tempLess As Int32

            Dim sourcePath As New PathIO
            Dim anyAddress As System.Net.IPAddress = System.Net.IPAddress.Any

            If String.Equals(message.ObjectPath, Me.SapPath.ObjectPath, StringComparison.OrdinalIgnoreCase) Then

                For Each messageProperty As SapMessageProperty In message.GetPropertyList.Values

                    Dim evalue As String = messageProperty.Name.ToLower

                    Select Case evalue

                        Case "name"

                            Me.Name = messageProperty.Value

                        Case "lastcontact"

                        Case "routeriotype"

                        Case "routerlevel"

                        Case "path"

                            ' A value that fails to parse leaves the existing path unchanged. The
                            ' same sourcePath variable is reused for the currentsourcepath case.
                            If PathIO.TryParse(messageProperty.Value, sourcePath) Then
                                Me.Path = sourcePath
                            End If

                        Case "alias"

                        Case "description"

                            Me.Description = messageProperty.Value

                        Case "sapdeviceiopath"

                            ' A blank value is ignored. Otherwise the text becomes the path of a
                            ' new Indi SapMessageAsSapObject, with the remaining two constructor
                            ' arguments left as Nothing.
                            If Not String.IsNullOrWhiteSpace(messageProperty.Value) Then

                                Me.SapDeviceIoPath = New SapMessageAsSapObject(SapMessage.Operations.Indi, _
                                                                               messageProperty.Value, _
                                                                               Nothing, _
                                                                               Nothing)
                            End If

                        Case "hidden"

                        Case "currentsource"

                            Me.CurrentSource = messageProperty.Value

                        Case "previoussource"

                        Case "currentsourcepath"

                            If PathIO.TryParse(messageProperty.Value, sourcePath) Then
                                Me.CurrentSourcePath = sourcePath
                            End If

                        Case "previoussourcepath"

                        Case "lockstate"

                        ' Both names set Id, and only a positive integer is accepted: "7" sets Id
                        ' to 7, while "0", "-3" or "x" leave it unchanged.
                        Case "classicid", "id"

                            If Int32.TryParse(messageProperty.Value, tempLess) Then

                                If tempLess > 0 Then
                                    Me.Id = tempLess
                                End If
                            End If
                    End Select
                Next
            End If
        End Sub

        ''' <summary>
        ''' Each recognised name has its value cleaned, parsed where needed, and written only when
        ''' it differs from the current value; the name as passed is then returned. When nothing was
        ''' written, the call is handed to VirtualIo.SetPropertyValueByName with the original,
        ''' uncleaned value, and that result is returned. This covers an unknown name, a value that
        ''' failed to parse and a value that was already current.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim retVal As New List(Of String)
            Dim used As Boolean = False
            Dim cleanEvalue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase) Then

                If Me.CurrentSource <> cleanEvalue Then
                    Me.CurrentSource = cleanEvalue
                    used = True
                End If
            ElseIf String.Equals(PropertyName, "CurrentSourceSapPath", StringComparison.OrdinalIgnoreCase) Then
                Dim sapPath As SapMessageAsSapObject = Nothing

                ' The cleaned text gets a trailing CRLF before parsing, and a Nothing result
                ' leaves the current SAP path untouched.
                sapPath = SapMessageAsSapObject.Parse(cleanEvalue & ControlChars.CrLf)

                If sapPath IsNot Nothing Then

                    If Not SapMessage.IsEquivalentTo(Me.CurrentSourceSapPath, sapPath) Then
                        Me.CurrentSourceSapPath = sapPath
                        used = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "CurrentSourcePath", StringComparison.OrdinalIgnoreCase) Then
                Dim pathGo As PathIO = Nothing
                If PathIO.TryParse(cleanEvalue, pathGo) Then

                    If Not Object.Equals(Me.CurrentSourcePath, pathGo) Then
                        Me.CurrentSourcePath = pathGo
                        used = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "CurrentSourceId", StringComparison.OrdinalIgnoreCase) Then
                Dim testId As Int32

                ' For example, "7" when CurrentSourceId is already 7 writes nothing, so the call
                ' falls through to the base class.
                If Int32.TryParse(cleanEvalue, testId) Then
                    If Me.CurrentSourceId <> testId Then
                        Me.CurrentSourceId = testId
                        used = True
                    End If
                End If

            ElseIf String.Equals(PropertyName, "LockState", StringComparison.OrdinalIgnoreCase) Then
            End If

            ' A LockState name matches above but writes nothing, so it also reaches the base class
            ' here. retVal is still empty whenever used is False.
            If used = True Then
                retVal.Add(PropertyName)
            ElseIf retVal.Count = 0 Then
                retVal = MyBase.SetPropertyValueByName(PropertyName, value)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Names are matched case-insensitively. Value-type results such as CurrentSourceId,
        ''' LockState and the flags are boxed and never Nothing. Only an unmatched name or a Nothing
        ''' reference-type value reaches VirtualIo's lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim retVal As Object = Nothing

            If String.Equals(propertyName, "CurrentSource", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.CurrentSource
            ElseIf String.Equals(propertyName, "CurrentSourceSapPath", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.CurrentSourceSapPath
            ElseIf String.Equals(propertyName, "CurrentSourcePath", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.CurrentSourcePath
            ElseIf String.Equals(propertyName, "CurrentSourceId", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.CurrentSourceId
            ElseIf String.Equals(propertyName, "LockState", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.LockState
            ElseIf String.Equals(propertyName, "Locked", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.Locked
            ElseIf String.Equals(propertyName, "IsDestination", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.IsDestination
            ElseIf String.Equals(propertyName, "IsSource", StringComparison.OrdinalIgnoreCase) Then

                retVal = Me.IsSource
            End If

            If retVal Is Nothing Then

                retVal = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return retVal
        End Function


    End Class
End Namespace
