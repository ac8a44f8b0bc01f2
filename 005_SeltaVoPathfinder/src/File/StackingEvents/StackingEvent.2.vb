Namespace File.StackingEvents
    Partial Public Class StackingEvent


    End Class
End Namespace
