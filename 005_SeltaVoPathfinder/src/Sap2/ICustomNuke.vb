' Objects that carry out their own nuke and report a Boolean result.
Namespace Sap2
    Public Interface ICustomNuke
        Function CustomNuke() As Boolean
    End Interface
End Namespace
