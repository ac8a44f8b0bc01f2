' Lets generic code set and read the string fields of an object derived from the generic Engine IN
' by name. The setter cleans the value, writes State, GAIN, TimeUp, TimeDown, ObjectName or
' ObjectId only when it changes, and reports that name. The getter returns those fields plus the
' identity, children and property collections. It defers to the base class whenever its own lookup
' yields Nothing.
Imports System.Collections.Generic
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.FUSION

    ''' <summary>
    ''' Bracketed because In is a Visual Basic keyword.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class [IN]
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Engine.[IN]
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType([IN]).FullName)

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Example: if TimeUp already equals the cleaned value, ("timeup", value) returns an empty
        ''' list. Otherwise TimeUp takes the cleaned value and the list is {"timeup"}, in the
        ''' caller's casing. Unknown names and ObjectFullName change nothing and are not handed to
        ''' the base setter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            Dim changedProperties As New List(Of String)

            Dim propertyValueChanged As Boolean = False
            ' Fields always receive the cleaned string, so later calls compare cleaned text
            ' against cleaned text.
            Dim CleanedValueString As String = LwcpMessageProperty.CleanString(value)
            If (String.Equals(PropertyName, "State", System.StringComparison.OrdinalIgnoreCase)) Then
                ' Nothing and an empty string compare equal here, so that pair counts as no
                ' change.
                If (State <> CleanedValueString) Then
                    State = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "GAIN", System.StringComparison.OrdinalIgnoreCase)) Then
                If (GAIN <> CleanedValueString) Then
                    GAIN = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "TimeUp", System.StringComparison.OrdinalIgnoreCase)) Then
                If (TimeUp <> CleanedValueString) Then
                    TimeUp = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "TimeDown", System.StringComparison.OrdinalIgnoreCase)) Then
                If (TimeDown <> CleanedValueString) Then
                    TimeDown = CleanedValueString
                    propertyValueChanged = True
                End If
            Else
                ' Identity names are tried only after the four engine names miss.
                If (String.Equals(PropertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                ElseIf (String.Equals(PropertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                    If (Name <> CleanedValueString) Then
                        Name = CleanedValueString
                        propertyValueChanged = True
                    End If
                ElseIf (String.Equals(PropertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                    If Id <> CleanedValueString Then
                        Id = CleanedValueString
                        propertyValueChanged = True
                    End If
                End If
            End If

            If (propertyValueChanged = True) Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' Each name matches one branch, so the order of the tests does not change the result.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim returnObj As Object = Nothing

            If (String.Equals(propertyName, "ObjectChildren", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = MyBase.ObjectChildren
            ElseIf (String.Equals(propertyName, "State", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.State
            ElseIf (String.Equals(propertyName, "GAIN", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.GAIN
            ElseIf (String.Equals(propertyName, "TimeUp", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.TimeUp
            ElseIf (String.Equals(propertyName, "TimeDown", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.TimeDown
            ElseIf (String.Equals(propertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ObjectProperties
            End If

            ' A Nothing from a matched field also reaches the base getter, so an unset local field
            ' and a name only the base resolves look the same to callers.
            If (returnObj Is Nothing) Then
                returnObj = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnObj
        End Function

    End Class
End Namespace
