''' <summary>
''' Holds a query string with its named parameter values; the constructor sets both fields together.
''' </summary>
Public Structure QueryAndParameters
	Public Query As String
	Public Parameters As List(Of KeyValuePair(Of String, Object))
	Public Sub New(query As String, parameters As List(Of KeyValuePair(Of String, Object)))
		Me.Query = query
		Me.Parameters = parameters
	End Sub
End Structure
