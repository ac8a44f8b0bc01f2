' Represents one message property as a name, an operator and a value, and converts it to and from
' text. ToString writes the name, the operator and the value escaped by EscapeValue. FromString
' splits text at the first operator character and restores the value through UnescapeValue. Values
' that contain line breaks, or are forced, use the Lwcp encapsulation; other values are quoted or
' left bare by the rules in EscapeValue.
Imports System.Text.RegularExpressions



Namespace Sap2
Public Structure SapMessageProperty

    ''' <summary>
    ''' Split treats these as alternatives, so whichever of =, &lt; or &gt; comes first ends the
    ''' name.
    ''' </summary>
    Private Shared sm_OperatorOptions As Char() = {"="c, "<"c, ">"c}

    Public Property Name() As String
        Get
            ' A default-constructed structure has Nothing fields, so both getters map Nothing to
            ' an empty string.
            Return If(Me.m_Name Is Nothing, System.String.Empty, Me.m_Name)
        End Get
        Set(ByVal Value As String)
            Me.m_Name = Value
        End Set
    End Property
    Private m_Name As String

    Public Property Value() As String
        Get
            Return If(Me.m_Value Is Nothing, System.String.Empty, Me.m_Value)
        End Get
        Set(ByVal Value As String)
            Me.m_Value = Value
        End Set
    End Property
    Private m_Value As String


    ''' <summary>
    ''' Matches any character other than an ASCII letter, digit, underscore or hyphen; one such
    ''' character makes a plain value need quoting.
    ''' </summary>
    Public Shared m_QuotableRegex As New Regex("[^a-zA-Z0-9_-]", RegexOptions.Compiled)
    Public Property _Operator() As String
        Get
            Return Me.m_Operator
        End Get
        Set(ByVal Value As String)
            Me.m_Operator = Value
        End Set
    End Property
    Private m_Operator As String


    Public Sub New(ByVal propertyName As String, ByVal propertyValue As String)
        If propertyName Is Nothing Then
            Me.m_Name = System.String.Empty
        Else
            Me.m_Name = propertyName
        End If

        If propertyValue Is Nothing Then
            Me.Value = System.String.Empty
        Else
            Me.Value = propertyValue
        End If

        _Operator = "="
    End Sub
    Public Sub New(ByVal propertyName As String, ByVal propertyValue As String, ByVal operatorText As String)
        Me.New(propertyName, propertyValue)
        Me._Operator = operatorText
    End Sub

    Public Overrides Function ToString() As String
        Return System.String.Format("{0}{1}{2}", Me.Name, Me._Operator, EscapeValue(Me.Value))
    End Function
    Public Overloads Function ToString(ByVal forceEncaps As Boolean) As String
        Return System.String.Format("{0}{1}{2}", Me.Name, Me._Operator, EscapeValue(Me.Value, forceEncaps))
    End Function

    Public Shared Function FromString(ByVal propertyData As String) As SapMessageProperty
        ' When propertyData is empty this default structure is returned: empty name and value, and
        ' an operator of Nothing.
        Dim property_object As New SapMessageProperty()
        If StringExtensions.IsNullOrEmpty(propertyData) = False Then

            Dim m = propertyData.Split(SapMessageProperty.sm_OperatorOptions, 2)
            Dim operator_text As String

            If m.Count = 2 Then
                ' The operator is the one character right after the name. For example, size<10
                ' splits into size and 10 and yields <. Only the first split point counts, so
                ' a=b=c gives the value b=c.
                operator_text = propertyData.Substring(m(0).Length, 1)
                property_object = New SapMessageProperty(m(0), UnescapeValue(m(1)), operator_text)
            ElseIf m.Count = 1 Then
                ' Text with no operator character, such as flag, becomes a property with an empty
                ' value and the default = operator.
                property_object = New SapMessageProperty(m(0), System.String.Empty)
            End If
        End If

        Return property_object

    End Function

    Public Shared Function Unencap(ByVal text As String) As String
        Return Lwcp.LwcpMessageProperty.Unencap(text)
    End Function

    Public Shared Function UnescapeValue(ByVal text As String) As String
        Dim unescaped As String = String.Empty

        ' Encapsulated text is recognised by the Lwcp begin and end markers, ignoring case, and
        ' unwrapped by Lwcp.
        If text.StartsWith(Lwcp.LwcpMessageProperty.BeginEncap, StringComparison.OrdinalIgnoreCase) AndAlso text.EndsWith(Lwcp.LwcpMessageProperty.EndEncap, StringComparison.OrdinalIgnoreCase) Then
            unescaped = Unencap(text)
        Else

            unescaped = text

            ' A bare pair of quotes is what EscapeValue writes for an empty value.
            If unescaped = """""" Then
                unescaped = String.Empty
            Else
                If unescaped.Length > 1 AndAlso unescaped.StartsWith("""") AndAlso unescaped.EndsWith("""") Then
                    unescaped = unescaped.Substring(1, unescaped.Length - 2)
                End If

                ' The placeholder keeps doubled backslashes apart from escaped quotes: after the
                ' outer quotes are stripped, a\\\"b becomes a, placeholder, \"b, then a,
                ' placeholder, "b, and finally a\"b.
                unescaped = unescaped.Replace("\\", "<ESCAPED__DOUBLE_SLASH>")
                unescaped = unescaped.Replace("\""", """")
                unescaped = unescaped.Replace("<ESCAPED__DOUBLE_SLASH>", "\")
            End If
        End If

        Return unescaped
    End Function

    Public Shared Function EscapeValue(ByVal text As String, Optional ByVal forceEncaps As Boolean = False) As String
        Dim escapedValue As String

        ' The checks run in this order, so a value with a line break is encapsulated even if it
        ' also contains quotes or brackets.
        If forceEncaps = True OrElse text.Contains(ControlChars.Cr) OrElse text.Contains(ControlChars.Lf) Then
            escapedValue = Lwcp.LwcpMessageProperty.Encap(text)
        Else

            If text.Contains(""""c) Then
                ' Backslashes and quotes are escaped here, e.g. a"b becomes "a\"b", which UnescapeValue turns
                ' back into a"b.
                escapedValue = ControlChars.Quote & text.Replace("\", "\\").Replace("""", "\""") & ControlChars.Quote
            ElseIf String.Equals(String.Empty, text) Then
                ' UnescapeValue maps these two quotes back to an empty string.
                escapedValue = ControlChars.Quote & ControlChars.Quote
            ElseIf text.StartsWith("[") AndAlso text.EndsWith("]") Then
                ' Bracketed values are written bare with their spaces removed, e.g. [1, 2] becomes
                ' [1,2]; reading does not restore the spaces.
                escapedValue = text.Replace(" ", String.Empty)
            Else

                ' For example, abc_1 stays bare, while a b or x/y is quoted, with any backslashes
                ' doubled first.
                If m_QuotableRegex.IsMatch(text) Then
                    escapedValue = text.Replace("\", "\\").Surround(ControlChars.Quote)
                Else
                    escapedValue = text
                End If
            End If
        End If

        Return escapedValue
    End Function

End Structure
End Namespace
