' Event argument types that hand handlers either a refreshed cached list, or a raw response body
' paired with its transaction identifier.
Namespace Net.Sap
#Region "Custom Event Argument Classes"
Public Class CachedGetListUpdateEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' A public field holding the same list reference passed to the constructor.
    ''' </summary>
    Public UpdatedGetList As CachedGetList

    Public Sub New(ByVal list As CachedGetList)
        Me.UpdatedGetList = list
    End Sub
End Class

Public Class SapObjectResponseEventArgs
    Inherits EventArgs

    Public Property ResponseBody As String
    Public Property TransactionId As String

    Public Sub New(ByVal body As String, ByVal trxId As String)
        Me.ResponseBody = body
        Me.TransactionId = trxId
    End Sub
End Class
#End Region

End Namespace
