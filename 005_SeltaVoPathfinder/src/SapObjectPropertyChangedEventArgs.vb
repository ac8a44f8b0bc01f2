' Event data naming the ISapObject that changed, the name of the changed property and an optional
' SapMessage.
Imports SeltaVo.Pathfinder.Sap2

Public Class SapObjectPropertyChangedEventArgs
    Inherits EventArgs
    Public Property ChangedObject As ISapObject
    Public Property ChangedPropertyName As String
    Public Property OriginatingMessage As SapMessage

    ''' <summary>
    ''' OriginatingMessage stays Nothing when no message is passed.
    ''' </summary>
    Public Sub New(changedObject As ISapObject, changedPropertyName As String, Optional originatingMessage As SapMessage = Nothing)
        Me.ChangedObject = changedObject
        Me.ChangedPropertyName = changedPropertyName
        Me.OriginatingMessage = originatingMessage
    End Sub
End Class
