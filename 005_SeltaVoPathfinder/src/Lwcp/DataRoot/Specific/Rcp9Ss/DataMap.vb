' Maps property names sent as text onto the members of several device object classes. Each class
' is a thin subclass of a generic class and sits in one of three device namespaces.
' SetPropertyValueByName cleans the incoming string and writes it only when it differs from the
' current value, then reports the changed name in a list. GetPropertyValueByName turns a name into
' a member's value and passes any name it cannot answer, or whose value is Nothing, up to the base
' class. Names match by ordinal comparison that ignores case. The two supv classes that add
' clients_connected guard its field with the inherited m_ThreadLocker, and the name-based setter
' writes through that locked property.
Namespace Lwcp.DataRoot.Specific.Rcp9Ss
    ''' <summary>
    ''' Sap2.SapObject exposes this class to the Sap2 framework. The class adds one member,
    ''' clients_connected, to Generic.supv and extends both name-based accessors to cover it.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class supv
        Inherits Generic.supv

#Region "shared fields"
        ''' <summary>
        ''' Private shared logger created once for this type and named after its full name, so its
        ''' entries differ from those of the supv classes in the other namespaces, which share the
        ''' short name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(supv).FullName)
#End Region

#Region "fields"
        ''' <summary>
        ''' Backing store for clients_connected. It is read and written only while m_ThreadLocker's
        ''' read or write lock is held, and that includes the first write in the parameterless
        ''' constructor.
        ''' </summary>
        Private m_Clients_Connected As String
#End Region

#Region "properties"
        ''' <summary>
        ''' The attribute declares the property to Sap2 as RO with NUM syntax, yet the value is kept
        ''' as a String. The RO flag does not stop this class writing through the setter below,
        ''' which SetPropertyValueByName uses.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.NUM, False, True, "0,100,1", False, "", "")> _
        Public Property clients_connected() As String
            Get
                ' This is the fallback when the read lock is not taken. The caller then gets an
                ' empty string rather than Nothing or the stored value.
                Dim returnValue As String = String.Empty
                ' A timeout of -1 asks to wait without a time limit. The If ties ExitReadLock to a
                ' successful enter, so a lock that was never taken is never released.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    returnValue = m_Clients_Connected
                    ' The lock is released as soon as the field is copied. Readers may share the
                    ' read lock, so holding it briefly keeps writers from waiting long.
                    m_ThreadLocker.ExitReadLock()
                End If

                Return returnValue
            End Get
            Set(ByVal value As String)
                ' Waits without limit for exclusive access. If the write lock is not obtained, the
                ' value is dropped with no error raised.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Clients_Connected = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region "methods"
        ''' <summary>
        ''' The base constructor runs first and must leave m_ThreadLocker usable, because the next
        ''' step already locks on it. The field then starts as an empty string, so the getter and
        ''' the change test in SetPropertyValueByName begin from a defined value.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_Clients_Connected = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Chains to this class's own parameterless constructor rather than a base overload, so the
        ''' clients_connected setup above also runs. Id is set only after all base setup is done.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            ' Becomes True only when a branch actually changes a member. It alone decides whether
            ' PropertyName is put into the returned list.
            Dim returnValue As Boolean = False
            ' Each branch compares and stores the cleaned value, never the raw one. A raw value
            ' that differs from the current one only in what CleanString alters is therefore
            ' treated as no change.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' Ordinal comparison that ignores case means CLIENTS_CONNECTED and clients_connected
            ' take the same branch. The returned list holds the name in the caller's spelling, not
            ' in the spelling tested here.
            If String.Equals(PropertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                ' VB's string <> treats Nothing and an empty string as equal, so an empty cleaned
                ' value against an empty or Nothing field counts as no change and is not written.
                ' Example: the current value is "3" and the cleaned value is "4"; they differ, the
                ' locked setter stores "4" and the list returned holds the passed name.
                If clients_connected <> cleanValue Then
                    clients_connected = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                ' state, device_type and version are not declared in this class, so they come from
                ' Generic.supv. Each is written through its own property, so whatever those
                ' setters do applies here too.
                If state <> cleanValue Then
                    state = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If device_type <> cleanValue Then
                    device_type = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If version <> cleanValue Then
                    version = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName, matched just above, is accepted but never written and always
                ' yields an empty list; FullName is only read, in GetPropertyValueByName.
                ' ObjectName, by contrast, renames the object through Name.
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectId replaces Id, the same member the identifier constructor sets. A new Id
                ' is reported like any other change.
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            ' A name that no branch matches leaves returnValue False. Unknown names therefore give
            ' an empty list and are not forwarded to the base class, unlike in
            ' GetPropertyValueByName.
            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            ' The list holds at most one entry. An empty list means either that nothing changed or
            ' that the name was not recognised, and the result does not say which.
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            ' Starts as Nothing. Any name that leaves it Nothing, whether matched or not, is
            ' handed to the base class further down.
            Dim returnValue As Object = Nothing
            ' Uses the same case-insensitive matching as the setter. clients_connected is read
            ' through the locked getter, which yields an empty string, never Nothing, when the
            ' lock fails, so that read is not passed on.
            If String.Equals(propertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.clients_connected
            ElseIf String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.version
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase.Name and MyBase.Id read the base members directly, while the setter
                ' writes through Name and Id as seen from Me.
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If

            ' A matched member whose value is Nothing is also handed on, so in that case the base
            ' class answer is what the caller receives.
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
End Namespace

Namespace Lwcp.DataRoot.Specific.RcpAcc
    ''' <summary>
    ''' Button object for the RcpAcc namespace. Every property it routes is inherited from
    ''' Generic.ButtonPanel.BUT; this class only maps names onto them.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class BUT
        Inherits Generic.ButtonPanel.BUT

