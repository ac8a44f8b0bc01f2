Namespace Lwcp
    ''' <summary>
    ''' Symbols of the LWCP tree.
    ''' </summary>
    Public Class LwcpSymbol
        ''' <summary>
        ''' How far down an update's object path the tree is walked: STRING starts at the first
        ''' segment below the object that takes the update.
        ''' </summary>
        Public Enum UPDATE_DATATYPES
            [STRING] = 1
        End Enum
    End Class
End Namespace
