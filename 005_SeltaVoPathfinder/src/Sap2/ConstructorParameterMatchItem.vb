' A value type that pairs an integer index and an object value with a matched flag, all three set
' together by its constructor.
Namespace Sap2
    Public Structure ConstructorParameterMatchItem
        Public Sub New(index As Integer, value As Object, matched As Boolean)
            Me.Index = index
            Me.Value = value
            Me.Matched = matched
        End Sub

        Public Property Index As Integer
        Public Property Value As Object
        Public Property Matched As Boolean
    End Structure
End Namespace
