Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports System.Collections.Concurrent
Imports System.Threading
Imports CryptSharp

Namespace Sap2.SapUsers
    ''' <summary>
    ''' A login account whose SapId is its username. It holds a password kept only as a crypt-style
    ''' hash, plus a security sub-object loaded by username when the user is constructed with
    ''' credentials.
    ''' </summary>
    <SapObjectAttribute>
    Public Class SapUser
        Inherits ClusterItemBase
        Implements IGenerateSap2InitMessages

        ''' <summary>
        ''' Property names written into the Init message built by GenerateSap2InitMessages.
        ''' </summary>
        Public Shared sm_Username_PropertyName As String = "Username"
        Public Shared sm_Password_PropertyName As String = "Password"

        ''' <summary>
        ''' Guards m_Username and m_Password. A ReaderWriterLockSlim created this way does not allow
        ''' recursion, so code here releases the lock before calling anything that takes it again.
        ''' </summary>
        Private m_ThreadLocker As ReaderWriterLockSlim

        Private m_Username As String
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        <SapObjectIdAttribute()>
        Public ReadOnly Property Username As String
            Get
                Return m_Username
            End Get
        End Property

        Private m_Password As String
        <SetsLastUpdateAttribute()>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property Password As String
            Get
                Return m_Password
            End Get
            Set(value As String)
                ' The old value is captured first so the change check at the end compares stored
                ' strings. A 60-character value starting with "$2y$", or an "$apr1$" value of at
                ' least 37 characters, is stored verbatim. Anything else, for example "hunter2",
                ' is hashed. LastUpdate is set on every assignment, even when nothing changes.
                Dim tmp_oldPw As String = Password
                ' A hash as this class makes it (bcrypt, or MD5-crypt before) is taken as it is.
                If (value.StartsWith("$apr1$") = True AndAlso value.Length >= 37) OrElse (value.StartsWith("$2y$") AndAlso value.Length = 60) Then
                    m_Password = value
                Else
                    _SetPassword(value)
                End If
                Security.ClusterData.LastUpdate = DateTimeOffset.Now

                ' Assigning the same plaintext again usually still raises the event, because
                ' bcrypt hashing generates a new salt and so produces a different stored string.
                If tmp_oldPw <> Password Then
                    OnPasswordChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the plaintext given to a constructor that hashes it. Users created from an
        ''' existing hash leave it Nothing. SapUserList reads it to write the cluster password file
        ''' for the ClusterAdmin user.
        ''' </summary>
        Private m_ConstructedPw As String
        Public ReadOnly Property ConstructedPw As String
            Get
                Return m_ConstructedPw
            End Get
        End Property

        ''' <summary>
        ''' SapUserList subscribes to this event to rewrite the password file whenever a user's
        ''' stored hash changes.
        ''' </summary>
        Event PasswordChanged(e As EventArgs)
        Private Sub OnPasswordChanged()
            RaiseEvent PasswordChanged(New EventArgs)
        End Sub

        Private m_UserSecurity As IUserSecurity
        <SapSubObjectAttribute()>
        Public ReadOnly Property Security As IUserSecurity
            Get
                Return m_UserSecurity
            End Get
        End Property

        Public Overrides ReadOnly Property SapId As String
            Get
                Return Username
            End Get
        End Property

        ''' <summary>
        ''' Creates only the lock. Username, password and Security stay Nothing until another
        ''' constructor or the setter fills them.
        ''' </summary>
        Public Sub New()
            m_ThreadLocker = New ReaderWriterLockSlim
        End Sub

        ''' <summary>
        ''' Only this overload marks the user for cluster synchronization. The delegated constructor
        ''' has already hashed the password.
        ''' </summary>
        Public Sub New(username As String, password As String)
            Me.New(username, password, False)

            m_ConstructedPw = password
            m_ClusterData.SynchronizeType = SynchronizationTypes.Synchronize
        End Sub

        Public Sub New(username As String, password As String, passwordIsHash As Boolean)
            Me.New

            ' The lock is released before _SetPassword runs, because _SetPassword takes the write
            ' lock itself and recursive entry would throw. A timeout of -1 waits indefinitely.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Username = username
                If passwordIsHash = True Then
                    m_Password = password
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
            If passwordIsHash = False Then
                _SetPassword(password)
                m_ConstructedPw = password
            End If

            ' The user's security is loaded by username, and its LastUpdate becomes the user's own
            ' starting LastUpdate.
            m_UserSecurity = UserSecurity.LoadUserSecurity(username)
            ClusterData.LastUpdate = m_UserSecurity.ClusterData.LastUpdate
        End Sub

        ''' <summary>
        ''' MenuItems is set only when the loaded security is the concrete UserSecurity type, since
        ''' the interface does not expose it.
        ''' </summary>
        Public Sub New(username As String, password As String, passwordIsHash As Boolean, isAdmin As Boolean, securityPaths As String, menuitems As String)
            Me.New(username, password, passwordIsHash)

            m_UserSecurity.IsAdmin = isAdmin

            m_UserSecurity.SecurityPaths = securityPaths
            Dim tmp_UserSecurity As UserSecurity = TryCast(m_UserSecurity, UserSecurity)
            If tmp_UserSecurity IsNot Nothing Then
                tmp_UserSecurity.MenuItems = menuitems
            End If
        End Sub

        Private Sub _SetPassword(password As String)
            Dim tmp_NewPw As String
            ' bcrypt at cost 10, in the $2y$ form that the web server's .htpasswd reads. Hashes
            ' stored before, in MD5-crypt, still validate.
            Dim tmp_cryptOptions As New CrypterOptions From {{CrypterOption.Variant, BlowfishCrypterVariant.Corrected}, {CrypterOption.Rounds, 10}}
            tmp_NewPw = Crypter.Blowfish.Crypt(password, tmp_cryptOptions)
            ' The slow hashing runs before the lock is taken, so readers are blocked only for the
            ' single assignment.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Password = tmp_NewPw
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Copies the hash under the read lock, then verifies outside it. A user with no hash,
        ''' Nothing or empty (which VB's &lt;&gt; treats the same), always fails without calling
        ''' Crypter.
        ''' </summary>
        Public Function ValidatePassword(password As String) As Boolean
            Dim retVal As Boolean = False
            Dim m_AssignedPassword As String = String.Empty

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                m_AssignedPassword = m_Password
                m_ThreadLocker.ExitReadLock()
            End If

            ' CheckPassword picks the algorithm from the stored hash's prefix, which is how bcrypt
            ' and MD5-crypt hashes are both accepted.
            If m_AssignedPassword <> String.Empty Then
                retVal = Crypter.CheckPassword(password, m_AssignedPassword)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Produces exactly one Init message, at basePath plus the separator plus the object name.
        ''' The stored hash is sent with passwordIsHash set to True, so a receiver building the user
        ''' through the three-argument constructor keeps the hash rather than hashing it again.
        ''' </summary>
        Public Overrides Function GenerateSap2InitMessages(Optional basePath As String = "", Optional includeLastUpdate As Boolean = False) As List(Of SapMessage) Implements IGenerateSap2InitMessages.GenerateSap2InitMessages
            Dim retVal As List(Of SapMessage) = New List(Of SapMessage)

            Dim tmp_BasePath As String = String.Format("{0}{1}{2}", basePath, SapMessage.GetObjectSeparator, GetSapObjectName)
            Dim tmp_UserInit As SapMessage = New SapMessage(SapMessage.Operations.Init, tmp_BasePath, Nothing, Nothing)

            tmp_UserInit.PropertyList.Add(New SapMessageProperty(sm_Username_PropertyName, Username).ToString)
            tmp_UserInit.PropertyList.Add(New SapMessageProperty(sm_Password_PropertyName, Password).ToString)
            tmp_UserInit.PropertyList.Add(New SapMessageProperty("passwordIsHash", Boolean.TrueString).ToString)

            tmp_UserInit.PropertyList.Add(New SapMessageProperty(UserSecurityBase.sm_IsAdmin_PropertyName, Security.IsAdmin.ToString).ToString)
            tmp_UserInit.PropertyList.Add(New SapMessageProperty(UserSecurityBase.sm_SecurityPaths_PropertyName, Security.SecurityPaths).ToString)

            Dim tmp_userSec As UserSecurity = TryCast(Security, UserSecurity)
            If tmp_userSec IsNot Nothing Then
                tmp_UserInit.PropertyList.Add(New SapMessageProperty(UserSecurity.sm_MenuItems_PropertyName, tmp_userSec.MenuItems).ToString)
            End If

            If includeLastUpdate Then
                ' The timestamp is included only on request, converted to the SAP date-time string
                ' form.
                tmp_UserInit.SystemItem_LastUpdate = ClusterData.LastUpdate.ToSapDateTimeString
            End If

            retVal.Add(tmp_UserInit)

            Return retVal
        End Function

        ''' <summary>
        ''' Security is listed first, ahead of whatever sub-objects the base class reports.
        ''' </summary>
        Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
            Dim retVal As List(Of ISapObject) = New List(Of ISapObject)
            retVal.Add(Security)
            retVal.AddRange(MyBase.GetSapSubObjects(includeSubObjectLists, includeMounts))
            Return retVal
        End Function

        ''' <summary>
        ''' Only Password is settable here; any other name returns an empty list without consulting
        ''' the base class. The returned list echoes PropertyName as the caller spelled it.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim retVal As New List(Of String)

            Dim tmp_UpdatedSomething As Boolean = False
            Dim tmp_Value As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Password", StringComparison.OrdinalIgnoreCase) = True Then
                ' A value equal to the stored hash, or a plaintext that already validates against
                ' it, is ignored. Without this check, re-sending the current password would rehash
                ' it and trigger a rewrite of the password file.
                If Me.Password <> tmp_Value AndAlso Not ValidatePassword(tmp_Value) Then
                    Me.Password = tmp_Value
                    tmp_UpdatedSomething = True
                End If
            End If

            If tmp_UpdatedSomething = True Then
                retVal.Add(PropertyName)
            End If

            Return retVal
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim retVal As Object = Nothing

            ' Falls back to the base lookup both for unknown names and when a matched value is
            ' Nothing, such as the username of a user built with the parameterless constructor.
            If String.Equals(propertyName, "Username", StringComparison.OrdinalIgnoreCase) = True Then
                retVal = Username
            ElseIf String.Equals(propertyName, "Password", StringComparison.OrdinalIgnoreCase) = True Then
                retVal = Password
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = FriendlyName
            End If

            If retVal Is Nothing Then retVal = GetBasePropertyValueByName(propertyName)

            Return retVal
        End Function

    End Class

End Namespace