#Region "methods"
        ''' <summary>
        ''' sm_Logger is not declared in this class, so the shared constructor assigns the field
        ''' inherited from the base. Being Shared, that single field is what the base and any other
        ''' subclass reading it also see, and after BUT is first used it holds a logger named after
        ''' this type.
        ''' </summary>
        Shared Sub New()
            sm_Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)
        End Sub

        ''' <summary>
        ''' Both constructors pass straight through to the base. Unlike the supv classes that add
        ''' clients_connected, there is no extra state to set up.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The identifier goes to the base constructor overload, which decides how it is stored.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' BACKCOLORON, BACKCOLOROFF, KEY, TEXT and IND all follow the same rule of comparing
            ' first and then writing. Example: "text" sent with a cleaned value equal to the
            ' current TEXT leaves TEXT alone and returns an empty list.
            If String.Equals(PropertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                If BACKCOLORON <> cleanValue Then
                    BACKCOLORON = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                If BACKCOLOROFF <> cleanValue Then
                    BACKCOLOROFF = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                ' KEY and the other button members are written through their inherited setters, so
                ' any work those setters do happens before the change is reported.
                If KEY <> cleanValue Then
                    KEY = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                If TEXT <> cleanValue Then
                    TEXT = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                If IND <> cleanValue Then
                    IND = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' As in every class here, ObjectFullName just above is ignored and ObjectName
                ' renames through Name.
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            ' The list can name only the property that was asked for. Any other member that a
            ' setter changes is not reported here.
            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' Reading covers the same five button names as the setter, plus the names used by the
            ' framework. Any name not found here goes to Generic.ButtonPanel.BUT.
            If String.Equals(propertyName, "BACKCOLORON", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.BACKCOLORON
            ElseIf String.Equals(propertyName, "BACKCOLOROFF", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.BACKCOLOROFF
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "KEY", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.KEY
            ElseIf String.Equals(propertyName, "TEXT", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.TEXT
            ElseIf String.Equals(propertyName, "IND", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.IND
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            ' Example: a request for "key" while KEY is Nothing skips the local value and returns
            ' whatever the base class gives for "key".
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
    ''' <summary>
    ''' Button-panel container for RcpAcc. It adds no properties of its own; what it changes is its
    ''' child list, which it ties to this namespace's BUT type.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class MOD_USER
        Inherits Generic.ButtonPanel.MOD_USER

