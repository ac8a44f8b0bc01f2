''' <summary>
''' String helpers for searching and splitting: GetInstancePositions finds match offsets, optionally
''' skipping matches bordered by given text through IsPrecededBy and IsSucceededBy, and
''' SplitOnIndexes cuts a string at such offsets. Surround validates its argument through Validate
''' before formatting, while Truncate and CountInstances stand alone.
''' </summary>
Public Module StringExtensions


    <Diagnostics.DebuggerStepThrough()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsNullOrEmpty(target As String) As Boolean
        Return String.IsNullOrEmpty(target)
    End Function

	<Diagnostics.DebuggerStepThrough()>
	<System.Runtime.CompilerServices.Extension()>
	Public Function Surround(target As String, surrounds As String) As String
		Dim l_Result As String = String.Empty
		Dim l_Exception As Exception = Nothing
		' A Nothing surrounds yields an ArgumentNullException that is thrown here; a Nothing
		' target formats as empty, so only the surrounds appear twice.
		If Not Validate.TryProcessValidation(l_Exception, Validate.NotNothing(surrounds, "surrounds")) Then Throw l_Exception
		l_Result = String.Format("{0}{1}{0}", surrounds, target, surrounds)
		Return l_Result
	End Function

	Private Function IsPrecededBy(value As String, index As Integer, precedeValue As String) As Boolean
		Dim l_Result As Boolean = False
		' The index check keeps Substring in range, so a match at offset 0 is never treated as
		' preceded.
		If index >= precedeValue.Length Then
			If value.Substring(index - precedeValue.Length, precedeValue.Length) = Precedevalue Then
				l_Result = True
			End If
		End If
		Return l_Result
	End Function

	Private Function IsSucceededBy(value As String, l_Index As Integer, findLength As Integer, succeedValue As String) As Boolean
		Dim l_Result As Boolean = False
		' Returns False when the text after the match is shorter than succeedValue, instead of
		' letting Substring throw.
		If value.Length >= l_Index + findLength + succeedValue.Length Then
			If value.Substring(l_Index + findLength, succeedValue.Length) = succeedValue Then
				l_Result = True
			End If
		End If
		Return l_Result
	End Function

	<Diagnostics.DebuggerStepThrough()>
	<System.Runtime.CompilerServices.Extension()>
	Public Function GetInstancePositions(source As String, searchText As String, Optional insensitive As Boolean = True, Optional blockIfPrecededBy As String = "", Optional blockIfSucceededBy As String = "") As List(Of Integer)
		Dim l_Result As New List(Of Integer)
		Dim l_Comparison As StringComparison
		If insensitive Then
			l_Comparison = StringComparison.OrdinalIgnoreCase
		Else
			l_Comparison = StringComparison.CurrentCulture
		End If
		Dim l_Index As Integer = source.IndexOf(searchText, 0, l_Comparison)

		Do Until l_Index <= -1 OrElse l_Index >= source.Length

			' For "a,b,,c" searching "," the matches are 1, 3 and 4; with blockIfPrecededBy ","
			' the match at 4 follows the comma at 3 and is dropped, leaving 1 and 3.
			If blockIfPrecededBy = String.Empty AndAlso blockIfSucceededBy = String.Empty Then
				l_Result.Add(l_Index)
			ElseIf blockIfPrecededBy <> String.Empty AndAlso blockIfSucceededBy = String.Empty Then
				If Not IsPrecededBy(source, l_Index, blockIfPrecededBy) Then
					l_Result.Add(l_Index)
				End If
			ElseIf blockIfPrecededBy = String.Empty AndAlso blockIfSucceededBy <> String.Empty Then
				If Not IsSucceededBy(source, l_Index, searchText.Length, blockIfSucceededBy) Then
					l_Result.Add(l_Index)
				End If
			Else 'both are non-empty
				If Not IsPrecededBy(source, l_Index, blockIfPrecededBy) AndAlso Not IsSucceededBy(source, l_Index, searchText.Length, blockIfSucceededBy) Then
					l_Result.Add(l_Index)
				End If
			End If
			' Skipping past the whole match makes results non-overlapping, so "aa" in "aaa" gives
			' only 0; the minimum of 1 keeps an empty search text from looping forever on the same
			' offset.
			l_Index += Math.Max(searchText.Length, 1)
			If l_Index >= source.Length Then Exit Do
			l_Index = source.IndexOf(searchText, l_Index, l_Comparison)
		Loop
		Return l_Result
	End Function

	<Diagnostics.DebuggerStepThrough()>
	Public Function CountInstances(source As String, searchChar As Char) As Integer
		' Split yields one more piece than there are separators, so "a,b,,c" with ',' gives 4
		' pieces and a count of 3.
		Return source.Split(searchChar).Count - 1
	End Function

	<Diagnostics.DebuggerStepThrough()>
	<System.Runtime.CompilerServices.Extension()>
	Public Function GetInstancePositions(source As String, searchCharacters() As Char) As List(Of Integer)
		Dim l_Result As New List(Of Integer)

		Dim l_Index As Integer = source.IndexOfAny(searchCharacters, 0)
		Do Until l_Index <= -1 OrElse l_Index >= source.Length

			l_Result.Add(l_Index)
			l_Index += 1
			If l_Index >= source.Length Then Exit Do
			l_Index = source.IndexOfAny(searchCharacters, l_Index)

		Loop

		Return l_Result
	End Function

	<Diagnostics.DebuggerStepThrough()>
	<System.Runtime.CompilerServices.Extension()>
	Public Function SplitOnIndexes(ByRef data As String, ByRef indexes As List(Of Integer), Optional removeIndex As Boolean = True, Optional returnEmpty As Boolean = False) As List(Of String)

		Dim l_Result As New List(Of String)

		If removeIndex Then
			' Sentinels at the front and data.Length at the end turn every gap into a piece; with
			' removeIndex the front is -1 so the first piece starts at 0 and each piece skips its
			' separator. For "a,b" with [1] the pieces are "a" and "b"; without removeIndex they
			' are "a" and ",b". Offsets must ascend or Substring gets a negative length.
			indexes.Insert(0, -1)
		Else
			indexes.Insert(0, 0)
		End If
		indexes.Add(data.Length)
		For index As Integer = 0 To indexes.Count - 2
			Dim l_StartIndex As Integer
			If removeIndex Then
				l_StartIndex = indexes(index) + 1
			Else
				l_StartIndex = indexes(index)
			End If
			Dim l_EndIndex As Integer = indexes(index + 1)
			Dim l_Part As String = data.Substring(l_StartIndex, l_EndIndex - l_StartIndex)
			If Not returnEmpty Then
				If Not String.IsNullOrWhiteSpace(l_Part) Then
					l_Result.Add(l_Part)
				End If
			Else
				l_Result.Add(l_Part)
			End If
		Next
		' Removing both sentinels restores the caller's list, which is passed ByRef and was
		' changed in place above.
		indexes.RemoveAt(indexes.Count - 1)
		indexes.RemoveAt(0)
		Return l_Result
	End Function

	Public Function Truncate(source As String, maxLength As Integer) As String
		Dim l_Result As String = source
		If Not IsNullorEmpty(source) Then
			If source.Length > maxLength Then
				l_Result = source.Substring(0, maxLength)
			End If
		End If
		Return l_Result
	End Function



End Module
