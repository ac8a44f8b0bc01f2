Namespace File.StackingEvents
    ''' <summary>
    ''' The unit of a delay caption; Millisecond is the fallback when the caption names none.
    ''' </summary>
    Public Enum TimeType
        Millisecond = 0
        Second
        Minute
        Hour
    End Enum
End Namespace
