' Specializes the generic engine SUB object with name-based access to its Master_Gain member and
' its object-level identity and collections. SetPropertyValueByName cleans the incoming text once
' with LwcpMessageProperty.CleanString, writes Master_Gain, Name or Id only when the stored value
' differs, and returns a new list naming the property if a write happened. GetPropertyValueByName
' resolves the same names plus the collection names, deferring to the base type whenever its
' lookup yields Nothing.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot

Namespace Lwcp.DataRoot.Specific.FUSION
    ''' <summary>
    ''' The square brackets escape the VB keyword Sub so it can serve as the class name; the same
    ''' escaping is needed wherever the type is named in code, as in GetType([SUB]).
    ''' </summary>
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class [SUB]
        Inherits Generic.Engine.[SUB]
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType([SUB]).FullName)

#Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
#End Region

        ''' <summary>
        ''' Master_Gain is the only engine-specific writable member. If it already holds the cleaned
        ''' text, the list comes back empty. Otherwise it holds PropertyName as passed, for example
        ''' "master_gain". Names other than the four tested here change nothing.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Master_Gain <> cleanedValue Then
                    Master_Gain = cleanedValue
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

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Master_Gain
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

            ' The fallback tests the value, so a Master_Gain still holding Nothing is also looked
            ' up through MyBase.GetPropertyValueByName.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
