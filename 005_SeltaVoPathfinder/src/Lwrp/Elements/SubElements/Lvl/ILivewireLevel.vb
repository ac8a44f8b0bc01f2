Namespace Lwrp.Elements.SubElements.Lvl
    ''' <summary>
    ''' The clip and low thresholds of a Livewire level (LVL ... CLIP.LEVEL, CLIP.TIME, LOW.LEVEL, LOW.TIME).
    ''' </summary>
    Public Interface ILivewireLevel
        Property Clip_Level As Single
        Property Clip_Time As Integer
        Property Low_Level As Single
        Property Low_Time As Integer
    End Interface
End Namespace
