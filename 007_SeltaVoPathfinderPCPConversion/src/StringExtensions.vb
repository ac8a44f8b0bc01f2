' String extension helpers: replacing only the first match under a chosen comparison, and a fluent
' String.Format.
Imports System.Runtime.CompilerServices

Public Module StringExtensions

    <Extension()>
    Public Function ReplaceFirst(target As String,
                                 oldValue As String,
                                 newValue As String,
                                 comparison As StringComparison) As String
        Dim returnValue As String = target
        Dim index As Integer
        ' A null or empty oldValue, or a target shorter than it, returns the target unchanged.
        If Not (String.IsNullOrEmpty(oldValue)) AndAlso target.Length >= oldValue.Length Then
            index = returnValue.IndexOf(oldValue, comparison)
            If index >= 0 Then
                ' The three branches build the same result as the general case, splicing newValue
                ' over the match. For "abcabc" with "BC", "x" and OrdinalIgnoreCase, the index is
                ' 1, which gives "axabc".
                If index = 0 Then
                    'replace at start
                    returnValue = newValue & returnValue.Substring(oldValue.Length)
                ElseIf returnValue.Length = index + oldValue.Length Then
                    'old value at end
                    returnValue = returnValue.Substring(0, index) & newValue
                Else
                    returnValue = returnValue.Substring(0, index) &
                                  newValue &
                                  returnValue.Substring(index + oldValue.Length)
                End If
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' String.Format with the format as the target: "{0}-{1}".Fmt(1, 2) gives "1-2".
    ''' </summary>
    <Extension()>
    Public Function Fmt(format As String, ParamArray args() As Object) As String
        Return String.Format(format, args)
    End Function

End Module
