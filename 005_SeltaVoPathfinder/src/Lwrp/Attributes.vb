' Declares two marker attributes with no members; each may be placed once on a property, class or
' field and is not inherited by derived types.
Namespace Lwrp
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=False)> _
    Public Class ForceQuotesAttribute
        Inherits Attribute

    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=False)> _
    Public Class ForceDisplayInToString
        Inherits Attribute

    End Class
End Namespace
