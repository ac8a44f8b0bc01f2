Namespace Sap2

    '''<summary>Represents a non-generic interface versions of SapObjectManagerBase.</summary>
    '''<remarks>Provides a way in which collections can be grabbed.</remarks>
    Public Interface ISapObjectManager
        Inherits SeltaVo.ComponentModel.IBubbleNotifyPropertyChanges

        ''' <summary>
        ''' The element type the manager holds; SapObjectManagerBase returns TChild.
        ''' </summary>
        ReadOnly Property ObjectType As System.Type

        Sub AddObject(ByVal target As Object)

    End Interface
End Namespace
