' Declares an empty report class that holds no data and defines no behavior.
Namespace CopaceticyChecking
Public Class CopaceticyFixReport


End Class
End Namespace
