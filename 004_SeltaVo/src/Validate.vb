Imports System
Imports System.Linq.Expressions
Imports System.Reflection
''' <summary>Common validation routines used throughout the framework.</summary>
Public Class Validate

	''' <summary>Returns an <see cref="System.ArgumentNullException" /> if argument is null.</summary>
	Public Shared Function NotNull(Of TArgument)(argument As Func(Of TArgument)) As ArgumentNullException
		' The helpers return the exception instead of throwing it, so several checks can be passed
		' to ProcessValidation or TryProcessValidation.
		Return SeltaVo.Validate.NotNothing(argument)
	End Function

	''' <summary>Returns an <see cref="System.ArgumentNullException" /> if value is null.</summary>
	Public Shared Function NotNull(Of TArgument)(value As TArgument, parameterName As String) As ArgumentNullException
		Return SeltaVo.Validate.NotNothing(value, parameterName)
	End Function

	''' <summary>Returns an <see cref="System.ArgumentNullException" /> if argument is null.</summary>
	Public Shared Function NotNothing(Of TArgument)(argument As Func(Of TArgument)) As ArgumentNullException
		' The delegate is invoked here, so any side effect it has runs during validation.
		If argument.Invoke Is Nothing Then
			Return MakeArgumentNullException(Of TArgument)(argument)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>Returns an <see cref="System.ArgumentNullException" /> if value is null.</summary>
	Public Shared Function NotNothing(Of T)(value As T, parameterName As String) As ArgumentNullException
		' For a non-nullable value type T this test is always False, so Nothing is returned.
		If value Is Nothing Then
			Return SeltaVo.Validate.MakeArgumentNullException(parameterName, GetType(T))
		Else
			Return Nothing
		End If
	End Function

	''' <summary>Does not throw exceptions.  Returns true if all validations passed, otherwise false.  On a failed validation, the exception is returned in the by 
    ''' reference exception variable.  If other exceptions are passed in, additional exceptions are ignored and only the first failed exception is returned.
    ''' The procedure flow short circuits on first failed validation, so consider there is a possibility that an argument exception is only decipherable 
    ''' after other exceptions are processed.</summary>
    ''' <param name="exception">Returns the first failed validation exception encountered, or nothing if all input validations passed.</param>
    ''' <param name="validators">The list of validation exceptions to process.</param>
    ''' <returns>True if no exceptions were found, otherwise false.  If exceptions were encountered then exception will contain the first exception.</returns>
    Public Shared Function TryProcessValidation(ByRef exception As Exception, ParamArray validators As Exception()) As Boolean
		' ParamArray arguments are all evaluated before this method runs. Every check executes;
		' short-circuiting only decides which failure is reported.
		exception = Nothing
		For Each l_Validation In validators
			exception = l_Validation
			If exception IsNot Nothing Then
				Exit For
			End If
		Next
		' An empty validator list counts as success.
		Return exception Is Nothing

	End Function

	''' <summary>Returns the first exception passed into the procedure.  Use this routine if you are not gathering validation results.  Checking/short-circuiting datastructures and loops should use TryProcessValidation instead.</summary>
	Public Shared Function ProcessValidation(ParamArray validators As Exception()) As Exception
		Dim l_FirstException As Exception = Nothing
		For Each l_Validation In validators
			l_FirstException = l_Validation
			If l_FirstException IsNot Nothing Then
				Exit For
			End If
		Next
		' Returns Nothing when there are no validators or when all of them are Nothing.
		Return l_FirstException
	End Function

	Private Shared Function MakeArgumentNullException(Of TArgument)(argumentExpression As Expression(Of Func(Of TArgument))) As ArgumentNullException
		' The expression body must be a member access; any other body fails this cast.
		Dim memberExpression As MemberExpression = CType(argumentExpression.Body, MemberExpression)
		Dim name As String = memberExpression.Member.Name
		Return SeltaVo.Validate.MakeArgumentNullException(name, GetType(TArgument))
	End Function

	Private Shared Function MakeArgumentNullException(Of TArgument)(argument As Func(Of TArgument)) As ArgumentNullException
		Dim il As Byte() = argument.Method.GetMethodBody().GetILAsByteArray()

		' Extract the metadata token.
		Dim metadataToken As Integer = BitConverter.ToInt32(il, 2)
		' This only yields a name when the delegate's body reads a field, as a lambda over a
		' captured local does.
		Dim member As FieldInfo = argument.Method.Module.ResolveField(metadataToken)
		Dim name As String = member.Name
		Return SeltaVo.Validate.MakeArgumentNullException(name, GetType(TArgument))
	End Function

		Private Shared Function MakeArgumentNullException(argumentName As String, argumentType As Type) As ArgumentNullException
            ' The type is formatted with Type.ToString, which gives its full name.
            Dim message As String = String.Format("Parameter of type '{0}' cannot be Nothing.", argumentType)
            Return New ArgumentNullException(argumentName, message)
        End Function

End Class
