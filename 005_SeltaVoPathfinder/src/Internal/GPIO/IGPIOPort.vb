Namespace Internal.GPIO

    ''' <summary>
    ''' A GPIO port that can also report its local address as text.
    ''' </summary>
    Public Interface IGPIOPort
        Inherits I_IO

        Function GetLocalGPIOAddress() As String 'Prerequisite for Gateway Sap Support.

    End Interface
End Namespace
