''' <summary>
''' Serializable top-level settings that hold connection details and an array of engine settings.
''' Each constructor sizes the array, then PopulateArray creates every slot. VMIXer and fader counts
''' are passed down to clsStoreEngine only when given; otherwise that class's own defaults apply.
''' </summary>
<Serializable()>
Public Class clsStoreMasterSettings
    Public PathfinderPrimary As String
    Public PathfinderSecondary As String
    Public PFUserName As String
    Public PFPassword As String
    Public intPFPort As Integer
    Public intPFSourceRouter As Integer
    Public arrEngines() As clsStoreEngine
    Public Sub New()
        ReDim arrEngines(0)
        PopulateArray()
    End Sub
    Public Sub New(ByVal intEngineCount As Integer)
        ' intEngineCount is an upper bound, so 2 yields three engines, 0 to 2, while the
        ' parameterless constructor yields one.
        ReDim arrEngines(intEngineCount)
        PopulateArray()
    End Sub
    Public Sub New(ByVal intEngineCount As Integer, ByVal intVMIXERCountPer As Integer)
        ReDim arrEngines(intEngineCount)
        PopulateArray(intVMIXERCountPer)
    End Sub
    Public Sub New(ByVal intEngineCount As Integer, ByVal intVMIXERCountPer As Integer, ByVal intFaderCountPerVMIXer As Integer)
        ReDim arrEngines(intEngineCount)
        PopulateArray(intVMIXERCountPer, intFaderCountPerVMIXer)
    End Sub
    Private Sub PopulateArray(Optional ByVal intVMIXERCount As Integer = -1, Optional ByVal intFaderCountPerVMIXer As Integer = -1)
        For E As Integer = arrEngines.GetLowerBound(0) To arrEngines.GetUpperBound(0)
            If intVMIXERCount > -1 Then
                If intFaderCountPerVMIXer > -1 Then
                    arrEngines(E) = New clsStoreEngine(intVMIXERCount, intFaderCountPerVMIXer)
                Else
                    arrEngines(E) = New clsStoreEngine(intVMIXERCount)
                End If
            Else
                arrEngines(E) = New clsStoreEngine
            End If
        Next E
    End Sub
End Class
