' A node in the Lwcp message object tree with a name, an id and a full name; children are
' reachable as a list, an enumeration or by name, and properties by full name.
Namespace Lwcp
    Public Interface ILwcpMessageObject
        ReadOnly Property Children As IList(Of ILwcpMessageObject)
        Property FullName As LwcpMessageObjectFullName
        ReadOnly Property Name As String
        ReadOnly Property Id As String

        Function GetChildren() As IEnumerable(Of ILwcpMessageObject)
        Function GetChild(name As String) As ILwcpMessageObject
        Function GetProperty(fullName As String) As ILwcpMessageProperty
        Function GetProperties() As IEnumerable(Of ILwcpMessageProperty)
    End Interface
End Namespace
