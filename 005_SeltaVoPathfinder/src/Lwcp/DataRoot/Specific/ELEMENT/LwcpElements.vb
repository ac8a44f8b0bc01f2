' Lets the channel elements LwCH and FaCH have each of their settings written and read through its
' message field name. SetPropertyValueByName cleans the incoming text and finds the matching
' member by a case-insensitive name comparison. It assigns the member only when the value differs,
' then returns a one-item list naming the changed field, or an empty list. GetPropertyValueByName
' maps the same names, plus collection and identity members, onto current values and hands any
' unmapped name, or any member that is Nothing, to the generic base. FaCH repeats the LwCH field
' set, adds src_lwch and src_list, and adds a Src_Profile_List that can only be read.
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Lwcp.DataRoot
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.Element
Imports SeltaVo.Pathfinder.Lwcp.DataRoot.Specific.Element
Imports SeltaVo.Pathfinder.Sap2
Imports NLog

Namespace Lwcp.DataRoot.Specific.ELEMENT

    ''' <summary>
    ''' Concrete LwCH marked with SapObjectAttribute; apart from the logger it adds no fields and
    ''' only overrides the two name-based accessors.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class LwCH
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ELEMENT.LwCH
        ''' <summary>
        ''' One logger for the class, named after the full type name and shared by all instances.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(LwCH).FullName)
        ''' <summary>
        ''' Creates an instance without an identifier; no setting is given a value here.
        ''' </summary>
        Public Sub New()
            'LwCH specific properties and methods go here

        End Sub

        ''' <summary>
        ''' Passes the identifier unchanged to the generic LwCH.
        ''' </summary>
        Public Sub New(identifier As String)
            MyBase.New(identifier)
            'LwCH specific properties and methods go here

        End Sub

        ''' <summary>
        ''' Sets the specified property value by the given lwcpmsg field name to the value specified
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)

            ' Set only by a branch that performs an assignment. It stays False for unknown names,
            ' for ObjectFullName and for unchanged values.
            Dim rtnBoolVal As Boolean = False
            ' All comparisons and assignments below use this cleaned text, so two inputs that
            ' clean to the same string count as no change.
            Dim strVal As String = LwcpMessageProperty.CleanString(value)

            ' Every branch follows one pattern: match the field name ignoring case, compare the
            ' current member with the cleaned text, and assign and raise the flag only on a
            ' difference. For example, writing "0" to OFF_But when it already holds "0" leaves the
            ' flag False, and the caller gets an empty list.
            If String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                If OFF_But <> strVal Then
                    OFF_But = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                If ON_But <> strVal Then
                    ON_But = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                If ON_State <> strVal Then
                    ON_State = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                If Mute_State <> strVal Then
                    Mute_State = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                ' Asg_PGM1 through Asg_PGM4 and Asg_PREV are separate branches, so one call can
                ' change at most one of them.
                If Asg_PGM1 <> strVal Then
                    Asg_PGM1 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM2 <> strVal Then
                    Asg_PGM2 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM3 <> strVal Then
                    Asg_PGM3 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM4 <> strVal Then
                    Asg_PGM4 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PREV <> strVal Then
                    Asg_PREV = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                ' Fader_Gain goes through the same text comparison as the other fields; this
                ' method applies no range check to the incoming value.
                If Fader_Gain <> strVal Then
                    Fader_Gain = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                ' src_id and src_name are written by separate calls, and this method does not keep
                ' them in step with each other.
                If src_id <> strVal Then
                    src_id = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                If src_name <> strVal Then
                    src_name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                If talkback <> strVal Then
                    talkback = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                ' tt_cr, tt_prev and tt_st each receive the cleaned text as given, with no parsing
                ' here.
                If tt_cr <> strVal Then
                    tt_cr = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                If tt_prev <> strVal Then
                    tt_prev = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                If tt_st <> strVal Then
                    tt_st = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' The identity fields use the same change test: ObjectName updates Name, and
                ' ObjectId updates Id.
                If Name <> strVal Then
                    Name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> strVal Then
                    Id = strVal
                    rtnBoolVal = True
                End If
            End If

            ' The result is either empty or holds the single field name in the caller's spelling.
            ' For example, ("tt_st", new value) returns {"tt_st"}, while an unknown name returns
            ' an empty list and is never passed to the base setter.
            Dim rtnList As New List(Of String)
            If rtnBoolVal Then
                rtnList.Add(PropertyName)
            End If
            Return rtnList
        End Function

        ''' <summary>
        ''' Gets the specified property value by the given lwcpmsg field name
        ''' </summary>
        ''' <param name="propertyName">Name of the property value to get</param>
        ''' <returns>String containing the value of the property value of the object</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            ' Nothing means the name was not answered here, which triggers the base lookup at the
            ' end.
            Dim rtnVal As Object = Nothing

            ' Matching ignores case, and the first matching branch wins. The branches cover the
            ' setter's field names plus the collection members, which the setter never writes.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_st
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName can be read through FullName, even though the setter ignores
                ' writes to it.
                rtnVal = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectProperties
            End If
            ' The fallback also runs for a mapped field whose value is Nothing, such as a src_name
            ' never assigned, so in that case the base decides the returned value.
            If rtnVal Is Nothing Then
                rtnVal = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return rtnVal
        End Function

    End Class
    
    ''' <summary>
    ''' Concrete FaCH that carries the full LwCH field set in its accessors and adds src_lwch,
    ''' src_list and a readable Src_Profile_List.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class FaCH
        Inherits SeltaVo.Pathfinder.Lwcp.DataRoot.Generic.ELEMENT.FaCH
        ''' <summary>
        ''' One logger for the class, named after the full type name and shared by all instances.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = LogManager.GetLogger(GetType(FaCH).FullName)

        ''' <summary>
        ''' Creates an instance without an identifier; no field is given a value here.
        ''' </summary>
        Public Sub New()
            'FaCH specific properties and methods go here

        End Sub

        ''' <summary>
        ''' Passes the identifier unchanged to the generic FaCH.
        ''' </summary>
        Public Sub New(identifier As String)
            MyBase.New(identifier)
            'FaCH specific properties and methods go here

        End Sub

        ''' <summary>
        ''' Sets the specified property value by the given lwcpmsg field name to the value specified
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function SetPropertyValueByName(ByVal PropertyName As String, ByVal value As String) As System.Collections.Generic.List(Of String)

            ' Raised only when a branch below actually assigns a member.
            Dim rtnBoolVal As Boolean = False
            ' The cleaned text is what gets compared and stored in every branch, so the change
            ' test works on the cleaned form.
            Dim strVal As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "src_lwch", StringComparison.OrdinalIgnoreCase) Then
                ' src_lwch and src_list are checked before the shared channel fields, and like
                ' every field they are stored and reported only when the cleaned value changes.
                If src_lwch <> strVal Then
                    src_lwch = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "src_list", StringComparison.OrdinalIgnoreCase) Then
                ' src_list is stored as one cleaned string; this method does not split it into
                ' entries.
                If src_list <> strVal Then
                    src_list = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                ' From OFF_But on, the branches match the LwCH setter field for field, so a change
                ' to one class's set of names has to be repeated in the other.
                If OFF_But <> strVal Then
                    OFF_But = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                If ON_But <> strVal Then
                    ON_But = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                If ON_State <> strVal Then
                    ON_State = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                If Mute_State <> strVal Then
                    Mute_State = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM1 <> strVal Then
                    Asg_PGM1 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM2 <> strVal Then
                    Asg_PGM2 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM3 <> strVal Then
                    Asg_PGM3 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM4 <> strVal Then
                    Asg_PGM4 = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PREV <> strVal Then
                    Asg_PREV = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                ' Fader_Gain is handled like the flag fields, with a text comparison and no range
                ' check.
                If Fader_Gain <> strVal Then
                    Fader_Gain = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                If src_id <> strVal Then
                    src_id = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                If src_name <> strVal Then
                    src_name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                If talkback <> strVal Then
                    talkback = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                If tt_cr <> strVal Then
                    tt_cr = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                If tt_prev <> strVal Then
                    tt_prev = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                If tt_st <> strVal Then
                    tt_st = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' ObjectFullName, just above, is accepted without effect, so a message carrying it
                ' neither alters FullName nor appears in the result.
                If Name <> strVal Then
                    Name = strVal
                    rtnBoolVal = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                If Id <> strVal Then
                    Id = strVal
                    rtnBoolVal = True
                End If
            End If

            ' For example, ("src_list", changed text) returns {"src_list"}. An unchanged value,
            ' ObjectFullName or an unknown name returns an empty list.
            Dim rtnList As New List(Of String)
            If rtnBoolVal Then
                rtnList.Add(PropertyName)
            End If
            Return rtnList
        End Function

        ''' <summary>
        ''' Gets the specified property value by the given lwcpmsg field name
        ''' </summary>
        ''' <param name="propertyName">Name of the property value to get</param>
        ''' <returns>String containing the value of the property value of the object</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim rtnVal As Object = Nothing

            ' Src_Profile_List can be read here but has no setter branch, so writing it returns an
            ' empty list and changes nothing.
            If String.Equals(propertyName, "src_lwch", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_lwch
            ElseIf String.Equals(propertyName, "src_list", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_list
            ElseIf String.Equals(propertyName, "Src_Profile_List", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Src_Profile_List
            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.tt_st
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ' FullName can be read even though the setter never writes it.
                rtnVal = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                rtnVal = Me.ObjectProperties
            End If
            ' Unmapped names and mapped members that are Nothing are both answered by the generic
            ' FaCH.
            If rtnVal Is Nothing Then
                rtnVal = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return rtnVal
        End Function

    End Class

End Namespace
