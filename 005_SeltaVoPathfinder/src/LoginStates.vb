''' <summary>
''' Stages of a client's login: none, sent, accepted, failed.
''' </summary>
Public Enum LoginStates
    None
    LoginSent
    LoginAccepted
    LoginFailed
End Enum
