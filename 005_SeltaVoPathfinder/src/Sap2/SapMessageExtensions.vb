Imports System.Runtime.CompilerServices

Namespace Sap2
    Public Module SapMessageExtensions

        ''' <summary>
        ''' Finds a property of the message by name, ignoring case.
        ''' </summary>
        <Extension()>
        Public Function TryGetProperty(message As SapMessage, name As String, ByRef result As SapMessageProperty) As Boolean
            Return message.GetPropertyList().TryGetValue(name, result)
        End Function

        ''' <summary>
        ''' The id of the last object in the message's path, without the brackets that enclose an
        ''' id holding separators; empty when that object has no id.
        ''' </summary>
        <Extension()>
        Public Function GetMessageObjectId(message As SapMessage) As String
            Dim parts As IList(Of String) = message.GetEnumeratedObjectPath(False)
            If parts.Count = 0 Then Return String.Empty
            Dim last As String = parts(parts.Count - 1)
            Dim idAt As Integer = last.IndexOf(SapMessage.GetIdSeparator())
            If idAt < 0 Then Return String.Empty
            Dim id As String = last.Substring(idAt + 1)
            If id.StartsWith("[") AndAlso id.EndsWith("]") Then id = id.Substring(1, id.Length - 2)
            Return id
        End Function

    End Module
End Namespace
