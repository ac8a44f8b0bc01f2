''' <summary>
''' Serializable stored settings, with login credentials that default to Admin.
''' </summary>
<Serializable()> _
Public Class clsStoreData
    Public UserName As String = "Admin"
    Public Password As String = "Admin"
    Public PathfinderProIP As String
    Public Voice As String
    Public AudioFolder As String
End Class
