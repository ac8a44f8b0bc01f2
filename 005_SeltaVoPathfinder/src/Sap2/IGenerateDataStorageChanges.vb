Imports SeltaVo.Pathfinder.Core

Namespace Sap2
    ''' <summary>
    ''' Has the same purpose as the event on I_IO but uses DataStorageChangedEventArgs.
    ''' </summary>
    Public Interface IGenerateDataStorageChanges
        ''' <summary>
        ''' This event is raised then a data layer value that is presented out to devices is changed.
        ''' </summary>
        Event DataStoragePropertyChanged As EventHandler(Of DataStorageChangedEventArgs)
    End Interface

End Namespace
