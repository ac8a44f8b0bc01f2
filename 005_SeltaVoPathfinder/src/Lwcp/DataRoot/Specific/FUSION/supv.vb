' Specializes the generic supv object with name-based access to its state, device_type and version
' members and to its object-level identity and collections. SetPropertyValueByName cleans the
' incoming text once with LwcpMessageProperty.CleanString and matches the name without regard to
' case. It assigns only when the stored value differs, and returns a new list naming the property
' after a write. GetPropertyValueByName reads the same members plus the children and property
' collections, and defers to the base type whenever its own lookup yields Nothing.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot

Namespace Lwcp.DataRoot.Specific.FUSION
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class supv
        Inherits Generic.supv
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(supv).FullName)

#Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
#End Region

        ''' <summary>
        ''' Writable names are state, device_type, version, ObjectName and ObjectId. Re-sending an
        ''' unchanged value, sending ObjectFullName, or sending any other name returns an empty
        ''' list, and the base setter is never called. A changed "STATE" returns a list holding
        ''' "STATE".
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                If state <> cleanedValue Then
                    state = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If device_type <> cleanedValue Then
                    device_type = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If version <> cleanedValue Then
                    version = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                If Name <> cleanedValue Then
                    Name = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> cleanedValue Then
                    Id = cleanedValue
                    hasChanged = True
                End If
            End If

            changedProperties = New List(Of String)
            If hasChanged Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' The supv members are checked before the object-level names. ObjectChildren can be read
        ''' here although the setter offers no way to write it.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                returnValue = state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                returnValue = device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                returnValue = version

            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Id

            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Children

            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectProperties
            End If

            ' This covers unknown names and any matched member, such as version, that still holds
            ' Nothing; the base result is returned as is.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
