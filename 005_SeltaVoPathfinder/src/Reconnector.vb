''' <summary>
''' Holds reconnect timing settings: frequency bounds plus an escalation strategy and amount.
''' </summary>
Public Class Reconnector
    Public Property Max_Frequency As TimeSpan
    Public Property Min_Frequency As TimeSpan
    Public Property Escalation_Strategy As EscalationStrategy
    Public Property Escalation_Amount As TimeSpan
End Class