#Region "shared fields"
        ''' <summary>
        ''' Declared here, so code in this class uses this logger rather than any sm_Logger the base
        ''' class has.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(MOD_USER).FullName)
#End Region

#Region "properties"
        ''' <summary>
        ''' The SapSubObjectList attribute names BUT, which in this namespace means RcpAcc.BUT, as
        ''' the child type. The getter still returns the inherited cm_ObjectChildren field, so the
        ''' override changes the declared child type but not where children are kept.
        ''' </summary>
        <Sap2.SapSubObjectList(New Type() {GetType(BUT)})> _
        Public Overrides ReadOnly Property ObjectChildren As Sap2.SapObjectList(Of ILwcpObject)
            Get
                Return cm_ObjectChildren
            End Get
        End Property
#End Region

#Region "methods"
        ''' <summary>
        ''' The constructors add nothing beyond the base, since this class declares no fields of its
        ''' own.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' Only the framework names are handled here: ObjectFullName is ignored, and ObjectName
            ' and ObjectId are written if they changed. Any other name, including a property of
            ' the base class, returns an empty list and is not forwarded.
            If String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' ObjectChildren goes through the override above and so returns cm_ObjectChildren.
            ' Names not handled here fall through to Generic.ButtonPanel.MOD_USER.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            ' A value of Nothing for a framework name, such as an unset Name, also sends the
            ' request on to the base class.
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
    ''' <summary>
    ''' Same members, locking and name handling as the supv in Rcp9Ss, declared again in RcpAcc. A
    ''' change to one class does not reach the other.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class supv
        Inherits Generic.supv

#Region "shared fields"
        ''' <summary>
        ''' This class's own logger, kept apart from the same-named one in the other supv classes by
        ''' its type's full name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(supv).FullName)
#End Region

#Region "fields"
        ''' <summary>
        ''' Guarded by m_ThreadLocker in the same way as in the Rcp9Ss supv; every access below
        ''' takes the matching lock.
        ''' </summary>
        Private m_Clients_Connected As String
#End Region

#Region "properties"
        ''' <summary>
        ''' Declared RO with NUM syntax, while the value is held and compared as a String. Cleaned
        ''' text such as "12" is stored as given, with no conversion to a number.
        ''' </summary>
        <Sap2.SapProperty(Sap2.SapPropertyAttribute.ReadWriteAbilitys.RO, Sap2.SapPropertyAttribute.SyntaxTypes.NUM, False, True, "0,100,1", False, "", "")> _
        Public Property clients_connected() As String
            Get
                ' Returned unchanged when the read lock cannot be entered.
                Dim returnValue As String = String.Empty
                ' Waits without limit; the lock is released only on the path where it was entered.
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    returnValue = m_Clients_Connected
                    m_ThreadLocker.ExitReadLock()
                End If

                Return returnValue
            End Get
            Set(ByVal value As String)
                ' When the write lock is not entered, the assignment is skipped with no error.
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    m_Clients_Connected = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region "methods"
        ''' <summary>
        ''' m_ThreadLocker must already exist once MyBase.New returns, since it is locked straight
        ''' away to give the field its empty starting value.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                m_Clients_Connected = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Goes through Me.New() so that clients_connected starts as an empty string before Id is
        ''' set.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            Me.New()
            Me.Id = identifier
        End Sub

        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            ' Cleaning happens once, up front, so every branch sees the same value.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                ' Compares through the locked getter, then writes through the locked setter. The
                ' read and the write are two separate lock holds, not one.
                If clients_connected <> cleanValue Then
                    clients_connected = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                If state <> cleanValue Then
                    state = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If device_type <> cleanValue Then
                    device_type = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If version <> cleanValue Then
                    version = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            ' A caller sending "Version" with a new value gets a list holding "Version", exactly
            ' as spelled.
            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' A failed read lock yields an empty string, which is not Nothing, so it is returned
            ' as is rather than handed to the base class.
            If String.Equals(propertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.clients_connected
            ElseIf String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.version
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            ' Unknown names, and known names whose value is Nothing, continue in Generic.supv.
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
End Namespace

Namespace Lwcp.DataRoot.Specific.ZIPORT
    ''' <summary>
    ''' IN is a VB keyword, so the class name is bracketed. The class routes State, GAIN, TimeUp and
    ''' TimeDown to members inherited from Generic.Engine.[IN].
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class [IN]
        Inherits Generic.Engine.[IN]

