' Flat copy of a SapMessage suited to JSON output, holding its operation, object path, a
' name-to-value map of its properties and a list of its system items.
Imports Newtonsoft.Json

Namespace Sap2
Public Class SapMessageJsonSerializable

    Public Property PropertyList As Dictionary(Of String, String)
    Public Property SystemItemList As List(Of Lwcp.ILwcpMessageSystemItem)
    Public Property Operation As String
    Public Property ObjectPath As String

    Public Sub New(ByVal operationName As String, ByVal objectPathValue As String)
        Me.Operation = operationName
        Me.ObjectPath = objectPathValue

        Me.PropertyList = New Dictionary(Of String, String)
        Me.SystemItemList = New List(Of Lwcp.ILwcpMessageSystemItem)
    End Sub

    Public Shared Function FromSapMessage(ByVal message As SapMessage) As SapMessageJsonSerializable
        Dim jsonSerializable As New SapMessageJsonSerializable(message.Operation, message.ObjectPath)

        ' Properties are keyed by name, so a second property with the same name makes
        ' Dictionary.Add throw.
        For Each p As SapMessageProperty In message.GetPropertyList().Values
            jsonSerializable.PropertyList.Add(p.Name, p.Value)
        Next

        ' ToList builds a new list, so later changes to the message's own list do not reach this
        ' one; the item objects themselves are shared.
        jsonSerializable.SystemItemList = message.SystemItemList.ToList()
        Return jsonSerializable
    End Function
End Class
End Namespace
