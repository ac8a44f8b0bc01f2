' Represents the supervisor object and holds three text values, state, device type and version,
' each kept in a private field guarded by the inherited m_ThreadLocker. Incoming messages write
' these values through SetPropertyValueByName, which cleans each value and reports the names that
' changed. GetPropertyValueByName returns the values by name and hands unmatched names to
' StaticObject. GetSeeds asks only for "state", addressed by type name alone with no Id.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog
Namespace Lwcp.DataRoot.Generic
    <SapObject()> _
    Public Class supv
        Inherits StaticObject

        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(supv).FullName)

        ''' <summary>
        ''' Backing fields for state, device_type and version; each is accessed only under
        ''' m_ThreadLocker.
        ''' </summary>
        Private m_State As String
        Private m_Device_Type As String
        Private m_Version As String

#Region "Property - Supervisor State"

        ''' <summary>
        ''' Holds the same name that GetSeeds and both by-name methods spell as the literal "state".
        ''' </summary>
        Public Shared sm_State_PropertyName As String = "state"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Property state() As String
            Get
                Dim l_StateText As String = String.Empty

                ' Waits without limit for the read lock. If the lock is not obtained, the getter
                ' returns "" instead of the stored state.
                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    l_StateText = Me.m_State
                    m_ThreadLocker.ExitReadLock()
                End If

                Return l_StateText

            End Get
            Set(value As String)
                ' Tests the Boolean result directly, which behaves the same as the "= True" form
                ' used by the other setters; if the lock is not obtained, the value is dropped.
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    Me.m_State = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property
#End Region

#Region "property - supv device type"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Property device_type As String
            Get
                Dim l_DeviceType As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    l_DeviceType = Me.m_Device_Type
                    m_ThreadLocker.ExitReadLock()
                End If

                Return l_DeviceType

            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    Me.m_Device_Type = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

#Region "property - supv version"

        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)>
        Public Property version As String
            Get
                Dim l_Version As String = String.Empty

                If m_ThreadLocker.TryEnterReadLock(-1) = True Then
                    l_Version = Me.m_Version
                    m_ThreadLocker.ExitReadLock()
                End If

                Return l_Version

            End Get
            Set(value As String)
                If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                    Me.m_Version = value
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property

#End Region

#Region "Object Children"

        ''' <summary>
        ''' Returns the inherited cm_ObjectChildren instance itself rather than a copy.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectChildren As SapObjectList(Of ILwcpObject)
            Get
                Return Me.cm_ObjectChildren
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()

            ' Sets all three fields to "" under one write lock, so the getters never start out
            ' returning Nothing.
            If m_ThreadLocker.TryEnterWriteLock(-1) = True Then
                m_State = String.Empty
                m_Device_Type = String.Empty
                m_Version = String.Empty
                m_ThreadLocker.ExitWriteLock()
            End If

        End Sub

        ''' <param name="identifier">
        ''' Unique object identifier.
        ''' </param>
        Public Sub New(identifier As String)
            ' Chains to the parameterless constructor so the fields are initialized before Id is
            ' assigned.
            Me.New()

            Me.Id = identifier
        End Sub

#End Region

#Region "Requests"

        Public Function GetSeeds() As List(Of String)
            Return supv.GetSeeds(Me)
        End Function

        Public Shared Function GetSeeds(supervisor As supv) As List(Of String)

            Dim l_Seeds As New List(Of String)
            ' Unlike other objects' seeds, the target is only the type name (for example "supv")
            ' with no separator or Id, and the only property requested is state; the line ends
            ' with CRLF.
            l_Seeds.Add(String.Format("{0} {1} {2}", LwcpMessage.Operations.Get, supervisor.GetType.Name, "state") & ControlChars.CrLf)
            Return l_Seeds

        End Function

#End Region

#Region "Set Property Value By Name"

        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)

            Dim l_Changed As Boolean = False
            ' Values are cleaned with LwcpMessageProperty.CleanString before comparison, so a
            ' change is flagged only when the cleaned text differs from the current value.
            Dim l_CleanValue = LwcpMessageProperty.CleanString(value)
            Dim l_PropertyName As String = PropertyName

            If String.Equals(l_PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then

                If Me.state <> l_CleanValue Then
                    Me.state = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then

                If Me.device_type <> l_CleanValue Then
                    Me.device_type = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then

                If Me.version <> l_CleanValue Then
                    Me.version = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(l_PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                If Me.Name <> l_CleanValue Then
                    Me.Name = l_CleanValue
                    l_Changed = True
                End If

            ElseIf String.Equals(l_PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Me.Id <> l_CleanValue Then
                    Me.Id = l_CleanValue
                    l_Changed = True
                End If

            End If

            ' Returns an empty list for no change, which includes the no-op ObjectFullName branch
            ' and unknown names; otherwise it returns the caller's original PropertyName.
            If Not l_Changed Then
                Return New List(Of String)
            Else
                Return New List(Of String) From {PropertyName}
            End If

        End Function

#End Region

#Region "Get Property Value By Name"

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim retVal As Object = Nothing

            ' The first matching Case wins, and names are compared without regard to case.
            Select Case True

                Case String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.state

                Case String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.device_type

                Case String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.version

                ' This class answers ObjectChildren itself, returning the inherited list from the
                ' property above.
                Case String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.ObjectChildren

                Case String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.FullName

                Case String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Name

                Case String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Id

                Case String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Children

                Case String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.Properties

                Case String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)
                    retVal = Me.ObjectProperties

            End Select

            ' Names not matched here, and matched values that are Nothing, are resolved by
            ' StaticObject.GetPropertyValueByName.
            If retVal Is Nothing Then
                retVal = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return retVal

        End Function

#End Region

    End Class
End Namespace
