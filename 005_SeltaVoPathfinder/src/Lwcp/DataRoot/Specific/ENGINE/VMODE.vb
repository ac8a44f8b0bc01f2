Imports NLog

Imports SeltaVo.Core

Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.Interfaces
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.ENGINE

    ''' <summary>
    ''' ENGINE VMODE, which exposes AUDIO_MODE and IN_SELECT by name. Its body is the same as
    ''' EngineAcl.VMODE over the same Generic.Engine.VMODE base, so a change to one usually needs
    ''' the other.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class VMODE
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Engine.VMODE
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType(VMODE).FullName)

        ''' <summary>
        ''' Public Class Constructor for a Lwcp Object - this is called by the SAP framework when creating
        ''' a new instance of the object in response to a client which is connecting to the SAP framework
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Public Class Constructor for a Lwcp Object - this is called by the SAP framework when creating
        ''' a new instance of the object that is not rooted at the system root node.
        ''' </summary>
        ''' <param name="identifier">Required property which specifies the name of this node</param>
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
            ' Cleaning happens once, and the cleaned text is what gets compared and stored.
            ' Resending an equal value therefore reports nothing.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names match ordinally, ignoring case. ObjectFullName is matched but never assigned.
            ' Any name not listed leaves the object untouched and returns an empty list, because
            ' the base setter is not called.
            If (String.Equals(PropertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.AUDIO_MODE <> newValue) Then
                    Me.AUDIO_MODE = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.IN_SELECT <> newValue) Then
                    Me.IN_SELECT = newValue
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

            ' At most one entry, using the caller's spelling of the name rather than the declared
            ' one.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            If (String.Equals(propertyName, "AUDIO_MODE", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.AUDIO_MODE
            ElseIf (String.Equals(propertyName, "IN_SELECT", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.IN_SELECT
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

            ' Reached both for names not handled above and for a handled property that currently
            ' holds Nothing.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class
End Namespace
