' Gives a fader channel the seed and name-based property access used for it in messages, on top of
' Fader. GetSeeds builds a Get request that, unlike the monitor module's, names the channel by its
' Id. SetPropertyValueByName changes a value only when its cleaned form differs and reports the
' changed name. GetPropertyValueByName answers known names directly and otherwise falls back to
' the Fader lookup.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Generic.Element
<SapObject()> _
Public Class LwCH : Inherits Fader : Implements ILwCh
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwCH).FullName)
#Disable Warning BC42008 ' ThreadLocker lockstatement warning

    ''' <exclude/>
    Public Sub New()
        ' The class declares no fields of its own, so construction is left entirely to Fader.
        MyBase.New()
    End Sub


    ''' <exclude/>
    Public Sub New(ByVal identifier As String)
        ' The identifier is passed on to Fader unchanged.
        MyBase.New(identifier)
    End Sub


    ''' <summary>
    ''' Overrides the base seed method by forwarding to the shared overload with this channel.
    ''' </summary>
    Public Overrides Function GetSeeds() As List(Of String)
        Return LwCH.GetSeeds(Me)
    End Function

    ''' <summary>
    ''' Builds one request line from the Get operation, a space, LwCH, the separator from
    ''' LwcpMessageBase.GetIdSeparator, the channel Id, a space, and the comma-joined decorated
    ''' property names. The line ends in CR LF.
    ''' </summary>
    Public Shared Overloads Function GetSeeds(ByVal fader As Lwcp.DataRoot.Generic.Element.LwCH) As List(Of String)
        Dim seeds As New List(Of String)
        Dim SeedSubs As String
        Dim properties As List(Of String) = StaticObject.GetSapDecoratedPropertyNames(fader, True)
        SeedSubs = String.Join(",", properties.ToArray)
        ' For Id 7 and names ON_State and Fader_Gain, the line is the Get operation text, a space,
        ' LwCH, the separator, 7, a space, ON_State,Fader_Gain, then CR LF.
        seeds.Add(String.Format("{0} {1}{2}{3} {4}", LwcpMessage.Operations.Get, "LwCH", LwcpMessageBase.GetIdSeparator, fader.Id, SeedSubs) & New String(ControlChars.CrLf))
        Return seeds
    End Function

    ''' <summary>
    ''' Follows the same rules as the monitor module's version. Names match case-insensitively, a
    ''' value is written only when its cleaned form differs, and unknown names are neither handled
    ''' nor forwarded to Fader.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As List(Of String)
        'Process the property
        Dim UpdatedProperty As Boolean = False
        ' All comparisons and writes use this cleaned form, so the raw text never reaches a
        ' property.
        Dim cleanValue As String = LwcpMessageProperty.CleanString(value)
        If String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.OFF_But = cleanValue Then
                Me.OFF_But = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.ON_But = cleanValue Then
                Me.ON_But = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.ON_State = cleanValue Then
                Me.ON_State = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Mute_State = cleanValue Then
                Me.Mute_State = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Asg_PGM1 = cleanValue Then
                Me.Asg_PGM1 = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Asg_PGM2 = cleanValue Then
                Me.Asg_PGM2 = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Asg_PGM3 = cleanValue Then
                Me.Asg_PGM3 = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Asg_PGM4 = cleanValue Then
                Me.Asg_PGM4 = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Asg_PREV = cleanValue Then
                Me.Asg_PREV = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Fader_Gain = cleanValue Then
                Me.Fader_Gain = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.src_id = cleanValue Then
                Me.src_id = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.src_name = cleanValue Then
                Me.src_name = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.talkback = cleanValue Then
                Me.talkback = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_cr = cleanValue Then
                Me.tt_cr = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_prev = cleanValue Then
                Me.tt_prev = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.tt_st = cleanValue Then
                Me.tt_st = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
        ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            ' An ObjectFullName request is matched just above but assigns nothing, so it always
            ' returns an empty list.
            If Not Me.Name = cleanValue Then
                Me.Name = cleanValue
                UpdatedProperty = True
            End If
        ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            If Not Me.Id = cleanValue Then
                Me.Id = cleanValue
                UpdatedProperty = True
            End If
        End If

        ' The list holds the name exactly as passed when a value changed, for example ON_STATE for
        ' a change to ON_State. Otherwise it is empty.
        Dim ReturnObjects As New List(Of String)
        If UpdatedProperty Then
            ReturnObjects.Add(PropertyName)
        End If

        Return ReturnObjects

    End Function

    ''' <summary>
    ''' ObjectChildren is checked first and returns the base list. The channel's own properties come
    ''' next, then the object members held by the base class.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Dim ReturnObject As Object = Nothing

        If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.ObjectChildren
        ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.OFF_But
        ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.ON_But
        ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.ON_State
        ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Mute_State
        ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Asg_PGM1
        ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Asg_PGM2
        ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Asg_PGM3
        ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Asg_PGM4
        ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Asg_PREV
        ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.Fader_Gain
        ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.src_id
        ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.src_name
        ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.talkback
        ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_cr
        ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_prev
        ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = Me.tt_st
        ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.FullName
        ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Name
        ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Id
        ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Children
        ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.Properties
        ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
            ReturnObject = MyBase.ObjectProperties
        End If

        ' This fallback runs whenever the result is Nothing, so a matched property whose value is
        ' Nothing is also looked up again by Fader.
        If (ReturnObject Is Nothing) Then ReturnObject = MyBase.GetPropertyValueByName(propertyName)
        Return ReturnObject
    End Function
End Class
End Namespace
