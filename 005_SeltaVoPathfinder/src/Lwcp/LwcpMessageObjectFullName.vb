' A value type that pairs an object name with an optional id. It converts to and from text using
' the id separator from LwcpMessageBase, and its equality ignores case.
Namespace Lwcp

    Public Structure LwcpMessageObjectFullName
        Public Property Name As String
        Public Property Id As String

        Public Sub New(ByVal name As String, ByVal id As String)
            Me.New()
            Me.Name = name
            Me.Id = id
        End Sub

        Public Overrides Function ToString() As String
            Return LwcpMessageObjectFullName.ToString(Me)
        End Function

        Public Shared Function Parse(ByVal objectFullName As String) As LwcpMessageObjectFullName
            Dim parts As String()
            Dim objectId As String = String.Empty
            Dim objectName As String = String.Empty
            ' The split makes at most two parts, so any further separators stay inside the id:
            ' name, separator, a, separator, b gives name "name" and id "a", separator, "b". With
            ' no separator the id stays empty, and an empty name becomes ".".
            parts = objectFullName.Split(New Char() {LwcpMessageBase.GetIdSeparator}, 2)
            objectName = parts(0)
            If parts.GetUpperBound(0) > 0 Then
                objectId = parts(1)
            End If
            If String.IsNullOrEmpty(objectName) Then
                objectName = "."
            End If
            Return New LwcpMessageObjectFullName(objectName, objectId)
        End Function

        Public Shared Overloads Function ToString(ByVal source As LwcpMessageObjectFullName) As String
            Dim stringBuilder As String = String.Empty
            Dim sourceId As String = If(source.Id, String.Empty)
            ' An id that contains the separator or a space is wrapped in quotes unless it already
            ' begins or ends with a quote. Parse keeps such quotes, so a parsed quoted id is
            ' written back unchanged. For example, name Gain with id in 1 is written as Gain, the
            ' separator, then "in 1".
            If Not sourceId.StartsWith("""") AndAlso Not sourceId.EndsWith("""") Then
                If sourceId.Contains(LwcpMessageBase.GetIdSeparator) OrElse sourceId.Contains(" ") Then
                    sourceId = """" & sourceId & """"
                End If
            End If
            stringBuilder += source.Name
            ' An empty or Nothing id writes the name alone, with no separator.
            If Not sourceId.IsNullOrEmpty Then
                stringBuilder += LwcpMessageBase.GetIdSeparator
                stringBuilder += sourceId
            End If
            Return stringBuilder
        End Function

        Public Shared Operator =(ByVal one As LwcpMessageObjectFullName, ByVal two As LwcpMessageObjectFullName) As Boolean
            Dim areEqual As Boolean = True
            ' String.Equals treats Nothing and an empty string as different, so an id of Nothing
            ' does not equal an empty id.
            areEqual = areEqual AndAlso String.Equals(one.Name, two.Name, StringComparison.OrdinalIgnoreCase)
            areEqual = areEqual AndAlso String.Equals(one.Id, two.Id, StringComparison.OrdinalIgnoreCase)
            Return areEqual
        End Operator

        Public Shared Operator <>(ByVal one As LwcpMessageObjectFullName, ByVal two As LwcpMessageObjectFullName) As Boolean
            Return Not (one = two)
        End Operator

    End Structure

End Namespace
