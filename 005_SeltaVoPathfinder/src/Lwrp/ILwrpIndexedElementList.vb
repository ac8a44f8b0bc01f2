Imports SeltaVo.Collections.Concurrent
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
    ''' <summary>
    ''' Use GetItem first when a duplicate child must be avoided, because CreateItem does no
    ''' existence check.
    ''' </summary>
    Public Interface ILwrpIndexedElementList
        Inherits IConcurrentCollection

        ''' <summary>
        ''' This will get a child item BY NAME.  If it doesn't exist we return null.  Works like a "exists function"
        ''' </summary>
        Function GetItem(identifier As String) As Object

        ''' <summary>
        ''' This will create a child item of a name (identifier).  No matter what.
        ''' </summary>
        Function CreateItem(identifier As String) As Object

    End Interface
End Namespace
