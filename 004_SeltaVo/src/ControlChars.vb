''' <summary>
''' Each character is decoded from a single ASCII byte. Several properties are aliases that return
''' the same shared field.
''' </summary>
Public Class ControlChars

    ''' <summary>
    ''' Represents a null constant ((Char) 0).
    ''' </summary>
    Public Shared ReadOnly Property NullChar() As Char
        Get
            Return m_NullChar
        End Get
    End Property
    ''' <summary>
    ''' Shared field initializers run in declaration order. Every field that
    ''' m_CarriageReturn_LineFeed reads must stay above it, or it captures Nul characters.
    ''' </summary>
    Private Shared m_NullChar As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {0})(0)

    ''' <summary>
    ''' Represents a backspace constant (Chrw(8). ControlChars.BackSpace)
    ''' </summary>
    Public Shared ReadOnly Property BackSpace() As Char
        Get
            Return m_BackSpace
        End Get
    End Property
    Private Shared m_BackSpace As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {8})(0)

    ''' <summary>
    ''' Represents a horizontal tab constant (Chrw(9). ControlChars.HorizontalTab)
    ''' </summary>
    Public Shared ReadOnly Property HorizontalTab() As Char
        Get
            Return m_HorizontalTab
        End Get
    End Property
    Private Shared m_HorizontalTab As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {9})(0)

    ''' <summary>
    ''' Represents a horizontal tab constant (Chrw(9). ControlChars.HorizontalTab)
    ''' </summary>
    Public Shared ReadOnly Property Tab() As Char
        Get
            Return m_HorizontalTab
        End Get
    End Property

    ''' <summary>
    ''' Represents a line feed constant (Chrw(10). ControlChars.Lf)
    ''' </summary>
    Public Shared ReadOnly Property Lf() As Char
        Get
            Return m_LineFeed
        End Get
    End Property
    Private Shared m_LineFeed As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {10})(0)

    ''' <summary>
    ''' Represents a line feed constant (Chrw(10). ControlChars.Lf)
    ''' </summary>
    Public Shared ReadOnly Property NewLine() As Char
        Get
            Return m_LineFeed
        End Get
    End Property

    ''' <summary>
    ''' Represents a line feed constant (Chrw(10). ControlChars.Lf)
    ''' </summary>
    Public Shared ReadOnly Property LineFeed() As Char
        Get
            Return m_LineFeed
        End Get
    End Property

    ''' <summary>
    ''' Represents a vertical tab constant (Chrw(11). ControlChars.VerticalTab)
    ''' </summary>
    Public Shared ReadOnly Property VerticalTab() As Char
        Get
            Return m_VerticalTab
        End Get
    End Property
    Private Shared m_VerticalTab As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {11})(0)

    ''' <summary>
    ''' Represents a form feed constant (Chrw(12). ControlChars.FormFeed)
    ''' </summary>
    Public Shared ReadOnly Property FormFeed() As Char
        Get
            Return m_FormFeed
        End Get
    End Property
    Private Shared m_FormFeed As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {12})(0)

    ''' <summary>
    ''' Represents a form feed constant (Chrw(12). ControlChars.FormFeed)
    ''' </summary>
    Public Shared ReadOnly Property Np() As Char
        Get
            Return m_FormFeed
        End Get
    End Property

    ''' <summary>
    ''' Represents a form feed constant (Chrw(12). ControlChars.FormFeed)
    ''' </summary>
    Public Shared ReadOnly Property NewPage() As Char
        Get
            Return m_FormFeed
        End Get
    End Property

    ''' <summary>
    ''' Represents a carriage return constant (Chrw(13). ControlChars.CarriageReturn)
    ''' </summary>
    Public Shared ReadOnly Property Cr() As Char
        Get
            Return m_CarriageReturn
        End Get
    End Property
    Private Shared m_CarriageReturn As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {13})(0)

    ''' <summary>
    ''' Represents a carriage return constant (Chrw(13). ControlChars.CarriageReturn)
    ''' </summary>
    Public Shared ReadOnly Property CarriageReturn() As Char
        Get
            Return m_CarriageReturn
        End Get
    End Property

    ''' <summary>
    ''' Represents a space constant (Chrw(32). ControlChars.Space)
    ''' </summary>
    Public Shared ReadOnly Property Space() As Char
        Get
            Return m_Space
        End Get
    End Property
    Private Shared m_Space As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {32})(0)

    ''' <summary>
    ''' Represents a double quote constant (Chrw(34). ControlChars.DoubleQuote)
    ''' </summary>
    Public Shared ReadOnly Property DoubleQuote() As Char
        Get
            Return m_DoubleQuote
        End Get
    End Property
    Private Shared m_DoubleQuote As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {34})(0)

    ''' <summary>
    ''' Represents a double quote constant (Chrw(34). ControlChars.DoubleQuote)
    ''' </summary>
    Public Shared ReadOnly Property Quote() As Char
        Get
            Return m_DoubleQuote
        End Get
    End Property

    ''' <summary>
    ''' Represents a single quote constant (Chrw(39). ControlChars.SingleQuote)
    ''' </summary>
    Public Shared ReadOnly Property SingleQuote() As Char
        Get
            Return m_SingleQuote
        End Get
    End Property
    Private Shared m_SingleQuote As Char = System.Text.Encoding.ASCII.GetChars(New Byte() {39})(0)

    ''' <summary>
    ''' Represents a carriage return constant (Chrw(13)) followed by a line feed constant (Chrw(10)). ControlChars.CrLf; ControlChars.CarriageReturnLineFeed)
    ''' </summary>
    Public Shared ReadOnly Property CrLf() As Char()
        Get
            ' Returns the same shared array each time, so an element a caller writes is seen by
            ' every later caller.
            Return m_CarriageReturn_LineFeed
        End Get
    End Property
    ''' <summary>
    ''' Built from the already-initialized carriage return and line feed fields, in that order.
    ''' </summary>
    Private Shared m_CarriageReturn_LineFeed() As Char = New Char() {m_CarriageReturn, m_LineFeed}

    ''' <summary>
    ''' Represents a carriage return constant (Chrw(13)) followed by a line feed constant (Chrw(10)). ControlChars.CrLf; ControlChars.CarriageReturnLineFeed)
    ''' </summary>
    Public Shared ReadOnly Property CarriageReturnLineFeed() As Char()
        Get
            Return m_CarriageReturn_LineFeed
        End Get
    End Property

End Class
