''' <summary>
''' Gives the object's tree as text.
''' </summary>
Public Interface ISerializeToObjectModel
    Function Serialize() As String
End Interface
