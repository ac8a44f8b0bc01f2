Imports System.Collections.Generic
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.FUSION

    ''' <summary>
    ''' Console-specific fader channel with eighteen writable device properties plus name and id.
    ''' Src_Profile_List is readable but has no setter branch.
    ''' </summary>
    <SapObjectAttribute()> _
    Public Class FaCH
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Element.FaCH
        ''' <summary>
        ''' One logger is shared by every instance. It is created once, when the class is first
        ''' used, and named after the type's full name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(FaCH).FullName)

        ''' <summary>
        ''' This parameterless constructor sets no state of its own, so every property starts with
        ''' whatever the generic base class gives it.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The identifier goes to the base constructor unchanged. Unlike values given to
        ''' SetPropertyValueByName, it is not run through LwcpMessageProperty.CleanString here.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub

        ''' <summary>
        ''' Applies one property update. When Fader_Gain already holds the cleaned form of the
        ''' incoming value, a call with "fader_gain" returns an empty list. With a different value,
        ''' it stores the cleaned text and returns a list holding just "fader_gain". Names not
        ''' listed here, including Src_Profile_List, change nothing and are not passed to the base
        ''' setter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)
            ' A new list is built on each call, so the caller may keep or change it freely. It
            ' ends up either empty or holding exactly one name.
            Dim changedProperties As New List(Of String)

            ' This stays False in three cases: the name matches no branch, the name is
            ' ObjectFullName, or the field already equals the cleaned value. That last case is how
            ' a repeated update reports no change.
            Dim propertyValueChanged As Boolean = False
            ' Every branch stores this cleaned text rather than the raw value, so later reads
            ' return cleaned text.
            Dim CleanedValueString As String = LwcpMessageProperty.CleanString(value)
            ' Comparisons are ordinal and case-insensitive. Branch order does not matter, because
            ' no two names are equal under that rule.
            If (String.Equals(PropertyName, "src_lwch", System.StringComparison.OrdinalIgnoreCase)) Then
                ' VB string comparison with <> treats Nothing and an empty string as equal. So an
                ' unset field given a cleaned value of empty text is left as Nothing, and no
                ' change is reported. Every branch below follows this same compare, store and flag
                ' pattern.
                If (src_lwch <> CleanedValueString) Then
                    src_lwch = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "src_list", System.StringComparison.OrdinalIgnoreCase)) Then
                If (src_list <> CleanedValueString) Then
                    src_list = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "OFF_But", System.StringComparison.OrdinalIgnoreCase)) Then
                If (OFF_But <> CleanedValueString) Then
                    OFF_But = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "ON_But", System.StringComparison.OrdinalIgnoreCase)) Then
                ' OFF_But and ON_But are separate fields, so writing one never sets or clears the
                ' other in this method.
                If (ON_But <> CleanedValueString) Then
                    ON_But = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "ON_State", System.StringComparison.OrdinalIgnoreCase)) Then
                If (ON_State <> CleanedValueString) Then
                    ON_State = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Mute_State", System.StringComparison.OrdinalIgnoreCase)) Then
                If (Mute_State <> CleanedValueString) Then
                    Mute_State = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM1", System.StringComparison.OrdinalIgnoreCase)) Then
                ' Suppose Asg_PGM1 holds "1" and a call arrives with "ASG_pgm1" and a value that
                ' cleans to "0". The call matches here through the case-insensitive test, stores
                ' "0" and returns a list holding "ASG_pgm1".
                If (Asg_PGM1 <> CleanedValueString) Then
                    Asg_PGM1 = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM2", System.StringComparison.OrdinalIgnoreCase)) Then
                If (Asg_PGM2 <> CleanedValueString) Then
                    Asg_PGM2 = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM3", System.StringComparison.OrdinalIgnoreCase)) Then
                If (Asg_PGM3 <> CleanedValueString) Then
                    Asg_PGM3 = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PGM4", System.StringComparison.OrdinalIgnoreCase)) Then
                If (Asg_PGM4 <> CleanedValueString) Then
                    Asg_PGM4 = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Asg_PREV", System.StringComparison.OrdinalIgnoreCase)) Then
                If (Asg_PREV <> CleanedValueString) Then
                    Asg_PREV = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "Fader_Gain", System.StringComparison.OrdinalIgnoreCase)) Then
                ' The gain is stored as given. Nothing here parses it as a number or checks a
                ' range, so any cleaned string is accepted.
                If (Fader_Gain <> CleanedValueString) Then
                    Fader_Gain = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "src_id", System.StringComparison.OrdinalIgnoreCase)) Then
                ' src_id and src_name are separate from ObjectId and ObjectName. Setting one pair
                ' never changes the other pair in this method.
                If (src_id <> CleanedValueString) Then
                    src_id = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "src_name", System.StringComparison.OrdinalIgnoreCase)) Then
                If (src_name <> CleanedValueString) Then
                    src_name = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "talkback", System.StringComparison.OrdinalIgnoreCase)) Then
                If (talkback <> CleanedValueString) Then
                    talkback = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_cr", System.StringComparison.OrdinalIgnoreCase)) Then
                If (tt_cr <> CleanedValueString) Then
                    tt_cr = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_prev", System.StringComparison.OrdinalIgnoreCase)) Then
                If (tt_prev <> CleanedValueString) Then
                    tt_prev = CleanedValueString
                    propertyValueChanged = True
                End If
            ElseIf (String.Equals(PropertyName, "tt_st", System.StringComparison.OrdinalIgnoreCase)) Then
                If (tt_st <> CleanedValueString) Then
                    tt_st = CleanedValueString
                    propertyValueChanged = True
                End If
            Else
                ' Name and Id are checked only after all channel properties. ObjectFullName is
                ' matched but has no effect.
                If (String.Equals(PropertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                ElseIf (String.Equals(PropertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                    ' ObjectName is the only key that writes Name, and ObjectId is the only one
                    ' that writes Id. Both go through the same change test as the channel
                    ' properties.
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

            ' The list carries the caller's spelling of the name rather than the canonical one, so
            ' callers that compare it should also ignore case.
            If (propertyValueChanged = True) Then
                ' Only one branch can run, so at most one name is added. A caller updating several
                ' properties must call once per property and merge the returned lists.
                changedProperties.Add(PropertyName)
            End If

            ' The list is returned even when empty, never Nothing.
            Return changedProperties
        End Function

        ''' <summary>
        ''' Reads a property by name, including the read-only object and interface members. Anything
        ''' this class leaves as Nothing is asked of the generic fader class.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(ByVal propertyName As String) As Object
            ' Nothing here is the signal for the base-class fallback below. Any name that matches
            ' no branch leaves it in place.
            Dim returnObj As Object = Nothing

            ' The read chain covers more names than the write chain. Src_Profile_List,
            ' ObjectChildren, ObjectFullName and the interface and property collections can be
            ' read here, but SetPropertyValueByName stores none of them.
            If (String.Equals(propertyName, "src_lwch", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.src_lwch
            ElseIf (String.Equals(propertyName, "src_list", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.src_list
            ElseIf (String.Equals(propertyName, "Src_Profile_List", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Src_Profile_List
            ElseIf (String.Equals(propertyName, "ObjectChildren", System.StringComparison.OrdinalIgnoreCase)) Then
                ' MyBase reads the base class's implementation of ObjectChildren directly rather
                ' than going through any override.
                returnObj = MyBase.ObjectChildren
            ElseIf (String.Equals(propertyName, "OFF_But", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.OFF_But
            ElseIf (String.Equals(propertyName, "ON_But", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ON_But
            ElseIf (String.Equals(propertyName, "ON_State", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ON_State
            ElseIf (String.Equals(propertyName, "Mute_State", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Mute_State
            ElseIf (String.Equals(propertyName, "Asg_PGM1", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Asg_PGM1
            ElseIf (String.Equals(propertyName, "Asg_PGM2", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Asg_PGM2
            ElseIf (String.Equals(propertyName, "Asg_PGM3", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Asg_PGM3
            ElseIf (String.Equals(propertyName, "Asg_PGM4", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Asg_PGM4
            ElseIf (String.Equals(propertyName, "Asg_PREV", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Asg_PREV
            ElseIf (String.Equals(propertyName, "Fader_Gain", System.StringComparison.OrdinalIgnoreCase)) Then
                ' The gain is returned as stored; no conversion is done here.
                returnObj = Me.Fader_Gain
            ElseIf (String.Equals(propertyName, "src_id", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.src_id
            ElseIf (String.Equals(propertyName, "src_name", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.src_name
            ElseIf (String.Equals(propertyName, "talkback", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.talkback
            ElseIf (String.Equals(propertyName, "tt_cr", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.tt_cr
            ElseIf (String.Equals(propertyName, "tt_prev", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.tt_prev
            ElseIf (String.Equals(propertyName, "tt_st", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.tt_st
            ElseIf (String.Equals(propertyName, "ObjectFullName", System.StringComparison.OrdinalIgnoreCase)) Then
                ' ObjectFullName is answered from FullName here, although setting that key changes
                ' nothing. Its value therefore comes only from however FullName is maintained.
                returnObj = Me.FullName
            ElseIf (String.Equals(propertyName, "ObjectName", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Name
            ElseIf (String.Equals(propertyName, "ObjectId", System.StringComparison.OrdinalIgnoreCase)) Then
                ' ObjectId reads Id, the same member the ObjectId setter branch writes.
                returnObj = Me.Id
            ElseIf (String.Equals(propertyName, "ILwcpMessageObject_Children", System.StringComparison.OrdinalIgnoreCase)) Then
                ' The interface-qualified keys map to Children and Properties on this object. A
                ' caller that knows only those key names can still reach the same collections.
                returnObj = Me.Children
            ElseIf (String.Equals(propertyName, "ILwcpObject_Properties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.Properties
            ElseIf (String.Equals(propertyName, "ObjectProperties", System.StringComparison.OrdinalIgnoreCase)) Then
                returnObj = Me.ObjectProperties
            End If

            ' The fallback also applies to a matched channel property whose value is still
            ' Nothing, so an unset field may be answered by the base class.
            If (returnObj Is Nothing) Then
                ' A name this class does not know at all is resolved entirely by the generic fader
                ' class. Whatever that class returns, including Nothing, is passed back unchanged.
                returnObj = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnObj
        End Function

    End Class
End Namespace
