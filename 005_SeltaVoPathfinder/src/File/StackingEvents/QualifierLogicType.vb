Namespace File.StackingEvents
    ''' <summary>
    ''' Whether all of an event's qualifiers must be met, or any one of them.
    ''' </summary>
    Public Enum QualifierLogicType
        All
        Any
    End Enum
End Namespace
