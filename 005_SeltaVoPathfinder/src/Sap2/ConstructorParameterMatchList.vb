Imports System.Reflection

Namespace Sap2
    ''' <summary>
    ''' The constructor arguments found for one constructor, by parameter position.
    ''' </summary>
    Public Class ConstructorParameterMatchList
        Inherits List(Of ConstructorParameterMatchItem)

        ''' <summary>
        ''' Creates an object of type t for an init/create message. The message's properties are
        ''' matched to the parameters of t's public constructors by name, ignoring case, and
        ''' converted to the parameter types; a missing parameter takes its default when it is
        ''' optional. Of the constructors that can be called, the one using the most message
        ''' properties wins. Nothing when no constructor fits or it throws.
        ''' </summary>
        Public Shared Function AttemptCreate(client As ISapClient, message As SapMessage, t As Type) As Object
            If t Is Nothing OrElse t.IsAbstract OrElse t.IsInterface Then Return Nothing
            Dim props As Dictionary(Of String, SapMessageProperty) = message.GetPropertyList()
            Dim best As ConstructorInfo = Nothing
            Dim bestArgs As ConstructorParameterMatchList = Nothing
            Dim bestMatched As Integer = -1
            For Each c In t.GetConstructors()
                Dim args As New ConstructorParameterMatchList
                Dim matched As Integer = 0
                For Each p In c.GetParameters()
                    Dim prop As SapMessageProperty = Nothing
                    Dim value As Object = Nothing
                    If props.TryGetValue(p.Name, prop) Then
                        value = Lwcp.LwcpMessageProperty.ConvertStringToObject(Lwcp.LwcpMessageProperty.CleanString(prop.Value), p.ParameterType)
                        If value Is Nothing AndAlso p.ParameterType.IsEnum Then
                            Try
                                value = [Enum].Parse(p.ParameterType, Lwcp.LwcpMessageProperty.CleanString(prop.Value), True)
                            Catch ex As ArgumentException
                            End Try
                        End If
                    End If
                    If value IsNot Nothing Then
                        args.Add(New ConstructorParameterMatchItem(p.Position, value, True))
                        matched += 1
                    ElseIf p.IsOptional Then
                        args.Add(New ConstructorParameterMatchItem(p.Position, p.DefaultValue, False))
                    Else
                        args = Nothing
                        Exit For
                    End If
                Next
                If args IsNot Nothing AndAlso matched > bestMatched Then
                    best = c
                    bestArgs = args
                    bestMatched = matched
                End If
            Next
            If best Is Nothing Then Return Nothing
            Try
                Return best.Invoke(bestArgs.Select(Function(item) item.Value).ToArray())
            Catch ex As TargetInvocationException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
