' Event data that carries a received message, both through the interface-typed Message property
' and through a TypedMessage cast to T.
Namespace Lwcp
Public Class MessageReceivedEventArgs(Of T As {ILwcpMessage, New}) : Inherits EventArgs : Implements IMessageReceivedEventArgs

    Public Property Message As ILwcpMessage Implements IMessageReceivedEventArgs.Message
    Public ReadOnly Property TypedMessage As T
        Get
            ' The cast throws if Message has since been set to an ILwcpMessage of another type.
            Return CType(Me.Message, T)
        End Get
    End Property

    ''' <summary>
    ''' Constructor for the MessageReceievedEventArgs class.
    ''' </summary>
    Public Sub New()
        ' Creating a new T means Message is never Nothing right after construction.
        Message = Activator.CreateInstance(Of T)
    End Sub

    ''' <summary>
    ''' The default instance from the parameterless constructor is created first and then replaced.
    ''' Passing Nothing raises ArgumentNullException.
    ''' </summary>
    Public Sub New(message As T)
        Me.New()
        If (message IsNot Nothing) Then
            Me.Message = message
        Else
            Throw New ArgumentNullException("message")
        End If
    End Sub

End Class
End Namespace
