Namespace Sap2

    Public Interface INeedIdFromParent


        ''' <summary>
        ''' True when this item has been assigned an ID
        ''' </summary>
        ReadOnly Property IsIdSet As Boolean

        ''' <summary>
        ''' The id is passed as a string. IsIdSet reports whether one has been assigned.
        ''' </summary>
        Sub SetId(id As String)
    End Interface
End Namespace
