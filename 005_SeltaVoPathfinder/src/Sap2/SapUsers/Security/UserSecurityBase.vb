' Keeps a user's admin flag and a set of path-prefix rules, each mapped to an AccessOptions value,
' and answers GetSecurity for a path by picking the longest matching prefix, caching each answer
' per path. Every change to the admin flag or the rules goes through OnSecurityChanged, which
' bumps a version counter, empties the answer cache and raises SecurityChanged. The rules
' serialize as lines of "path_access" joined by CrLf, and the SecurityPaths setter parses that
' same form, so FromSapMessage and SetPropertyValueByName can rebuild a user from text. Name is
' fixed at construction and doubles as SapId.
Imports SeltaVo.Pathfinder.Clustering
Imports System.Collections.Concurrent
Imports System.Threading
Imports NLog
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2.SapUsers.Security

    <SapObject()>
    Public Class UserSecurityBase
        Inherits ClusterItemBase
        Implements IUserSecurity

        ''' <summary>
        ''' Guards m_Name and m_IsAdmin only; the rule dictionary and the answer cache are
        ''' concurrent collections and never take this lock.
        ''' </summary>
        Protected m_ThreadLocker As New ReaderWriterLockSlim

#Region "Properties"

        <SapObjectId()>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)>
        Public ReadOnly Property Name() As String Implements IUserSecurity.Name
            Get
                Dim m_Return As String = String.Empty
                ' A timeout of -1 waits without limit, so the default empty string is returned
                ' only if the lock cannot be entered at all.
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_Name
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
        End Property
        Dim m_Name As String

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.BOL)>
        <SetsLastUpdate()>
        Public Property IsAdmin() As Boolean Implements IUserSecurity.IsAdmin
            Get
                Dim m_Return As Boolean = False
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    m_Return = m_IsAdmin
                    m_ThreadLocker.ExitReadLock()
                End If
                Return m_Return
            End Get
            Set(ByVal value As Boolean)
                ' DidWrite defers the event until after the write lock is released, so handlers
                ' can read IsAdmin without re-entering the lock, and no event fires when the value
                ' is unchanged.
                Dim DidWrite As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not m_IsAdmin = value Then
                        m_IsAdmin = value
                        DidWrite = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If DidWrite Then
                    OnSecurityChanged()
                End If

            End Set
        End Property
        Dim m_IsAdmin As Boolean

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT)>
        <SetsLastUpdate()>
        Public Property SecurityPaths() As String Implements IUserSecurity.SecurityPaths
            Get
                ' Each rule becomes "path_AccessName", for example a rule "Area1" with NoAccess
                ' gives "Area1_NoAccess"; line order follows dictionary enumeration, not
                ' insertion.
                Dim m_Result As New List(Of String)
                For Each aKeyValue In cm_SecurityPaths
                    m_Result.Add(aKeyValue.Key & "_" & aKeyValue.Value)
                Next
                Return String.Join(ControlChars.CrLf, m_Result)
            End Get
            Set(ByVal value As String)
                ' Clearing first makes the text replace the rules rather than merge with them; the
                ' event fires even when the new text yields the same rules.
                cm_SecurityPaths.Clear()
                For Each aKeyValue In value.Split(ControlChars.CrLf)
                    ' The last underscore splits the line, so underscores inside the path stay in
                    ' the path: "my_area/x_NoAccess" gives path "my_area/x" and access "NoAccess";
                    ' the index test rejects an empty path or an empty access part.
                    Dim lastIndexOf_ As Integer = aKeyValue.LastIndexOf("_")
                    If lastIndexOf_ > 0 AndAlso lastIndexOf_ < aKeyValue.Length - 1 Then
                        Dim accessPart As String = aKeyValue.Substring(lastIndexOf_ + 1)
                        Dim pathPart As String = aKeyValue.Substring(0, lastIndexOf_)
                        Dim a As AccessOptions
                        ' Lines whose access text does not parse are dropped silently, and TryAdd
                        ' keeps the first rule when a path appears twice.
                        If [Enum].TryParse(accessPart, a) Then
                            cm_SecurityPaths.TryAdd(pathPart, a)
                        End If
                    End If
                Next
                OnSecurityChanged()
            End Set
        End Property
        ''' <summary>
        ''' Rule set keyed by path prefix, holding the access granted at and below that prefix.
        ''' </summary>
        Private cm_SecurityPaths As New ConcurrentDictionary(Of String, AccessOptions)

        Public Overrides ReadOnly Property SapId As String
            Get
                Return Name
            End Get
        End Property

#End Region

#Region "Event"

        Public Event SecurityChanged As EventHandler(Of EventArgs) Implements IUserSecurity.SecurityChanged
        ''' <summary>
        ''' Message property names used by FromSapMessage to pick values out of a SapMessage.
        ''' </summary>
        Public Shared sm_Name_PropertyName As String = "Name"
        Public Shared sm_IsAdmin_PropertyName As String = "IsAdmin"
        Public Shared sm_SecurityPaths_PropertyName As String = "SecurityPaths"
        ''' <summary>
        ''' The version bump lets a GetSecurity scan already running notice that it used old rules;
        ''' clearing the cache forces later lookups to recompute.
        ''' </summary>
        Protected Overridable Sub OnSecurityChanged()
            Interlocked.Increment(m_CacheVersion)
            cm_ProtractedPathCacheLookup.Clear()
            RaiseEvent SecurityChanged(Me, New EventArgs)
        End Sub
