' Two data-tree node types, supv and mon, expose their values to generic code through string keys.
' SetPropertyValueByName matches a key without regard to case, passes the incoming text through
' LwcpMessageProperty.CleanString and writes it to one field. It returns a list that names the key
' only when the stored value actually differed. GetPropertyValueByName turns a key into a field or
' one of the shared object members (children, name, id, properties) and hands any unresolved key
' to the base class. Both types use the same dispatch shape and differ only in their field list.
Imports NLog
Imports SeltaVo.Core
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot.Specific.ELEMENT

    <SapObject>
    Public Class supv : Inherits Generic.supv

        ''' <summary>
        ''' Shared by all instances of this class and named after its full type name.
        ''' </summary>
        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(supv).FullName)

        Public Sub New()
            MyBase.New()

        End Sub

        ''' <summary>
        ''' Passes the identifier straight to the base constructor, unlike the ENGINE supv, which
        ''' sets Id after its own initialization.
        ''' </summary>
        Sub New(ByVal identifier As String)
            MyBase.new(identifier)
        End Sub

        ''' <summary>
        ''' The list is empty for an unknown key, for ObjectFullName, or when the cleaned value
        ''' equals the current one; otherwise it holds PropertyName exactly as the caller spelled
        ''' it. Example, assuming CleanString leaves these values as they are: with state holding
        ''' "on", ("STATE", "on") returns an empty list, while ("STATE", "off") stores "off" and
        ''' returns {"STATE"}. Keys not listed here never reach the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            ' Cleaning happens before the comparison, so both the change check and the stored
            ' value use the cleaned text, not the raw input.
            Dim newValue As String = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "state", StringComparison.OrdinalIgnoreCase) Then

                ' Equal values land in the empty Then branch, so they are neither rewritten nor
                ' reported; only a differing value is written and flagged.
                If state = newValue Then
                Else
                    state = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then

                If device_type = newValue Then
                Else
                    device_type = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "version", StringComparison.OrdinalIgnoreCase) Then

                If version = newValue Then
                Else
                    version = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                ' ObjectFullName is matched just above with an empty body, so that key is accepted
                ' but never stored or reported as changed; ObjectName writes the Name property
                ' instead.
                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                ' Writing Id through this generic setter changes the object's identifier in place,
                ' and the returned key is the only signal to the caller that this happened.
                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            ' Exactly one branch runs per call, so the list holds at most one entry.
            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function



        ''' <summary>
        ''' Keys are compared without regard to case: the type's own fields first, then the
        ''' object-level keys that every type in this file resolves the same way.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "state", StringComparison.OrdinalIgnoreCase) Then
                ret = state
            ElseIf String.Equals(propertyName, "device_type", StringComparison.OrdinalIgnoreCase) Then
                ret = device_type
            ElseIf String.Equals(propertyName, "version", StringComparison.OrdinalIgnoreCase) Then
                ret = version

            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase forces the base class's ObjectChildren even if a further subclass
                ' overrides that member.
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ' These prefixed keys reach Children and Properties, which are separate members
                ' from ObjectChildren and ObjectProperties.
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' The fallback triggers on a Nothing result, so it covers unknown keys and also known
            ' keys whose current value is Nothing.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

    <SapObject>
    Public Class mon : Inherits Generic.Element.mon

        Private Shared ReadOnly sm_Logger As Logger = LogManager.GetLogger(GetType(mon).FullName)

        Public Sub New()
            MyBase.New()

        End Sub

        Sub New(ByVal identifier As String)
            MyBase.new(identifier)
        End Sub

        ''' <summary>
        ''' Same change-reporting contract as supv above, applied to the eight fields cr_mute
        ''' through tt_st. The cleaned text is assigned as it is, with no parsing or range check in
        ''' this method.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changed As Boolean = False

            ' The cleaned value feeds both the equality test and the assignment in every branch
            ' below.
            Dim newValue As String = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "cr_mute", StringComparison.OrdinalIgnoreCase) Then

                ' An unchanged value is skipped, so sending the same mute value twice reports a
                ' change only the first time.
                If cr_mute = newValue Then
                Else
                    cr_mute = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "cr_dim", StringComparison.OrdinalIgnoreCase) Then

                If cr_dim = newValue Then
                Else
                    cr_dim = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "st_mute", StringComparison.OrdinalIgnoreCase) Then

                If st_mute = newValue Then
                Else
                    st_mute = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "st_dim", StringComparison.OrdinalIgnoreCase) Then

                If st_dim = newValue Then
                Else
                    st_dim = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ext_prev", StringComparison.OrdinalIgnoreCase) Then

                If ext_prev = newValue Then
                Else
                    ext_prev = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "tt_ext", StringComparison.OrdinalIgnoreCase) Then

                If tt_ext = newValue Then
                Else
                    tt_ext = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then

                If tt_cr = newValue Then
                Else
                    tt_cr = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then

                If tt_st = newValue Then
                Else
                    tt_st = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then

            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then

                ' The ObjectFullName branch just above has no body, so a full-name update is
                ' swallowed and yields an empty list.
                If Name = newValue Then
                Else
                    Name = newValue
                    changed = True
                End If

            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then

                If Id = newValue Then
                Else
                    Id = newValue
                    changed = True
                End If
            End If

            Dim ret As New List(Of String)
            If changed Then ret.Add(PropertyName)

            Return ret
        End Function


        ''' <summary>
        ''' Covers the keys the setter accepts, plus object keys such as ObjectChildren,
        ''' ObjectProperties and the prefixed ones that the setter lacks, and ObjectFullName, which
        ''' the setter ignores.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim ret As Object = Nothing

            If String.Equals(propertyName, "cr_mute", StringComparison.OrdinalIgnoreCase) Then
                ret = cr_mute
            ElseIf String.Equals(propertyName, "cr_dim", StringComparison.OrdinalIgnoreCase) Then
                ret = cr_dim
            ElseIf String.Equals(propertyName, "st_mute", StringComparison.OrdinalIgnoreCase) Then
                ret = st_mute
            ElseIf String.Equals(propertyName, "st_dim", StringComparison.OrdinalIgnoreCase) Then
                ret = st_dim
            ElseIf String.Equals(propertyName, "ext_prev", StringComparison.OrdinalIgnoreCase) Then
                ret = ext_prev
            ElseIf String.Equals(propertyName, "tt_ext", StringComparison.OrdinalIgnoreCase) Then
                ret = tt_ext
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                ret = tt_cr
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                ret = tt_st

            ElseIf String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                ' MyBase bypasses any override of ObjectChildren in a subclass.
                ret = MyBase.ObjectChildren
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Id
            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Children
            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                ret = Me.ObjectProperties
            End If

            ' Unknown keys, and known keys whose value is currently Nothing, are both passed on to
            ' the base lookup.
            If ret Is Nothing Then
                ret = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return ret
        End Function

    End Class

End Namespace
