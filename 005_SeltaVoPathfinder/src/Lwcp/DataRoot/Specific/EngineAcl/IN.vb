Imports NLog

Imports SeltaVo.Core

Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.Interfaces
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.EngineAcl

    ''' <summary>
    ''' Brackets let the keyword IN be used as a class name. This is the EngineAcl variant of
    ''' Generic.Engine.IN, exposing State, GAIN, TimeUp and TimeDown by name.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class [IN]
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Engine.[IN]
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType([IN]).FullName)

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
            ' The cleaned value, not the raw one, is compared and stored. Two raw inputs that
            ' clean to the same text count as no change.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names match ordinally, ignoring case, and the first hit wins. ObjectFullName is
            ' matched but not applied. Unknown names change nothing, and the base setter is not
            ' consulted, so base-only properties cannot be written through this method.
            If (String.Equals(PropertyName, "State", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.State <> newValue) Then
                    Me.State = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "GAIN", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.GAIN <> newValue) Then
                    Me.GAIN = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "TimeUp", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.TimeUp <> newValue) Then
                    Me.TimeUp = newValue
                    ChangesMade = True
                End If
            ElseIf (String.Equals(PropertyName, "TimeDown", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.TimeDown <> newValue) Then
                    Me.TimeDown = newValue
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

            ' The list holds one entry only when a value actually changed. Example: with GAIN at
            ' "-6", setting "gain" to "-6" returns an empty list, and setting it to "-3" returns
            ' {"gain"}.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            ' ObjectChildren is readable here but has no branch in SetPropertyValueByName.
            If (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectChildren
            ElseIf (String.Equals(propertyName, "State", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.State
            ElseIf (String.Equals(propertyName, "GAIN", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.GAIN
            ElseIf (String.Equals(propertyName, "TimeUp", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.TimeUp
            ElseIf (String.Equals(propertyName, "TimeDown", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.TimeDown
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

            ' The base lookup runs for unknown names and also for a handled property whose value
            ' is Nothing.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class

#Region "SUB"

    ''' <summary>
    ''' Brackets let the keyword SUB be used as a class name. This is the EngineAcl variant of
    ''' Generic.Engine.SUB, and Master_Gain is its only settable property beyond the identity names.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class [SUB]
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Engine.[SUB]
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType([SUB]).FullName)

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
            ' The value is cleaned once, then used for both the comparison and the assignment.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names match ordinally, ignoring case. ObjectFullName is matched but not applied, and
            ' unlisted names return an empty list without calling the base setter.
            If (String.Equals(PropertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase)) Then
                If (Me.Master_Gain <> newValue) Then
                    Me.Master_Gain = newValue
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

            ' The result is empty when nothing changed. Otherwise it holds PropertyName as the
            ' caller spelled it.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            ' ObjectChildren is readable but has no set branch.
            If (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectChildren
            ElseIf (String.Equals(propertyName, "Master_Gain", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.Master_Gain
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

            ' The base lookup also runs when a handled property holds Nothing, not only for
            ' unknown names.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class

#End Region

    ''' <summary>
    ''' EngineAcl variant of Generic.Engine.VMIX. Only ObjectName and ObjectId can be changed
    ''' through SetPropertyValueByName, and every other readable value is get-only here.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class VMIX
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Engine.VMIX
        ''' <summary>
        ''' Standard Class Logger Object
        ''' </summary>
        Private Shared sm_Logger As Nlog.Logger = Nlog.LogManager.GetLogger(GetType(VMIX).FullName)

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
            ' The cleaned value is what gets compared and stored.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' ObjectFullName is matched but assigns nothing, so it returns an empty list. Unlisted
            ' names do the same and never reach the base setter.
            If (String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase)) Then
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

            ' The list holds at most one entry, the caller's spelling of the changed name.
            Dim Response As New System.Collections.Generic.List(Of String)
            If ChangesMade Then
                Response.Add(PropertyName)
            End If

            Return Response
        End Function

        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            Dim Response As Object = Nothing

            If (String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase)) Then
                Response = Me.ObjectChildren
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

            ' The base lookup runs for unknown names and for handled properties that hold Nothing.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class

    ''' <summary>
    ''' EngineAcl VMODE, whose body is the same as ENGINE.VMODE over the same base. Keep the two
    ''' property lists in step when either changes.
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
            ' The value is cleaned once before comparing, so an unchanged cleaned value reports
            ' nothing.
            Dim ChangesMade As Boolean = False, newValue As String = LwcpMessageProperty.CleanString(value)

            ' Names match ordinally, ignoring case. ObjectFullName is matched but not applied, and
            ' unlisted names change nothing without calling the base setter.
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

            ' The list is empty when no value changed, and otherwise holds the caller's spelling
            ' of PropertyName.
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

            ' Also reached when AUDIO_MODE or IN_SELECT holds Nothing, in which case the base
            ' lookup's answer is returned.
            If (Response Is Nothing) Then
                Response = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return Response
        End Function

    End Class
End Namespace
