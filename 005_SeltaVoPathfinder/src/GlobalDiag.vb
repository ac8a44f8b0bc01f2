Imports System.Diagnostics

''' <summary>
''' Stopwatches to use to show code execution timing.
''' (Stopwatches are thread safe.)
''' </summary>
Public Module GlobalDiag
    ''' <summary>
    ''' Shared process-wide, so any code path can start, stop and read the same timings.
    ''' </summary>
    Public MasterDebugStopwatch As New Stopwatch()
    Public MasterDebugStopwatchB As New Stopwatch()
    Public MasterWatchList As List(Of String) = New List(Of String)()
    Public Sub PrintList()
        For Each Item As String In MasterWatchList

        Next
    End Sub
End Module