#End Region

#Region "Constructor"
        Protected Shared sm_Logger As Logger = LogManager.GetLogger(GetType(UserSecurityBase).FullName)

        Public Sub New(ByVal name As String, ByVal isAdmin As Boolean)
            m_Name = name
            m_IsAdmin = isAdmin
        End Sub

        Public Sub New(ByVal name As String, ByVal isAdmin As Boolean, ByVal securityPaths As String)
            Me.New(name, isAdmin)
            ' Goes through the property setter, so the rules are parsed and OnSecurityChanged runs
            ' during construction, before any handler can be attached.
            Me.SecurityPaths = securityPaths
        End Sub

#End Region

#Region "CacheHandling"

        ''' <summary>
        ''' Raises the event only when a rule is added or its access really changes; if the update
        ''' throws, the exception is ignored and no event is raised.
        ''' </summary>
        Public Sub AddChangePath(ByVal path As String, ByVal access As AccessOptions) Implements IUserSecurity.AddChangePath
            Dim curAccess As AccessOptions = Nothing
            If cm_SecurityPaths.TryGetValue(path, curAccess) Then
                If Not curAccess = access Then
                    Try
                        cm_SecurityPaths(path) = access
                        OnSecurityChanged()
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' TryAdd fails if another thread added the same path in the meantime; that value
                ' stays and no event is raised.
                If cm_SecurityPaths.TryAdd(path, access) Then
                    OnSecurityChanged()
                End If
            End If
        End Sub

        Public Sub RemovePath(ByVal path As String) Implements IUserSecurity.RemovePath
            Dim a As AccessOptions
            If cm_SecurityPaths.TryRemove(path, a) Then
                OnSecurityChanged()
            End If
        End Sub

        ''' <summary>
        ''' Raises the event even when there were no rules.
        ''' </summary>
        Public Sub ClearPaths() Implements IUserSecurity.ClearPaths
            cm_SecurityPaths.Clear()
            OnSecurityChanged()
        End Sub

        Public Overridable Sub RemoveUserSecurity() Implements IUserSecurity.RemoveUserSecurity

        End Sub
#End Region

#Region "Security calculations"

        ''' <summary>
        ''' Cache keys are exact path strings with the default case-sensitive comparer, while rule
        ''' matching ignores case, so "Area1/X" and "area1/x" are cached separately with the same
        ''' answer.
        ''' </summary>
        Protected cm_ProtractedPathCacheLookup As New ConcurrentDictionary(Of String, AccessOptions)
        Private m_CacheVersion As Integer

        Public Function GetSecurity(ByVal path As String) As AccessOptions Implements IUserSecurity.GetSecurity
            ' Admins get FullAccess without consulting rules or cache.
            If IsAdmin Then
                Return AccessOptions.FullAccess
            End If
            Dim m_Return As AccessOptions = Nothing
            If cm_ProtractedPathCacheLookup.TryGetValue(path, m_Return) Then
                Return m_Return
            End If
            m_Return = AccessOptions.Undefined
            ' Version snapshot taken before the scan, compared again after caching the result.
            Dim startVersion As Integer = Thread.VolatileRead(m_CacheVersion)
            Dim curMaxDepth As Integer = 0
            For Each aKeyValue In cm_SecurityPaths
                ' The root rule counts as depth 1 and only wins while no longer prefix has
                ' matched; other rules win when their key length is at least the best so far, so
                ' the longest prefix wins. With root→NoAccess and "Area1"→FullAccess, "Area1/Pump"
                ' gets FullAccess and "Area2" gets NoAccess. Matching is plain string prefix, so
                ' "Area1" also matches "Area10"; with no matching rule and no root rule the answer
                ' is Undefined.
                If aKeyValue.Key = SapMessage.GetObjectSeparator Then
                    'this is the root object
                    If curMaxDepth <= 1 Then
                        m_Return = aKeyValue.Value
                        curMaxDepth = 1
                    End If
                ElseIf path.StartsWith(aKeyValue.Key, StringComparison.OrdinalIgnoreCase) Then
                    If aKeyValue.Key.Length >= curMaxDepth Then
                        m_Return = aKeyValue.Value
                        curMaxDepth = aKeyValue.Key.Length
                    End If
                End If
            Next
            ' Adding before re-reading the version matters: if a change cleared the cache during
            ' the scan, the possibly stale entry is removed again, though this caller still gets
            ' the computed value.
            cm_ProtractedPathCacheLookup.TryAdd(path, m_Return)
            If Thread.VolatileRead(m_CacheVersion) <> startVersion Then
                Dim removed As AccessOptions
                cm_ProtractedPathCacheLookup.TryRemove(path, removed)
            End If
            Return m_Return
        End Function

