''' <summary>
''' Reads and writes an object's properties by name, with the value as text on the way in.
''' </summary>
Public Interface IAccessor
    Function GetPropertyValueByName(ByVal name As String) As Object
    ''' <summary>
    ''' Returns the names of the properties that changed.
    ''' </summary>
    Function SetPropertyValueByName(ByVal name As String, ByVal value As String) As List(Of String)
End Interface
