<Serializable()>
Public Class clsStoreVMixer
    Public boolIsVisible As Boolean
    Public VMIXMasterFader As New clsStoreFaderSettings
    Public arrVMIXInputFaders() As clsStoreFaderSettings
    ' Key = input #  (1 - ...) 0 is Master Fader
    Public Sub New()
        'Sets Main Master & Sub Master setting for this engine
        ReDim arrVMIXInputFaders(4)
        PopulateArray()
    End Sub
    ''' <summary>
    ''' FaderCount is an upper bound: 4 gives five entries, 0 to 4, the same as the default.
    ''' </summary>
    Public Sub New(ByVal FaderCount As Integer)
        ReDim arrVMIXInputFaders(FaderCount)
        PopulateArray()
    End Sub
    Private Sub PopulateArray()
        For V As Integer = arrVMIXInputFaders.GetLowerBound(0) To arrVMIXInputFaders.GetUpperBound(0)
            arrVMIXInputFaders(V) = New clsStoreFaderSettings
        Next V
    End Sub
End Class
