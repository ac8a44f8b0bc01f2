' Returns the names of the properties used for Sap V2 initialization.
Imports System.Collections.Generic

Namespace Sap2

    Public Interface ISpawnSapV2InitProperties

        Function GetSapV2InitPropertyList() As List(Of String)
    End Interface
End Namespace
