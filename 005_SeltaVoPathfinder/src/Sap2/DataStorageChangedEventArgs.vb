Namespace Sap2
''' <summary>
''' Carries one stored setting change. Nothing is checked, and NewValue must be cast by the handler.
''' </summary>
Public Class DataStorageChangedEventArgs
	Inherits EventArgs
    Public Property OriginatingObject As ISapObject
    Public Property PropertyName As String
    ''' <summary>
    ''' This contains the new value for the setting
    ''' </summary>
    ''' <remarks>For example if you send a SET-message the property row in the client will contain clientID=>property=>(DataType)newValue</remarks>
    Public Property NewValue As Object

    Sub New(originatingObject As ISapObject, propertyName As String, newValue As Object)
        Me.OriginatingObject = originatingObject
        Me.PropertyName = propertyName
        Me.NewValue = newValue
    End Sub
End Class
End Namespace
