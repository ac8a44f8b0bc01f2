' Declares an empty class marked with the SAP2 object attribute's parameterless constructor.
Namespace Pipes.Sap2

    <SeltaVo.Pathfinder.Sap2.SapObjectAttribute()>
    Public Class SapPipeListener

    End Class


End Namespace
