' An Lwcp message object that also exposes its properties and child objects, and can update itself
' or only its properties from a message.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp.DataRoot
    Public Interface ILwcpObject
        Inherits ILwcpMessageObject

        ReadOnly Property Properties As IList(Of ILwcpMessageProperty)
        ReadOnly Property ObjectChildren As SapObjectList(Of ILwcpObject)

        ''' <summary>
        ''' UpdateObject takes a tree depth alongside the message, while UpdateProperties takes the
        ''' message alone.
        ''' </summary>
        Sub UpdateObject(message As ILwcpMessage, treeDepth As Integer)

        Sub UpdateProperties(message As ILwcpMessage)


    End Interface
End Namespace
