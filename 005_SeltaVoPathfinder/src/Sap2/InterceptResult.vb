Namespace Sap2
''' <summary>
''' Contains a simple structure which can be used to declare if a value was accepted
''' </summary>
Public Structure InterceptResult
    ''' <summary>
    ''' Defines if the intercepted action should be continued.
    ''' </summary>
    Public Property [Continue] As Boolean
    ''' <summary>
    ''' Defines if the intercepted action should be removed.
    ''' </summary>
    Public Property Remove As Boolean

    ''' <summary>
    ''' A default instance has both flags False, which means the action neither continues nor is
    ''' removed.
    ''' </summary>
    Public Sub New([continue] As Boolean, remove As Boolean)
        Me.Continue = [continue]
        Me.Remove = remove
    End Sub
End Structure
End Namespace
