Namespace Sap2
    ''' <summary>
    ''' Mounting contract that pairs path-based discovery and removal of objects with a record of
    ''' which objects mount this one.
    ''' </summary>
    Public Interface ISapObjectMounting

        Sub DiscoveredSapObjectForMounting(ByVal discoveredObject As ISapObject, ByVal objectPath As String)

        Sub RemoveMountedSapObject(ByVal removeObject As ISapObject)
        ''' <summary>
        ''' Callers that omit the argument pass False.
        ''' </summary>
        Sub RequestMountObjects(Optional OnlyAddToPending As Boolean = False)

        ''' <summary>
        ''' Pairs with RemoveMountedBy; both take the mounting object itself, not a path.
        ''' </summary>
        Sub AddMountedBy(mountingObject As ISapObject)
        Sub RemoveMountedBy(mountingObject As ISapObject)
        ''' <summary>
        ''' Returns a Boolean, not IsPathMountedOptions, so it cannot report PathNotInCache.
        ''' </summary>
        Function IsPathMounted(objectPath As String) As Boolean
        Function IsObjectMounted(subObject As ISapObject) As Boolean

    End Interface
End Namespace
