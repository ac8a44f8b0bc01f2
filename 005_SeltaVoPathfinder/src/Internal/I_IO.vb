Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Sap2

Namespace Internal
    ''' <summary>
    ''' Base contract for inputs and outputs. IRoutableIO extends it.
    ''' </summary>
    Public Interface I_IO
        Inherits IClusterItem

        Property Path As PathIO
        Property Name As String
        ''' <summary>
        ''' Alias is a Visual Basic keyword, so the name needs brackets.
        ''' </summary>
        Property [Alias] As String
        Property Description As String
        Property InternalAddress As String

        ''' <summary>
        ''' This event is raised then a data layer value that is presented out to devices is changed.
        ''' </summary>
        Event DataStorePropertyChanged As EventHandler(Of SapObjectPropertyChangedEventArgs)
    End Interface
End Namespace
