Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element

    ''' <summary>
    ''' A Lwcp Show Profile
    ''' </summary>
    ''' <remarks></remarks>
    <SapObjectAttribute()> _
    Public Class ShowProfile

        Inherits StaticObject


#Region "Logging"

        ' setup logger
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(ShowProfile).FullName)

#End Region


#Region "Children"


        ' list of child objects
        <SapSubObjectList(New Type() {})> _
        Public Overrides ReadOnly Property ObjectChildren() As SapObjectList(Of ILwcpObject)
            Get
                ' no children
                Return New SapObjectList(Of ILwcpObject)  ' empty list
            End Get
        End Property

#End Region


#Region "Properties"


        ' the profile name
        Private m_Name As String
        ''' <summary>
        ''' Shadows the inherited Name, so this is the profile name; the base-class name is reached
        ''' only as MyBase.Name and is exposed under ObjectName.
        ''' </summary>
        <FriendlyName()> _
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True, "", False, "", "")> _
        Public Shadows Property Name() As String
            Get
                ' Starts empty so the getter returns an empty string, not Nothing, if the read
                ' lock is not granted; with a timeout of -1 the wait itself has no limit.
                Dim value As String = String.Empty

                ' try to get a read lock
                If m_ThreadLocker.TryEnterReadLock((-1)) Then

                    ' get the value
                    value = m_Name

                    ' release lock
                    m_ThreadLocker.ExitReadLock()
                End If

                ' return value
                Return value
            End Get
            Set(ByVal Value As String)
                ' try to get a write lock
                If m_ThreadLocker.TryEnterWriteLock((-1)) Then

                    ' set value
                    m_Name = Value

                    ' release lock
                    m_ThreadLocker.ExitWriteLock()
                End If
            End Set
        End Property


#End Region


#Region "New"

        ''' <summary>
        ''' New show profile with defaults
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

            ' get a write lock
            If (m_ThreadLocker.TryEnterWriteLock(-1)) Then

                ' set defaults
                m_Name = "Unknown"

                ' release lock
                m_ThreadLocker.ExitWriteLock()
            End If


        End Sub

        ''' <summary>
        ''' New show profile
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal identifier As String)

            ' default values
            Me.New()

            ' set the identifier
            Me.Id = identifier
        End Sub

        ''' <summary>
        ''' New show profile
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal identifier As String, ByVal name As String)

            ' default values
            Me.New()

            ' set the identifier
            Me.Id = identifier

            ' set the name
            Me.m_Name = name
        End Sub

#End Region


#Region "Functions"

        ''' <summary>
        ''' Parse a profile list compressed string
        ''' </summary>
        ''' <param name="list">the profile list</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ParseProfileList(ByVal list As String) As Dictionary(Of String, ShowProfile)

            ' new list of profiles
            Dim oProfileList As New Dictionary(Of String, ShowProfile)


            ' unencapsulate the seed and decompress
            Dim seedDecomp As String = LwcpMessageProperty.Unencap(list)


            ' attempt to load the decompressed seed into an xml document
            Dim xmlDoc As New Xml.XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' decompressed text.
            xmlDoc.XmlResolver = Nothing
            ' Load errors are swallowed: a malformed or empty string leaves the document empty, so
            ' the method returns an empty dictionary instead of throwing.
            Try
                ' attempt to load the document
                xmlDoc.LoadXml(seedDecomp)
            Catch ex As Exception

            End Try

            ' get a list of profile xml elements
            Dim xmlProfiles As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("showprofile")
            ' GetElementsByTagName matches the exact, case-sensitive tag at any depth. Profiles
            ' without an id are dropped, and two profiles with the same id make Dictionary.Add
            ' throw ArgumentException, which is not caught here.
            For Each xmlProfile As Xml.XmlElement In xmlProfiles

                ' parse the xml for this profile
                Dim name, id As String
                ' A profile with no name element keeps an empty name, because the two-argument
                ' constructor overwrites the "Unknown" default with it.
                name = String.Empty
                id = String.Empty

                ' loop through the parts of this profile
                For Each xmlProfilePart As Xml.XmlElement In xmlProfile.ChildNodes

                    ' Part names match ignoring case, unlike the tag above. If a part repeats, the
                    ' last one wins.
                    If String.Equals(xmlProfilePart.Name, "id", StringComparison.OrdinalIgnoreCase) Then
                        ' set the profile id
                        id = xmlProfilePart.InnerText
                    ElseIf String.Equals(xmlProfilePart.Name, "name", StringComparison.OrdinalIgnoreCase) Then
                        ' set the profile name
                        name = xmlProfilePart.InnerText
                    End If
                Next

                ' if the id is present then add it to the list
                If id <> String.Empty Then

                    ' instatiate new object
                    oProfileList.Add(id, New ShowProfile(id, name))
                End If
            Next


            ' return the dictionary
            Return oProfileList
        End Function


        ''' <summary>
        ''' Sets a property on this object based on a 'property name' and it's 'value'. The individual properties are
        ''' set and all valid and proper values can be set. No properties are set which would result in breaking this
        ''' object or the values it contains. Returns the names of the properties that have been set.
        ''' </summary>
        ''' <param name="PropertyName">the name of the property to set</param>
        ''' <param name="value">the value to set the property to</param>
        ''' <returns>returns the list of properties that have been set</returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)

            ' figure out what property is being set, if it is read-only then
            ' there will be no case to match it and nothing is set
            Dim hasBeenSet As Boolean = False

            ' clean value -- assume that pretty much everything will benefit from this, if not 
            ' then the child class will need to override this function without calling the base version
            Dim cleanValue As String = LwcpMessageProperty.CleanString(value)

            ' try to find the property name
            If String.Equals(PropertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                ' only set if different
                If Me.Name <> cleanValue Then
                    ' set value
                    Me.Name = cleanValue
                    ' Only a real change is reported, so setting the same cleaned value returns an
                    ' empty list.
                    hasBeenSet = True

                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName, matched above, is accepted but changes nothing. ObjectName
                ' writes the base-class name, not the shadowing profile Name.
                If MyBase.Name <> cleanValue Then
                    ' set value
                    MyBase.Name = cleanValue
                    hasBeenSet = True

                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ' Keys in a dictionary returned by ParseProfileList were taken at parse time and
                ' do not follow a later change of Id.
                If Me.Id <> cleanValue Then

                    ' set value
                    Me.Id = cleanValue
                    hasBeenSet = True

                End If

            End If


            ' if it has been set then add it to the list
            Dim propsChanged As New List(Of String)
            ' The list holds at most one entry, the property name as the caller spelled it.
            If hasBeenSet Then
                propsChanged.Add(PropertyName)
            End If

            ' return the list changed properties
            Return propsChanged

        End Function


        ''' <summary>
        ''' Gets a property on this object based on a 'property name'. The individual properties are
        ''' returned to the caller. Returns object, if the type cant be determined.
        ''' </summary>
        ''' <param name="propertyName">the name of the property to return</param>
        ''' <returns>returns the property value requested</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object

            ' the value found for the property
            Dim oReturnValue As Object = Nothing

            ' Names match ignoring case. ObjectChildren returns a new empty list on each call.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "Name", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = Name
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectName gives the base-class name; Name above gives the profile name.
                oReturnValue = MyBase.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                oReturnValue = ObjectProperties
            End If

            ' trigger base if nothing found
            If oReturnValue Is Nothing Then
                ' A matched property whose value is Nothing also falls through to the base lookup.
                oReturnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            ' return the property values
            Return oReturnValue
        End Function

#End Region

    End Class

End Namespace
