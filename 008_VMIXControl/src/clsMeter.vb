''' <summary>
''' Holds left and right peak and RMS levels for one numbered IO.
''' </summary>
Class clsMeter
    Public intLeftPeek As Integer
    Public intRightPeek As Integer
    Public intLeftRMS As Integer
    Public intRightRMS As Integer
    Public boolDST As Boolean
    Public intIONumber As Integer
End Class
