' One system item of a message: a type, a value and an operator, the allowed operator characters,
' and a shallow copy.
Namespace Lwcp
    Public Interface ILwcpMessageSystemItem
        Property Type As String
        Property Value As String
        Property [_Operator] As String

        ReadOnly Property OperatorOptions As Char()

        Function ShallowCopy() As ILwcpMessageSystemItem
    End Interface
End Namespace
