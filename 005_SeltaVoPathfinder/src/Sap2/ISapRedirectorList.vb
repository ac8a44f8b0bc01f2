Namespace Sap2
    ''' <summary>
    ''' A root member whose items are redirectors.
    ''' </summary>
    Public Interface ISapRedirectorList
        Inherits IManager
        Inherits IEnumerable
    End Interface
End Namespace
