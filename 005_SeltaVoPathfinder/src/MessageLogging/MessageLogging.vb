' Exposes one process-wide SharedMessageLogging instance as MasterMessageLogging.
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder.MessageLogging

Namespace MessageLogging
Public Module MessageLogging
    Public MasterMessageLogging As New SharedMessageLogging()
End Module
End Namespace
