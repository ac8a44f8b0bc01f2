''' <summary>
''' The root of an interpreter's data tree.
''' </summary>
Public Interface IDataRoot
    Inherits ISerializeToObjectModel
End Interface
