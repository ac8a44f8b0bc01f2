' Defines the POWERSTATION element objects mon, supv and LwCH on top of their generic
' counterparts. mon only supplies constructors, while supv and LwCH override the string-keyed
' accessors so individual properties can be pushed and read by name. Each set call cleans the
' value with LwcpMessageProperty.CleanString and writes it only when it differs from the stored
' value. It returns the property name in a list on a real change, so the list separates an update
' from a repeat. Each get call matches the name ordinally, ignoring case, and falls back to the
' base class when nothing matched or the matched member is Nothing.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.POWERSTATION
    ''' <summary>
    ''' Adds nothing to the generic mon element beyond its own Shared logger and the two
    ''' pass-through constructors.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class mon
        Inherits DataRoot.Generic.Element.mon

        ''' <summary>
        ''' Shared, so it is created once per class and named after this class's full type name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(mon).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Exposes state, device_type and version by name, next to the identity properties ObjectName,
    ''' ObjectId and ObjectFullName.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class supv
        Inherits DataRoot.Generic.supv

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(supv).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub


#End Region

        ''' <summary>
        ''' Stores the cleaned value into the member named by PropertyName, compared ordinally and
        ''' ignoring case. If the member already held "ok" and the value cleans to "ok", nothing is
        ''' written and the list is empty. If it held "fail", the member becomes "ok" and the list
        ''' holds PropertyName. Unknown names and ObjectFullName change nothing and are not passed
        ''' to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.state = sCleanString Then
                    Me.state = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.device_type = sCleanString Then
                    Me.device_type = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.version = sCleanString Then
                    Me.version = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectName and ObjectId write the base identity members Name and Id.
                ' ObjectFullName, matched just above, has no body, so the full name can't be set
                ' this way.
                If Not Me.Name = sCleanString Then
                    Me.Name = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = sCleanString Then
                    Me.Id = sCleanString
                    bHasChanged = True
                End If
            End If

            ' At most one name is ever returned, because each call handles a single property.
            Dim lRet As New List(Of String)
            If bHasChanged Then lRet.Add(PropertyName)
            Return lRet
        End Function

        ''' <summary>
        ''' ObjectChildren is readable by name but has no branch in SetPropertyValueByName, so
        ''' children can be read this way but never replaced.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.version
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectProperties
            End If
            ' A listed property that is still Nothing also falls through to the base class, so an
            ' unset value may come back from there rather than as Nothing.
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

    End Class

    ''' <summary>
    ''' Exposes a channel's buttons, on/mute states, PGM and preview assignments, fader gain, source
    ''' identity, talkback and the tt_ values as string-keyed properties.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class LwCH
        Inherits DataRoot.Generic.Element.LwCH

        ''' <summary>
        ''' Shared logger named after this class's full type name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwCH).FullName)

#Region "Constructors"
        Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.New(identifier)

        End Sub
#End Region

        ''' <summary>
        ''' Same update rule as supv, extended to every channel property. The value is compared and
        ''' stored in its cleaned form, and a repeat of the current value gives an empty list. A
        ''' name matching no branch, such as one misspelled beyond case, is ignored without error
        ''' and not passed to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim bHasChanged As Boolean = False
            Dim sCleanString = LwcpMessageProperty.CleanString(value)

            ' The branches test distinct names, so their order only affects how many comparisons a
            ' late name such as tt_st needs, not which branch runs.
            If String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.OFF_But = sCleanString Then
                    Me.OFF_But = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ON_But = sCleanString Then
                    Me.ON_But = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.ON_State = sCleanString Then
                    Me.ON_State = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Mute_State = sCleanString Then
                    Me.Mute_State = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Asg_PGM1 = sCleanString Then
                    Me.Asg_PGM1 = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Asg_PGM2 = sCleanString Then
                    Me.Asg_PGM2 = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Asg_PGM3 = sCleanString Then
                    Me.Asg_PGM3 = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Asg_PGM4 = sCleanString Then
                    Me.Asg_PGM4 = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Asg_PREV = sCleanString Then
                    Me.Asg_PREV = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Fader_Gain = sCleanString Then
                    Me.Fader_Gain = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.src_id = sCleanString Then
                    Me.src_id = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.src_name = sCleanString Then
                    Me.src_name = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.talkback = sCleanString Then
                    Me.talkback = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.tt_cr = sCleanString Then
                    Me.tt_cr = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.tt_prev = sCleanString Then
                    Me.tt_prev = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.tt_st = sCleanString Then
                    Me.tt_st = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' Reached only for ObjectName. ObjectFullName, tested just before, matches but has
                ' an empty branch, so the full name can't be set this way.
                If Not Me.Name = sCleanString Then
                    Me.Name = sCleanString
                    bHasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.Id = sCleanString Then
                    Me.Id = sCleanString
                    bHasChanged = True
                End If
            End If

            ' The returned list carries the name exactly as passed in, not the canonical spelling
            ' used in the comparisons.
            Dim lRet As New List(Of String)
            If bHasChanged Then lRet.Add(PropertyName)
            Return lRet
        End Function

        ''' <summary>
        ''' Covers the same names as SetPropertyValueByName, plus ObjectChildren and the two
        ''' interface-style aliases, which return Children and Properties.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnReference As Object = Nothing
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' The cast binds ObjectChildren to the member as DataRoot.Generic.Element.Fader
                ' declares it, not to a same-named member declared further down LwCH's hierarchy.
                ' Unlike supv, this class does not read Me.ObjectChildren directly.
                returnReference = DirectCast(Me, DataRoot.Generic.Element.Fader).ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.tt_st
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnReference = Me.ObjectProperties
            End If
            ' Runs for unlisted names and for listed members that currently hold Nothing, so both
            ' cases get the base class's answer.
            If returnReference Is Nothing Then
                returnReference = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnReference
        End Function

    End Class
End Namespace
