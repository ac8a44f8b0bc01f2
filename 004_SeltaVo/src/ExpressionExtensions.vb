' Turns a lambda such as () => Me.Name into the name of the property it reads, for code that must
' pass a property name as text. It succeeds only when the lambda body is directly a property
' access; any other body throws.
Imports System.Linq.Expressions
Imports System.Reflection

Public Module ExpressionExtensions
    '''<summary>
    '''Generates a string property name for INotifyPropertyChanged implementations.
    '''</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GeneratePropertyName(Of TYP)(ByVal propertyExpression As Expression(Of Func(Of TYP))) As String
        Dim smExpression As MemberExpression
        Dim smInfo As PropertyInfo
        Dim smReady As String = String.Empty

        ' A body that is a method call or a field access fails one of the two casts below, and the
        ' exception text includes the expression.
        smExpression = TryCast(propertyExpression.Body, MemberExpression)
        If (smExpression IsNot Nothing) Then
            smInfo = TryCast(smExpression.Member, PropertyInfo)

            If (smInfo IsNot Nothing) Then
                smReady = smInfo.Name
            Else
                Throw New Exception("GeneratePropertyName could not cast expression as propertyinfo - " & propertyExpression.ToString)
            End If

        Else
            Throw New Exception("GeneratePropertyName could not cast as a member expression - " & propertyExpression.ToString)
        End If

        Return smReady
    End Function

End Module
