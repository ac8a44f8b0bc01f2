' Joins a list's strings in order with no separator; an empty list throws.
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Public Module IListOfStringExtensions
  <Extension()>
  Public Function ToFullSapObjectPath(ByVal target As IList(Of String)) As String
    Return target.Aggregate(Function(a, b) a & b)
  End Function

End Module
