''' <summary>
''' Mutable wrapper around one value; Clear and the parameterless constructor both reset it to the
''' type's default.
''' </summary>
Public Class BoxValue(Of T)
    Public Property Value As T

    Public Sub New()
        Me.Value = Nothing
    End Sub

    Public Sub New(_value As T)
        Me.Value = _value
    End Sub

    Public Sub Clear()
        Me.Value = Nothing
    End Sub
End Class
