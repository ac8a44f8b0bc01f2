' Stand-in for the CommandLineArgumentsParser package (not served by the registry here), with only
' the members that the multicast GPIO process calls: the parser options Main sets,
' ExtractArgumentAttributes, ParseCommandLine and the value-argument attribute. It parses for real:
' "-p 9600", "--port 9600", "/port=9600" write the value into the field that carries the attribute.
Imports System.Reflection

Namespace CommandLineParser

    Public Class CommandLineParser
        Public Property IgnoreCase As Boolean
        Public Property AcceptEqualSignSyntaxForValueArguments As Boolean
        Public Property AcceptHyphen As Boolean = True
        Public Property AcceptSlash As Boolean
        ''' <summary>Switch grouping (-abc); only value arguments are declared, so nothing uses it.</summary>
        Public Property AllowShortSwitchGrouping As Boolean

        Private ReadOnly m_Arguments As New List(Of KeyValuePair(Of Arguments.ValueArgumentAttribute, Action(Of Object)))

        ''' <summary>
        ''' Collects the fields and properties of target (public or not, inherited too) that carry a
        ''' ValueArgument attribute.
        ''' </summary>
        Public Sub ExtractArgumentAttributes(target As Object)
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim t As Type = target.GetType()
            While t IsNot Nothing
                For Each f As FieldInfo In t.GetFields(flags Or BindingFlags.DeclaredOnly)
                    Dim fi As FieldInfo = f
                    For Each a As Arguments.ValueArgumentAttribute In f.GetCustomAttributes(GetType(Arguments.ValueArgumentAttribute), False)
                        a.ValueType = If(a.ValueType, fi.FieldType)
                        m_Arguments.Add(New KeyValuePair(Of Arguments.ValueArgumentAttribute, Action(Of Object))(a, Sub(v) fi.SetValue(target, v)))
                    Next
                Next
                For Each p As PropertyInfo In t.GetProperties(flags Or BindingFlags.DeclaredOnly)
                    Dim pi As PropertyInfo = p
                    For Each a As Arguments.ValueArgumentAttribute In p.GetCustomAttributes(GetType(Arguments.ValueArgumentAttribute), False)
                        a.ValueType = If(a.ValueType, pi.PropertyType)
                        m_Arguments.Add(New KeyValuePair(Of Arguments.ValueArgumentAttribute, Action(Of Object))(a, Sub(v) pi.SetValue(target, v, Nothing)))
                    Next
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>
        ''' Throws CommandLineException on an unknown argument, a missing value, a value that does
        ''' not convert, or a missing Optional:=False argument.
        ''' </summary>
        Public Sub ParseCommandLine(args As String())
            Dim seen As New HashSet(Of Arguments.ValueArgumentAttribute)
            Dim i As Integer = 0
            While i < args.Length
                Dim token As String = args(i)
                Dim name As String = Nothing
                If token.StartsWith("--") AndAlso AcceptHyphen Then
                    name = token.Substring(2)
                ElseIf token.StartsWith("-") AndAlso AcceptHyphen Then
                    name = token.Substring(1)
                ElseIf token.StartsWith("/") AndAlso AcceptSlash Then
                    name = token.Substring(1)
                Else
                    Throw New CommandLineException("Unexpected argument: " & token)
                End If
                Dim value As String = Nothing
                Dim eq As Integer = name.IndexOf("="c)
                If AcceptEqualSignSyntaxForValueArguments AndAlso eq > 0 Then
                    value = name.Substring(eq + 1)
                    name = name.Substring(0, eq)
                End If
                Dim cmp As StringComparison = If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
                Dim found = m_Arguments.FirstOrDefault(Function(kv) String.Equals(kv.Key.LongName, name, cmp) OrElse
                                                           (name.Length = 1 AndAlso String.Equals(kv.Key.ShortName.ToString(), name, cmp)))
                If found.Key Is Nothing Then Throw New CommandLineException("Unknown argument: " & token)
                If value Is Nothing Then
                    i += 1
                    If i >= args.Length Then Throw New CommandLineException("No value given for " & token)
                    value = args(i)
                End If
                Try
                    found.Value.Invoke(Convert.ChangeType(value, found.Key.ValueType, Globalization.CultureInfo.InvariantCulture))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                    Throw New CommandLineException("Bad value for " & token & ": " & value, ex)
                End Try
                seen.Add(found.Key)
                i += 1
            End While
            For Each kv In m_Arguments
                If Not kv.Key.Optional AndAlso Not seen.Contains(kv.Key) Then Throw New CommandLineException("Missing argument --" & kv.Key.LongName)
            Next
        End Sub
    End Class

    Public Class CommandLineException
        Inherits Exception
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Namespace Arguments
        ''' <summary>A named argument that takes a value: -s value, --LongName value or /LongName=value.</summary>
        <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
        Public Class ValueArgumentAttribute
            Inherits Attribute
            Public Sub New(type As Type, shortName As Char)
                ValueType = type
                Me.ShortName = shortName
            End Sub
            Public Property ValueType As Type
            Public Property ShortName As Char
            Public Property LongName As String
            Public Property Description As String
            Public Property [Optional] As Boolean = True
        End Class
    End Namespace

End Namespace
