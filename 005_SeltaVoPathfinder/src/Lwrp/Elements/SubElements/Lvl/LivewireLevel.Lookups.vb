Namespace Lwrp.Elements.SubElements.Lvl
    Partial Public Class LivewireLevel

        ''' <summary>
        ''' Maps each LVL attribute to the property that holds it, ignoring case, so "clip.level"
        ''' finds Clip_Level.
        ''' </summary>
        Private Shared ReadOnly sm_AttributeToPropertyNameLookup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"CLIP.LEVEL", "Clip_Level"}, {"CLIP.TIME", "Clip_Time"}, {"LOW.LEVEL", "Low_Level"}, {"LOW.TIME", "Low_Time"}}
        ''' <summary>
        ''' Built from the first map by swapping keys and values. ToDictionary throws if two
        ''' attributes ever name the same property.
        ''' </summary>
        Private Shared ReadOnly sm_PropertyNameToAttributeLookup As Dictionary(Of String, String) =
            sm_AttributeToPropertyNameLookup.ToDictionary(Function(kv) kv.Value, Function(kv) kv.Key, StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Both overrides hand back the shared maps, so every LivewireLevel reads the same four
        ''' pairs.
        ''' </summary>
        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Return sm_AttributeToPropertyNameLookup
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Return sm_PropertyNameToAttributeLookup
            End Get
        End Property
    End Class
End Namespace
