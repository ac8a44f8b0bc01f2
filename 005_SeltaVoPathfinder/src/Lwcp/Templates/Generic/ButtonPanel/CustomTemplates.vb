' Fixes the button count of ModUserBase for each panel type: every constructor passes a count and
' the addDisplay flag, and ModUserBase then adds BUT children numbered from 1 plus an optional
' DISP child.
Namespace Lwcp.Templates.Generic.ButtonPanel
Public Class ButtonModUser10
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        MyBase.New(moduleId, 10, addDisplay)
    End Sub
End Class

Public Class ButtonModUser17
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        MyBase.New(moduleId, 17, addDisplay)
    End Sub
End Class

Public Class ButtonModUser5
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        MyBase.New(moduleId, 5, addDisplay)
    End Sub
End Class

Public Class ButtonModUser8Oled
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        MyBase.New(moduleId, 8, addDisplay)
    End Sub
End Class

Public Class ButtonModUser9
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        ' The base builds buttons 1 to 8, then button 17 is added as a ninth child, so the ids run
        ' 1–8 and 17.
        MyBase.New(moduleId, 8, addDisplay)
        m_UserMod.ObjectChildren.TryAdd(New DataRoot.Generic.ButtonPanel.BUT("17"), Nothing)
    End Sub
End Class

Public Class ButtonRcpAcc3
    Inherits ModUserBase

    Public Sub New(ByVal moduleId As String, ByVal addDisplay As Boolean)
        ' Three buttons, with ids 1 to 3.
        MyBase.New(moduleId, 3, addDisplay)
    End Sub
End Class
End Namespace
