' A set-like collection of T that reuses all base behaviour; the second constructor seeds it with
' one item through Add.
Namespace Collections.Concurrent.Indexed.Generic
    Public Class Bucket(Of T)
        Inherits Global.SeltaVo.Collections.Concurrent.Generic.SAConcurrentCollection(Of T)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal firstObject As T)
            Add(firstObject)
        End Sub
    End Class
End Namespace
