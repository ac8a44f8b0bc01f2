Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.Rcp8Oled
    ''' <summary>
    ''' LWCP Message Object for the supv object
    ''' </summary>
    <SapObjectAttribute()>
    Public Class supv
        Inherits Generic.supv

#Region "Attributes"
        ''' <summary>
        ''' Data object logger
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(supv).FullName)
#End Region

#Region "Properties"
        ''' <summary>
        ''' Member storage for Clients_Connected 
        ''' </summary>
        Private m_Clients_Connected As String

        ''' <summary>
        ''' The property of clients connected
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.NUM, False, True, "0,100,1")>
        Public Property clients_connected() As String
            Get
                ' A timeout of -1 waits for the lock without limit. String.Empty is what the
                ' caller gets if the lock is still not entered.
                Dim retString As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retString = m_Clients_Connected
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retString
            End Get
            Set(value As String)
                ' If the write lock is not entered, the assignment is skipped silently and the
                ' caller gets no error.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    m_Clients_Connected = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Public Sub New()
            ' Starting from String.Empty rather than Nothing means the getter returns a string
            ' from the outset. VB string comparison treats Nothing and "" as equal, so a first
            ' empty value is not reported as a change either way.
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                Me.m_Clients_Connected = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        ''' <summary>
        ''' Constructor with ID.
        ''' </summary>
        ''' <param name="identifier">Object to identify this to</param>
        ''' <remarks>You may put as many arguments that you need, but remember that you must be able to specify a ID Number since you will want to try to create proper Name/Identifies</remarks>
        Public Sub New(ByVal identifier As String)
            ' Me.New() runs the default constructor first so the field is initialised, then Id is
            ' set. Here the identifier is not passed to a base constructor.
            Me.New()
            Me.Id = identifier
        End Sub


        ''' <summary>
        ''' Sets the property value given a name.
        ''' </summary>
        ''' <param name="PropertyName">The name of the property to set the value of</param>
        ''' <param name="value">The value of the property</param>
        ''' <returns>A list of properties that had their value changed</returns>
        ''' <remarks>This is used so we can set a value without knowing its real name (in code)</remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
            Dim bHasChange As Boolean = False

            ' The value is cleaned once, so both the comparison and the stored value use the
            ' cleaned form.
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
            ' state, device_type and version are inherited from Generic.supv. clients_connected is
            ' marked RO in its SapProperty attribute, but it is still written here through its
            ' public setter.
            If String.Equals(PropertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                ' Each branch reads through the getter and writes through the setter, so
                ' clients_connected takes the read lock and then the write lock in turn.
                If (Me.clients_connected <> cleanValue) Then
                    Me.clients_connected = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                If (Me.state <> cleanValue) Then
                    Me.state = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If (Me.device_type <> cleanValue) Then
                    Me.device_type = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If (Me.version <> cleanValue) Then
                    Me.version = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                'Do nothing, we can not set this
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If (Me.Name <> cleanValue) Then
                    Me.Name = cleanValue
                    bHasChange = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If (Me.Id <> cleanValue) Then
                    Me.Id = cleanValue
                    bHasChange = True
                End If
            End If

            ' The list holds at most one entry, the name as passed. Unknown names and
            ' ObjectFullName both yield an empty list.
            Dim retList As New List(Of String)
            If bHasChange Then
                retList.Add(PropertyName)
            End If
            Return retList

        End Function


        ''' <summary>
        ''' For the given propertyName, this is used in order to try to locate the underlying property tree item. In a simple inherited class this should just be a Select-Case statement, in a more complex class it should be delegated to its base class either explicitly or implicitly (default case).
        ''' </summary>
        ''' <param name="propertyName">The property name we want to look up.</param>
        ''' <returns>The value, the caller should validate that the proper type is returned. This will return the full object in cases of tables and related objects - just be aware of what you are going to be getting.</returns>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim retObj As Object = Nothing

            ' The clients_connected getter returns String.Empty at worst, so a match on that name
            ' never falls through to the base lookup. The other names can fall through when their
            ' value is Nothing.
            If String.Equals(propertyName, "clients_connected", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.clients_connected
            ElseIf String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.version
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                retObj = Me.ObjectProperties
            End If

            ' If we have not found it then go to the base method
            If (retObj Is Nothing) Then retObj = MyBase.GetPropertyValueByName(propertyName)

            Return retObj
        End Function
#End Region

    End Class
End Namespace
