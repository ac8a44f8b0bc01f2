Namespace Clustering
    ''' <summary>
    ''' An object that carries its own last-update time and path.
    ''' </summary>
    Public Interface IClusterData
        Property PrimaryObjectPath As String
        Property LastUpdate As DateTimeOffset
    End Interface
End Namespace
