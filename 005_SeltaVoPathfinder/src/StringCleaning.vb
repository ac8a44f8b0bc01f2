Imports System.Text.RegularExpressions


Public Module StringCleaning


    ''' <summary>
    ''' Removes all special characters from a string and replace them with '_'
    ''' </summary>
    ''' <param name="originalId">The ID to be cleaned</param>
    ''' <returns>a new ID (String) - All invalid chars will be replaced with '_'</returns>
    Public Function ConvertIdNoSpecialChars(originalId As String) As String
        ' \W matches any non-word character, so "my-id.1" becomes "my_id_1".
        Return Regex.Replace(originalId, "[\W]", "_", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Splits a target string into an array of string args.  This follows the same standard as a command line,
    ''' where values surrounded by quotes (") are grouped together as one argument.
    ''' </summary>
    ''' <param name="target">The string to be split</param>
    ''' <returns>An array of strings (each being an argument)</returns>
    Public Function GetArgs(target As String) As String()

        Dim args As New List(Of String)
        Dim foundFirstQuote = False
        Dim countQuotes = 0
        For Each arg As String In target.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If foundFirstQuote Then
                args(args.Count - 1) &= " " & arg 'Add to the previously added item
            Else
                args.Add(arg)
            End If
            ' An odd running quote count means a quoted group is still open, so later words join
            ' the last argument with one space. Repeated spaces inside quotes collapse.
            countQuotes += arg.Count(Function(iterator As String) iterator = """")
            If (countQuotes Mod 2) <> 0 Then
                foundFirstQuote = True
            ElseIf foundFirstQuote Then
                foundFirstQuote = False
                countQuotes = 0
            End If
        Next

        For i = 0 To args.Count - 1
            ' Only one outer quote pair is stripped: input "a b" c gives {a b, c}. Quotes
            ' elsewhere stay.
            If args(i).StartsWith("""") Then
                args(i) = args(i).Substring(1)
                If args(i).EndsWith("""") Then
                    args(i) = args(i).Substring(0, args(i).Length - 1)
                End If
            End If
        Next
        Return args.ToArray

    End Function

    Public Function ReplaceEscapeChars(value As String) As String

        Dim mySlashEscape = "<ESCAPE_MY__SLASH>"

        Dim newValue = value
        ' Backslash pairs are parked in a placeholder first and restored last, so "\\t" yields a
        ' literal "\t" instead of a tab.
        newValue = newValue.Replace("\\", mySlashEscape)
        newValue = newValue.Replace("\cr", ControlChars.Cr)
        newValue = newValue.Replace("\lf", ControlChars.Lf)
        newValue = newValue.Replace("\t", ControlChars.Tab)
        newValue = newValue.Replace(mySlashEscape, "\")
        Return newValue
    End Function


End Module
