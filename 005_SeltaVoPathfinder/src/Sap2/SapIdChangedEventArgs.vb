' Pairs a SAP-ID's previous and new value, old first in the constructor.
Namespace Sap2
Public Class SapIdChangedEventArgs
    Inherits EventArgs
    Public Property OldId As String
    Public Property NewId As String
    Sub New(oldId As String, newId As String)
        Me.OldId = oldId
        Me.NewId = newId
    End Sub
End Class
End Namespace
