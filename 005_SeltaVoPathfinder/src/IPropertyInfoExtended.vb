' Wraps a reflected property so callers can read and write it on any instance.
Imports System.Reflection

Public Interface IPropertyInfoExtended
    ReadOnly Property Info As PropertyInfo
    ReadOnly Property Name As String
    Function GetValue(parentClass As Object) As Object
    Sub SetValue(parentClass As Object, value As Object)
End Interface
