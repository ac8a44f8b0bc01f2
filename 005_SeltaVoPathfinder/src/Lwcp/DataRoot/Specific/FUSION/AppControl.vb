' Extends the ELEMENT AppControl node with name-based access to show-profile and fader properties.
' SetPropertyValueByName cleans the incoming text and writes one of five settable properties only
' when the value differs, reporting the name back on a change. GetPropertyValueByName resolves a
' wider set of names, including the read-only Show_Profile_List. It passes any name it cannot
' answer with a non-Nothing value to the base class. Every property used here is inherited; the
' class adds no state beyond its logger.
Imports NLog

Imports SeltaVo.Core

Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.Interfaces
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.FUSION

    ''' <summary>
    ''' The base is the Specific ELEMENT AppControl, not a Generic type, so MyBase calls reach
    ''' whatever lookup that class provides.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class AppControl
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Specific.ELEMENT.AppControl
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType(AppControl).FullName)

        ''' <summary>
        ''' Both constructors forward straight to the ELEMENT AppControl constructors and add no
        ''' setup of their own.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Sets Readable/Changable Properties of the current object using the appropriate
        ''' private class variables.
        ''' </summary>
        ''' <param name="PropertyName">The Name of the LWCP Property as a <see cref="System.String">String</see></param>
        ''' <param name="value">The Value of the LWCP Property as a <see cref="System.String">String</see></param>
        ''' <returns>Names of the changed properties as a <see cref="System.Collections.Generic.List(Of T)">List(Of String)</see></returns>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            ' The cleaned value is what every branch compares and stores, so two inputs that clean
            ' to the same text count as no change.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Matching is case-insensitive and stops at the first hit. ObjectFullName is matched
            ' and left unchanged, and so is any unlisted name such as Show_Profile_List; both
            ' return an empty list without reaching the base setter.
            If (String.Equals(PropertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.ShowProfID <> newValue) Then
                    Me.ShowProfID = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.ShowProfName <> newValue) Then
                    Me.ShowProfName = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase)) Then
                ' For example, if ShowProfStat holds "1", setting "1" keeps ChangesMade False,
                ' while setting "0" stores "0" and returns a one-item list.
                If (Me.ShowProfStat <> newValue) Then
                    Me.ShowProfStat = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.ShowProfList <> newValue) Then
                    Me.ShowProfList = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "FaderList", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.FaderList <> newValue) Then
                    Me.FaderList = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
            ElseIf (String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Name <> newValue) Then
                    Me.Name = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Id <> newValue) Then
                    Me.Id = newValue
                    ChangesMade = True
                End If
            End If

            ' The result is either empty or holds just PropertyName in the caller's spelling, so
            ' Count tells whether anything changed.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            If (String.Equals(propertyName, "ShowProfID", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ShowProfID
            ElseIf (String.Equals(propertyName, "ShowProfName", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ShowProfName
            ElseIf (String.Equals(propertyName, "ShowProfStat", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ShowProfStat
            ElseIf (String.Equals(propertyName, "ShowProfList", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ShowProfList
            ElseIf (String.Equals(propertyName, "FaderList", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.FaderList
            ElseIf (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectChildren
            ElseIf (String.Equals(propertyName, "Show_Profile_List", StringComparison.OrdinalIgnoreCase)) Then
                ' Show_Profile_List is readable here but has no branch in SetPropertyValueByName,
                ' so it cannot be changed by name.
                Response = Me.Show_Profile_List
            ElseIf (String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectProperties
            End If

            ' A Nothing result falls through to the base lookup, which decides the final answer.
            ' This happens for an unmatched name and for a matched property whose value is
            ' Nothing.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class
End Namespace
