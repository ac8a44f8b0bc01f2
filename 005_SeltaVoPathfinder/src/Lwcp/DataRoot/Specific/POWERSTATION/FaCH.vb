' Gives a fader channel's routing, on, mute, program and preview assignment, gain, source and
' talkback settings string properties that can be read or written by name. It extends the generic
' element FaCH. The setter cleans the value, compares it with the current one and stores it only
' if it differs, returning the name in a list so the caller can tell whether anything changed. The
' getter answers the same names plus read-only ones, such as Src_Profile_List, children and
' property collections, and passes anything unanswered to the base class.
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports NLog

Namespace Lwcp.DataRoot.Specific.POWERSTATION

    <SapObject()>
    Public Class FaCH
        Inherits DataRoot.Generic.Element.FaCH

        ''' <summary>
        ''' Logger named after this type's full name, shared by every instance of the class.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(FaCH).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' One call changes at most one property, and the result holds at most that one name.
        ''' Unknown names, and names that are only readable in GetPropertyValueByName, return an
        ''' empty list without reaching the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim SendMsg As Boolean = False

            ' Because cleaning comes before the comparison, a value that cleans to what is already
            ' stored is treated as unchanged and not reported.
            value = LwcpMessageProperty.CleanString(value)


            ' The property names are all distinct, so the order of the branches does not affect
            ' which one runs. A new settable property needs its own branch here and a matching one
            ' in GetPropertyValueByName.
            If String.Equals(PropertyName, "src_lwch", StringComparison.OrdinalIgnoreCase) Then
                If src_lwch <> value Then
                    src_lwch = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "src_list", StringComparison.OrdinalIgnoreCase) Then
                If src_list <> value Then
                    src_list = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                ' OFF_But and ON_But are separate properties, so setting one leaves the other as
                ' it was.
                If OFF_But <> value Then
                    OFF_But = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                If ON_But <> value Then
                    ON_But = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                If ON_State <> value Then
                    ON_State = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                If Mute_State <> value Then
                    Mute_State = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                ' The four program assignments and the preview assignment each have their own
                ' branch. Example: setting Asg_PGM2 to a new value returns {"Asg_PGM2"} and leaves
                ' Asg_PGM1, Asg_PGM3, Asg_PGM4 and Asg_PREV untouched.
                If Asg_PGM1 <> value Then
                    Asg_PGM1 = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM2 <> value Then
                    Asg_PGM2 = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM3 <> value Then
                    Asg_PGM3 = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM4 <> value Then
                    Asg_PGM4 = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PREV <> value Then
                    Asg_PREV = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                ' Fader_Gain takes the cleaned string as it stands; this method does no range
                ' check or conversion.
                If Fader_Gain <> value Then
                    Fader_Gain = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                ' src_id and src_name are set independently, so changing one does not update the
                ' other.
                If src_id <> value Then
                    src_id = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                If src_name <> value Then
                    src_name = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                ' talkback and the three tt_ properties below follow the same compare-then-store
                ' rule.
                If talkback <> value Then
                    talkback = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                If tt_cr <> value Then
                    tt_cr = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                If tt_prev <> value Then
                    tt_prev = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                If tt_st <> value Then
                    tt_st = value
                    SendMsg = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectName writes Name. The ObjectFullName branch just above matches but stores
                ' nothing, so that name always yields an empty list.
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
            ' The name is added exactly as the caller passed it, so a caller that sent
            ' "fader_gain" gets "fader_gain" back.
            If SendMsg = True Then
                result.Add(PropertyName)
            End If
            Return result
        End Function


        ''' <summary>
        ''' Looks up the name case-insensitively and returns the first matching member. It also
        ''' covers read-only names that SetPropertyValueByName ignores.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim result As Object = Nothing

            If String.Equals(propertyName, "src_lwch", StringComparison.OrdinalIgnoreCase) Then
                result = src_lwch
            ElseIf String.Equals(propertyName, "src_list", StringComparison.OrdinalIgnoreCase) Then
                result = src_list
            ElseIf String.Equals(propertyName, "Src_Profile_List", StringComparison.OrdinalIgnoreCase) Then
                ' Src_Profile_List can only be read; it has no branch in the setter.
                result = Src_Profile_List
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' Reads the base class's ObjectChildren explicitly.
                result = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                result = OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                result = ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                result = ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                result = Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                result = Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                result = Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                result = Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                result = Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                result = Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                result = Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                result = src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                result = src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                result = talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                result = tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                result = tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                result = tt_st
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

            ' If no name matched, or the matched property currently holds Nothing, the base getter
            ' decides the result, which may itself be Nothing.
            If result Is Nothing Then
                result = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return result
        End Function
    End Class
End Namespace
