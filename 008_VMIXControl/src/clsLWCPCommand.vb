''' <summary>
''' Holds one command's operation, object and system, plus its properties as raw text and as a
''' collection.
''' </summary>
Class clsLWCPCommand
    Friend strOperation As String
    Friend strObject As String
    Friend strProperties As String
    Friend collProperties As New Collection
    Friend strSystem As String
End Class
