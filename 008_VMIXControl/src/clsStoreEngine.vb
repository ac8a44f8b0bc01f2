<Serializable()>
Public Class clsStoreEngine
    Public strLWCPIP As String
    Public strLWRPIP As String
    Public MainMaster As New clsStoreFaderSettings
    Public arrVMIXers() As clsStoreVMixer ' Key = Channel number; System.Settings.PrimaryOutputs.Length - 1
    ''' <summary>
    ''' Unlike the master settings, the count here is a real count: 8 gives indices 0 to 7 and the
    ''' default gives 16.
    ''' </summary>
    Public Sub New()
        'Sets Main Master & Sub Master setting for this engine
        ReDim arrVMIXers(15)
        PopulateArray()
    End Sub
    Public Sub New(ByVal intVMIXERCount As Integer)
        'Sets Main Master & Sub Master setting for this engine
        ReDim arrVMIXers(intVMIXERCount - 1)
        PopulateArray()
    End Sub
    Public Sub New(ByVal intVMIXERCount As Integer, ByVal intVMIXFadersPer As Integer)
        'Sets Main Master & Sub Master setting for this engine
        ReDim arrVMIXers(intVMIXERCount - 1)
        PopulateArray(intVMIXFadersPer)
    End Sub
    ''' <summary>
    ''' -1 leaves each VMIXer at its own default fader layout.
    ''' </summary>
    Private Sub PopulateArray(Optional ByVal intFaderCount As Integer = -1)
        For V As Integer = arrVMIXers.GetLowerBound(0) To arrVMIXers.GetUpperBound(0)
            If intFaderCount > -1 Then
                arrVMIXers(V) = New clsStoreVMixer(intFaderCount)
            Else
                arrVMIXers(V) = New clsStoreVMixer
            End If
        Next V
    End Sub
End Class
