' Helpers for reading SAP messages and object ids. GetTrxi pulls the transaction id from a
' message's system items, and SplitSapObjectId splits an id into type and bracketed value.
' GetMessageObjectType reads the last path element's type, and GetMessageObjectId reuses the Sap2
' extension through a temporary message. IndexOfInsensitive is a plain module function rather than
' an extension.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Public Module SapMessageExtensions

    ''' <summary>
    ''' Returns the value of the first Trxi system item, or an empty string when the message has
    ''' none.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetTrxi(message As SapMessage) As String
        Dim returnValue As String = String.Empty
        For Each systemItem As LwcpMessageSystemItem In message.SystemItemList
            If systemItem.Type = SapMessageSystemItem.Types.Trxi Then
                returnValue = systemItem.Value
                Exit For
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Position of the first ordinal case-insensitive match, or -1 when nothing matches or the
    ''' sequence is empty.
    ''' </summary>
    Public Function IndexOfInsensitive(target As IEnumerable(Of String),
                                       search As String) As Integer
        Dim index As Integer = 0
        Dim returnValue As Integer = -1
        For Each item As String In target
            If String.Equals(item, search, StringComparison.OrdinalIgnoreCase) Then
                returnValue = index
                Exit For
            End If
            index = index + 1
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Splits at the first id separator only; the key keeps any spaces, while the value is trimmed
    ''' and then loses one leading "[" and one trailing "]". A value of " [5]" becomes "5". Without
    ''' a separator, both the key and the value are empty.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function SplitSapObjectId(target As String) As KeyValuePair(Of String, String)
        Dim parts() As String
        Dim key As String
        Dim returnValue As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(String.Empty, String.Empty)
        If target.Contains(CStr(LwcpMessageBase.GetIdSeparator())) Then
            Dim value As String
            parts = target.Split({LwcpMessageBase.GetIdSeparator()}, 2)
            If parts.Count = 2 Then
                key = parts(0)
                value = parts(1).Trim
                If value.StartsWith("[") Then
                    value = value.Substring(1)
                End If
                If value.EndsWith("]") Then
                    value = value.Substring(0, value.Length - 1)
                End If
                returnValue = New KeyValuePair(Of String, String)(key, value)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' The type of the last object in the message's path: "Routers#0.VirtualRouter#3" gives
    ''' "VirtualRouter".
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetMessageObjectType(message As SapMessage) As String
        Dim parts As IList(Of String) = message.GetEnumeratedObjectPath(False)
        ' An empty path gives an empty string instead of an index error.
        If parts.Count = 0 Then Return String.Empty
        ' When the last element has no separator, the whole element is returned.
        Return parts(parts.Count - 1).Split({LwcpMessageBase.GetIdSeparator()}, 2)(0)
    End Function

    ''' <summary>
    ''' The id of the last object in an object path, as the SAP message form gives it.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetMessageObjectId(objectPath As String) As String
        ' Builds a throwaway Indi message around the path so the Sap2 extension can parse it.
        Return Sap2.SapMessageExtensions.GetMessageObjectId(New SapMessage(SapMessage.Operations.Indi, objectPath))
    End Function

End Module