#Region "shared fields"
        ''' <summary>
        ''' Private shared logger for this type, named after its full name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType([IN]).FullName)
#End Region


#Region "methods"
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The identifier is handled entirely by the base constructor.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' State is written in PascalCase here, but the comparison ignores case. A caller
            ' sending "state" takes this branch and gets "state" back in the list.
            If String.Equals(PropertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                If State <> cleanValue Then
                    State = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                ' GAIN, TimeUp and TimeDown are compared as strings, and this method makes no
                ' range or number check. Any cleaned text that differs from the current value is
                ' written and reported.
                If GAIN <> cleanValue Then
                    GAIN = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                If TimeUp <> cleanValue Then
                    TimeUp = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                If TimeDown <> cleanValue Then
                    TimeDown = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            ' At most one name is returned: the one passed in, and only when a member changed.
            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' ObjectChildren is tested first here. Since every branch tests a different name, the
            ' order does not change the result.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.State
            ElseIf String.Equals(propertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.GAIN
            ElseIf String.Equals(propertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.TimeUp
            ElseIf String.Equals(propertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.TimeDown
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            ' A member that is Nothing, as well as an unknown name, is resolved by
            ' Generic.Engine.[IN].
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
    ''' <summary>
    ''' Sub is a VB keyword, so the class name is bracketed. The only property this class routes
    ''' itself is Master_Gain, which it inherits from Generic.Engine.[SUB].
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class [SUB]
        Inherits Generic.Engine.[SUB]

#Region "shared fields"
        ''' <summary>
        ''' Own private logger, named after this type's full name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType([SUB]).FullName)
#End Region


#Region "methods"
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' Master_Gain is the only device property accepted. Other names reach only the
            ' framework branches or fall through to an empty list.
            If String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Master_Gain <> cleanValue Then
                    Master_Gain = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' Reading covers Master_Gain and the framework names; any other name goes to
            ' Generic.Engine.[SUB].
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Master_Gain
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class

    ''' <summary>
    ''' This supv has no clients_connected. Setting that name returns an empty list, and reading it
    ''' is left to Generic.supv.
    ''' </summary>
    <Sap2.SapObject()> _
    Public Class supv
        Inherits Generic.supv

#Region "shared fields"
        ''' <summary>
        ''' Logger private to this class, named after ZIPORT's supv type.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(supv).FullName)
#End Region


#Region "methods"
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Unlike the other two supv classes, this one passes the identifier straight to the base
        ''' constructor instead of chaining to its own New(), as it has no field to initialise.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
        ''' <summary>
        ''' Sets a property to the passed value.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <param name="value"></param>
        ''' <returns>A list of properties that where changed, this is usually just the passed property</returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim returnValue As Boolean = False
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' state, device_type and version are handled exactly as in the other supv classes, by
            ' comparing the cleaned value first and writing it only if it differs.
            If String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                If state <> cleanValue Then
                    state = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If device_type <> cleanValue Then
                    device_type = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If version <> cleanValue Then
                    version = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'do nothing
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanValue Then
                    Name = cleanValue
                    returnValue = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanValue Then
                    Id = cleanValue
                    returnValue = True
                End If
            End If

            Dim modifiedProperties = New System.Collections.Generic.List(Of String)
            If returnValue Then
                modifiedProperties.Add(PropertyName)
            End If

            Return modifiedProperties
        End Function
        ''' <summary>
        ''' Gets the value of the passed property.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns>The value of the property, or what the base class returns for it</returns>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnValue As Object = Nothing
            ' No clients_connected branch exists here, so that name and any other unlisted name
            ' reach the base class below.
            If String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.version
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = MyBase.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Me.ObjectProperties
            End If
            ' The base class gets the last word for every name that is unmatched or has a Nothing
            ' value.
            If returnValue Is Nothing Then
                'hand off to the base class to continue searching
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function
#End Region
    End Class
End Namespace
