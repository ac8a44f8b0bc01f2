' Gives name-based read and write access to the string members of the inherited generic LwCH
' element and to its object-level identity and collections. SetPropertyValueByName matches the
' name without regard to case and cleans the incoming text once with
' LwcpMessageProperty.CleanString. It stores the text only when it differs from the current value
' and reports the outcome as a new list. GetPropertyValueByName resolves the same names plus the
' collection names, and asks the base type whenever its own lookup yields Nothing. Each call
' stands alone, so the two methods need no particular call order and share only the inherited
' members.
Imports NLog

Imports SeltaVo.Pathfinder.Lwcp.DataRoot

Namespace Lwcp.DataRoot.Specific.FUSION
    <SeltaVo.Pathfinder.Sap2.SapObject>
    Public Class LwCH
        Inherits Generic.Element.LwCH
        ''' <summary>
        ''' One logger is shared by every LwCH instance and is named after the type's full name, so
        ''' its output can be filtered per type.
        ''' </summary>
        Private Shared sm_Logger As Logger = LogManager.GetLogger(GetType(LwCH).FullName)

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Hands the identifier to the base constructor unchanged; this type adds no construction
        ''' logic of its own.
        ''' </summary>
        Public Sub New(ByVal identifier As String)
            MyBase.New(identifier)
        End Sub
#End Region

        ''' <summary>
        ''' Matches PropertyName with a case-insensitive ordinal compare, so "fader_gain" and
        ''' "FADER_GAIN" both reach Fader_Gain. It then assigns the cleaned value only if it differs
        ''' from the current one. A write returns a fresh list holding PropertyName as the caller
        ''' spelled it; anything else returns an empty list. That includes names no branch
        ''' recognises, which are not passed on to the base setter.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim changedProperties As List(Of String)
            Dim hasChanged As Boolean = False
            ' Cleaning happens once, before matching, so every branch compares against and stores
            ' the same cleaned text, never the raw value.
            Dim cleanedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                ' VB string inequality treats Nothing and an empty string as equal. A member still
                ' holding Nothing that receives an empty cleaned value is therefore left as
                ' Nothing, and no change is reported. Likewise, re-sending the value already
                ' stored yields an empty list.
                If OFF_But <> cleanedValue Then
                    OFF_But = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                If ON_But <> cleanedValue Then
                    ON_But = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                If ON_State <> cleanedValue Then
                    ON_State = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                If Mute_State <> cleanedValue Then
                    Mute_State = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM1 <> cleanedValue Then
                    Asg_PGM1 = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM2 <> cleanedValue Then
                    Asg_PGM2 = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM3 <> cleanedValue Then
                    Asg_PGM3 = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PGM4 <> cleanedValue Then
                    Asg_PGM4 = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                If Asg_PREV <> cleanedValue Then
                    Asg_PREV = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                If Fader_Gain <> cleanedValue Then
                    Fader_Gain = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                If src_id <> cleanedValue Then
                    src_id = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                If src_name <> cleanedValue Then
                    src_name = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                If talkback <> cleanedValue Then
                    talkback = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                If tt_cr <> cleanedValue Then
                    tt_cr = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                If tt_prev <> cleanedValue Then
                    tt_prev = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                If tt_st <> cleanedValue Then
                    tt_st = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
            ElseIf String.Equals(PropertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                ' Only ObjectName writes Name. The ObjectFullName test just above matches first
                ' for that name and assigns nothing, so setting the full name through this method
                ' always reports no change.
                If Name <> cleanedValue Then
                    Name = cleanedValue
                    hasChanged = True
                End If
            ElseIf String.Equals(PropertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                ' Id follows the same compare-then-assign rule as the element's own members.
                If Id <> cleanedValue Then
                    Id = cleanedValue
                    hasChanged = True
                End If
            End If

            ' A new list is created on every call, so a list returned earlier is never altered by
            ' a later call.
            changedProperties = New List(Of String)
            If hasChanged Then
                ' The caller's spelling is what gets recorded: setting "src_ID" yields a list
                ' containing "src_ID", not "src_id".
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties
        End Function

        ''' <summary>
        ''' Resolves propertyName case-insensitively against the element's members and the
        ''' object-level names for children, properties, full name, name and id. Any name not
        ''' matched here, or matched but currently holding Nothing, is looked up again through the
        ''' base implementation.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing

            ' Each name appears in exactly one branch, so the order of this ElseIf chain changes
            ' how many comparisons run, not which member is returned.
            If String.Equals(propertyName, "ObjectChildren", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectChildren
            ElseIf String.Equals(propertyName, "OFF_But", StringComparison.OrdinalIgnoreCase) Then
                returnValue = OFF_But
            ElseIf String.Equals(propertyName, "ON_But", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ON_But
            ElseIf String.Equals(propertyName, "ON_State", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ON_State
            ElseIf String.Equals(propertyName, "Mute_State", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Mute_State
            ElseIf String.Equals(propertyName, "Asg_PGM1", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Asg_PGM1
            ElseIf String.Equals(propertyName, "Asg_PGM2", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Asg_PGM2
            ElseIf String.Equals(propertyName, "Asg_PGM3", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Asg_PGM3
            ElseIf String.Equals(propertyName, "Asg_PGM4", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Asg_PGM4
            ElseIf String.Equals(propertyName, "Asg_PREV", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Asg_PREV
            ElseIf String.Equals(propertyName, "Fader_Gain", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Fader_Gain
            ElseIf String.Equals(propertyName, "src_id", StringComparison.OrdinalIgnoreCase) Then
                returnValue = src_id
            ElseIf String.Equals(propertyName, "src_name", StringComparison.OrdinalIgnoreCase) Then
                returnValue = src_name
            ElseIf String.Equals(propertyName, "talkback", StringComparison.OrdinalIgnoreCase) Then
                returnValue = talkback
            ElseIf String.Equals(propertyName, "tt_cr", StringComparison.OrdinalIgnoreCase) Then
                returnValue = tt_cr
            ElseIf String.Equals(propertyName, "tt_prev", StringComparison.OrdinalIgnoreCase) Then
                returnValue = tt_prev
            ElseIf String.Equals(propertyName, "tt_st", StringComparison.OrdinalIgnoreCase) Then
                returnValue = tt_st
            ElseIf String.Equals(propertyName, "ObjectFullName", StringComparison.OrdinalIgnoreCase) Then
                ' FullName can be read here even though the setter never writes it.
                returnValue = FullName
            ElseIf String.Equals(propertyName, "ObjectName", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Name
            ElseIf String.Equals(propertyName, "ObjectId", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Id

            ElseIf String.Equals(propertyName, "ILwcpMessageObject_Children", StringComparison.OrdinalIgnoreCase) Then
                ' The collection-style names map to different members. ILwcpMessageObject_Children
                ' returns Children, ILwcpObject_Properties returns Properties, and
                ' ObjectProperties and ObjectChildren return the members of the same name, so
                ' callers must use the exact name of the collection they need.
                returnValue = Children

            ElseIf String.Equals(propertyName, "ILwcpObject_Properties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = Properties
            ElseIf String.Equals(propertyName, "ObjectProperties", StringComparison.OrdinalIgnoreCase) Then
                returnValue = ObjectProperties
            End If

            ' The fallback tests the value, not whether a branch matched. If Fader_Gain currently
            ' holds Nothing, a request for "Fader_Gain" is also passed to
            ' MyBase.GetPropertyValueByName, and whatever the base returns, Nothing included,
            ' becomes the result.
            If returnValue Is Nothing Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return returnValue
        End Function
    End Class
End Namespace
