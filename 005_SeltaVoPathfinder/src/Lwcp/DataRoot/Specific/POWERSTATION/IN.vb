' Exposes an input's state, gain and up and down times as string properties that can be read or
' written by name, over the generic engine IN. Writes pass through cleaning and are stored only
' when the value differs; the method then returns the property name in a list to signal the
' change. Reads resolve local names first and fall back to the base class for anything unresolved
' or Nothing.
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.POWERSTATION

    ''' <summary>
    ''' The class name is bracketed because In is a Visual Basic keyword; the brackets only escape
    ''' it, and the name is still IN.
    ''' </summary>
    <SapObject()>
    Public Class [IN]
        Inherits DataRoot.Generic.Engine.[IN]

        ''' <summary>
        ''' Logger named after this type's full name, shared by every instance of the class.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType([IN]).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Returns an empty list for no change, for an unknown name or for ObjectFullName, and
        ''' otherwise a list with PropertyName as given. Unknown names are not passed on to the base
        ''' class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim SendMsg As Boolean = False

            ' Cleaning first means both the comparison and the stored value use the cleaned form.
            value = LwcpMessageProperty.CleanString(value)


            ' Example: with State at "1", setting "1" returns an empty list, while setting "0"
            ' stores it and returns {"State"}.
            If String.Equals(PropertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                If State <> value Then
                    State = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                If GAIN <> value Then
                    GAIN = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                ' TimeUp and TimeDown are stored separately, and this method does not check one
                ' against the other.
                If TimeUp <> value Then
                    TimeUp = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                If TimeDown <> value Then
                    TimeDown = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectName writes Name, and ObjectId below writes Id.
                If Name <> value Then
                    Name = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> value Then
                    Id = value
                    SendMsg = True
                End If
            End If


            Dim result As New List(Of String)
            ' The flag is raised only by a branch whose value really differed.
            If SendMsg = True Then
                result.Add(PropertyName)
            End If
            Return result
        End Function


        ''' <summary>
        ''' The names are distinct, so testing ObjectChildren first does not change which branch
        ''' answers.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                result = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "State", StringComparison.OrdinalIgnoreCase) Then
                result = State
            ElseIf String.Equals(propertyName, "GAIN", StringComparison.OrdinalIgnoreCase) Then
                result = GAIN
            ElseIf String.Equals(propertyName, "TimeUp", StringComparison.OrdinalIgnoreCase) Then
                result = TimeUp
            ElseIf String.Equals(propertyName, "TimeDown", StringComparison.OrdinalIgnoreCase) Then
                result = TimeDown
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                result = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                result = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                result = Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                result = Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                result = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                result = ObjectProperties
            End If

            ' Defers to the base getter when no name matched or the matched member is Nothing.
            If result Is Nothing Then
                result = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return result
        End Function
    End Class
End Namespace
