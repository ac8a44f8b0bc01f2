Namespace Sap2
    ''' <summary>
    ''' A list of SAP objects that is itself a SAP object.
    ''' </summary>
    Public Interface ISapObjectList
        Inherits ISapObject
        Inherits SeltaVo.Collections.Concurrent.IAppendSelf
        Inherits IEnumerable
    End Interface
End Namespace