#End Region

#Region "Create Special Cases"
        ''' <summary>
        ''' A root rule of NoAccess makes every path without a more specific rule resolve to
        ''' NoAccess rather than Undefined.
        ''' </summary>
        Public Shared Function GetNoAccessSecurityBase(userName As String) As IUserSecurity
            Dim m_Return As New UserSecurityBase(userName, False)
            m_Return.AddChangePath(SapMessage.GetObjectSeparator(), AccessOptions.NoAccess)
            Return m_Return
        End Function

        Public Shared Function GetFullAccessSecurityBase(userName As String) As IUserSecurity
            Dim m_Return As New UserSecurityBase(userName, True)
            Return m_Return
        End Function
#End Region

#Region "SapObjectProperty"

        ''' <summary>
        ''' Missing properties fall back to name "Unknown", not admin and no rules; IsAdmin is true
        ''' only for "true" in any case, and one property holder is reused for all three lookups.
        ''' </summary>
        Public Shared Function FromSapMessage(ByVal message As SapMessage) As IUserSecurity
            Dim isAdminProp As New SapMessageProperty
            Dim isAdmin As Boolean = False
            Dim name As String = "Unknown"
            Dim securityPaths As String = String.Empty
            If message.TryGetProperty(sm_IsAdmin_PropertyName, isAdminProp) Then
                If isAdminProp.Value.ToLowerInvariant = "true" Then
                    isAdmin = True
                End If
            End If
            If message.TryGetProperty(sm_Name_PropertyName, isAdminProp) Then
                name = isAdminProp.Value
            End If
            If message.TryGetProperty(sm_SecurityPaths_PropertyName, isAdminProp) Then
                securityPaths = isAdminProp.Value
            End If
            Return New UserSecurityBase(name, isAdmin, securityPaths)
        End Function

        ''' <summary>
        ''' Only SecurityPaths and IsAdmin are handled here, and only when the value actually
        ''' changes; unchanged values, unrecognised IsAdmin text such as "yes", and other names go
        ''' to the base with the raw value. The SecurityPaths comparison is against the reserialized
        ''' text, so the same rules in a different order count as a change.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
            Dim m_Return As New List(Of String)
            Dim foundProperty As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
            If String.Equals(propertyName, "SecurityPaths", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.SecurityPaths = cleanValue Then
                    Me.SecurityPaths = cleanValue
                    foundProperty = True
                End If
            ElseIf String.Equals(propertyName, "IsAdmin", StringComparison.OrdinalIgnoreCase) Then
                Dim curValue As String = cleanValue.ToLower
                Select Case curValue
                    Case "t", "true", "1"
                        If Not IsAdmin Then
                            IsAdmin = True
                            foundProperty = True
                        End If
                    Case "f", "false", "0"
                        If IsAdmin Then
                            IsAdmin = False
                            foundProperty = True
                        End If
                End Select
            End If
            If foundProperty Then
                m_Return.Add(propertyName)
            Else
                m_Return = MyBase.SetPropertyValueByName(propertyName, value)
            End If
            Return m_Return
        End Function

        ''' <summary>
        ''' IsAdmin is boxed and never Nothing, but a Nothing Name or SecurityPaths result also
        ''' falls through to the base lookup.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim m_Return As Object = Nothing
            If String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                m_Return = Name
            ElseIf String.Equals(propertyName, "IsAdmin", StringComparison.OrdinalIgnoreCase) Then
                m_Return = IsAdmin
            ElseIf String.Equals(propertyName, "SecurityPaths", StringComparison.OrdinalIgnoreCase) Then
                m_Return = SecurityPaths
            End If
            If m_Return Is Nothing Then
                m_Return = GetBasePropertyValueByName(propertyName)
            End If
            Return m_Return
        End Function

#End Region

    End Class

End Namespace
