Namespace Sap2
    ''' <summary>
    ''' Ids of the objects that stand once under a root (Lwrp.Elements.Ver uses Version as its SapId).
    ''' </summary>
    Public NotInheritable Class SapRootCommand
        Public NotInheritable Class Id
            Public Const Version As String = "Version"
        End Class
    End Class
End Namespace
