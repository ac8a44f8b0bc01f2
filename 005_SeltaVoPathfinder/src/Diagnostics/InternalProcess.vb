' InternalProcess replaces the launch and kill steps of Process with requests: instead of starting
' or stopping a binary itself, it raises NeedInternalProcessStartStop. The request carries the
' process and ToStart or ToStop, packed in NeedInternalProcessStartStopEventArgs. Whoever handles
' the event does the actual work; with no subscriber, the request is dropped.
Imports SeltaVo.Pathfinder.Sap2

Namespace Diagnostics

    Public Class NeedInternalProcessStartStopEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The process the request refers to; InternalProcess always passes itself.
        ''' </summary>
        Public Property ProcessToStopStart As InternalProcess
        Public Property ToStopStart As InternalProcessStartStop


        Public Sub New(processToStopStart As Diagnostics.InternalProcess, toStopStart As InternalProcessStartStop)
            Me.ProcessToStopStart = processToStopStart
            Me.ToStopStart = toStopStart
        End Sub

    End Class


    <SapObject(Initable:=True)> _
    Public Class InternalProcess
        Inherits Process

        Public Event NeedInternalProcessStartStop As EventHandler(Of NeedInternalProcessStartStopEventArgs)
        Private Sub OnNeedInternalProcessStartStop(e As NeedInternalProcessStartStopEventArgs)
            RaiseEvent NeedInternalProcessStartStop(Me, e)
        End Sub

        ''' <summary>
        ''' Every constructor forwards its arguments unchanged to the matching Process constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal pathToBinary As String)
            MyBase.New(pathToBinary)
        End Sub

        Public Sub New(ByVal pathToBinary As String, ByVal active As Boolean)
            MyBase.New(pathToBinary, active)
        End Sub
        Public Sub New(ByVal pathToBinary As String, ByVal commandLineArguments As String)
            MyBase.New(pathToBinary, commandLineArguments)
        End Sub
        Public Sub New(ByVal pathToBinary As String, ByVal active As Boolean, ByVal commandLineArguments As String)
            MyBase.New(pathToBinary, active, commandLineArguments)
        End Sub

        ''' <summary>
        ''' No binary is launched here; starting depends entirely on a handler acting on ToStart.
        ''' </summary>
        Protected Overrides Sub LaunchBinary()
            OnNeedInternalProcessStartStop(New NeedInternalProcessStartStopEventArgs(Me, InternalProcessStartStop.ToStart))
        End Sub

        ''' <summary>
        ''' Likewise, stopping is left to a handler acting on ToStop.
        ''' </summary>
        Protected Overrides Sub KillBinary()
            OnNeedInternalProcessStartStop(New NeedInternalProcessStartStopEventArgs(Me, InternalProcessStartStop.ToStop))
        End Sub
    End Class

End Namespace
