' Represents a speaker input channel's level state and renders it as a status line. Clip_State and
' Low_State are re-exposed from LivewireLevelInput with read-only text SAP metadata, and the
' shared ToString builds its text from the port id and those two states.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements.SubElements.Lvl
<SapObject()>
Public Class LivewireLevelSpeakerInputChannel
    Inherits LivewireLevelInput

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal id As String)
        MyBase.New(id)
    End Sub

    Public Overrides Function ToString() As String
        Return ToString(Me)
    End Function

    ''' <summary>
    ''' Marks the clip state as read-only text for SAP; the getter only returns the base value.
    ''' </summary>
    <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")>
    Public Overrides ReadOnly Property Clip_State As String
        Get
            Return MyBase.Clip_State
        End Get
    End Property

    <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "")>
    Public Overrides ReadOnly Property Low_State As String
        Get
            Return MyBase.Low_State
        End Get
    End Property

    ''' <summary>
    ''' Only an exact Low or Clip value is echoed; any other value, including Nothing, becomes NoLow
    ''' or NoClip. Example: Low_State Low with no clip state gives the Lvl and Ich names, the port
    ''' id, Low, NoClip.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal source As LivewireLevelSpeakerInputChannel) As String
        Dim result As String = String.Empty

        result = String.Format("{0} {1} {2}", LwrpRoot.ElementNames.Lvl, LwrpRoot.ElementNames.Ich, source.PortId)

        If source.Low_State = LivewireLevel.Low_States.Low Then
            result &= " " & LivewireLevel.Low_States.Low
        Else
            result &= " " & LivewireLevel.Low_States.NoLow
        End If

        If source.Clip_State = LivewireLevel.Clip_States.Clip Then
            result &= " " & LivewireLevel.Clip_States.Clip
        Else
            result &= " " & LivewireLevel.Clip_States.NoClip
        End If

        Return result
    End Function

    Public NotInheritable Class AttributeNames

        Public Shared Property Last_State As String = ""

    End Class

End Class
End Namespace
