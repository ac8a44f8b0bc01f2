Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp
    ''' <summary>
    ''' The parsed form of an Lwcp message: an operation, an object path, a property list and system
    ''' items, and a way back to text.
    ''' </summary>
    Public Interface ILwcpMessage

        Property Operation As String
        Property ObjectPath As String
        ReadOnly Property PropertyList As IList(Of String)

        ReadOnly Property SystemItemList As IList(Of ILwcpMessageSystemItem)

        Function ToMessageString() As String

        ''' <summary>
        ''' Separators are kept in the returned path pieces unless the caller passes False.
        ''' </summary>
        Function GetEnumeratedObjectPath(Optional includeSeparators As Boolean = True) As IList(Of String)

    End Interface
End Namespace
