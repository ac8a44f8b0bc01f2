''' <summary>
''' How a Reconnector's interval grows from Min_Frequency towards Max_Frequency: by adding
''' Escalation_Amount each time, or by doubling.
''' </summary>
Public Enum EscalationStrategy
    Linear
    Exponential
End Enum
