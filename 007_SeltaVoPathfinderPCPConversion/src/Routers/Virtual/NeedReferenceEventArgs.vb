' Event arguments type that adds no data to EventArgs.
Namespace Routers.Virtual
Public Class NeedReferenceEventArgs
    Inherits EventArgs

End Class
End Namespace
