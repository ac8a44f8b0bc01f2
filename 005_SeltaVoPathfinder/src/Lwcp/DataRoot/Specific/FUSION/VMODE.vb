' Specializes the generic engine VMODE object with name-based access to its AUDIO_MODE and
' IN_SELECT members and to its object-level identity and collections. SetPropertyValueByName
' cleans the incoming text with LwcpMessageProperty.CleanString, matches the name without regard
' to case, and writes only when the stored value differs. It returns a new list holding the
' caller's name after a write, or an empty list otherwise. GetPropertyValueByName reads the same
' members and passes anything it cannot resolve to a non-Nothing value on to the base type.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot

Namespace Lwcp.DataRoot.Specific.FUSION
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class VMODE
        Inherits Generic.Engine.VMODE
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(VMODE).FullName)

#Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
#End Region

        ''' <summary>
        ''' AUDIO_MODE and IN_SELECT are checked before the object-level names. Because each name
        ''' has exactly one branch, that order does not change the outcome. An unrecognised name or
        ''' ObjectFullName returns an empty list without consulting the base setter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase) Then
                If AUDIO_MODE <> cleanedValue Then
                    AUDIO_MODE = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                If IN_SELECT <> cleanedValue Then
                    IN_SELECT = cleanedValue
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
        ''' There is no ObjectChildren branch here, so a request for that name always reaches
        ''' MyBase.GetPropertyValueByName through the Nothing fallback below.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase) Then
                returnValue = AUDIO_MODE
            ElseIf String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase) Then
                returnValue = IN_SELECT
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

            ' The base getter also receives matched names whose member currently holds Nothing,
            ' and its answer is returned unchanged.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
