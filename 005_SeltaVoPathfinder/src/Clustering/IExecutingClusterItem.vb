' Extends the cluster item contract with a yes-or-no check on whether the item should execute.
Namespace Clustering

    Public Interface IExecutingClusterItem
        Inherits IClusterItem
        Function ShouldExecute() As Boolean
    End Interface


End Namespace
