' Models one name=value pair of an LWCP message and holds the text rules for it. Parse splits raw
' text at the first equals sign. ToString writes a pair back, quoting or escaping the value, or
' wrapping it with Encap when it contains line breaks; Unencap reverses that wrapping.
' ConvertStringToObject turns a value string into one of the types GetConvertableTypes lists,
' mostly through the TryConvert helpers. Those helpers first pass the text through CleanString,
' which removes one pair of surrounding quotes and trims.
Imports SeltaVo.Pathfinder.Io

Namespace Lwcp
    <DebuggerDisplay("{ToString}")> _
    Public Class LwcpMessageProperty
        Implements ILwcpMessageProperty

        Public Property Name As String Implements ILwcpMessageProperty.Name

        Public Property Value As String Implements ILwcpMessageProperty.Value

        ''' <summary>
        ''' Both markers are shared and settable, and Encap, Unencap and RemoveHeadAndTailEncap all
        ''' read their current values, so the writing and reading sides must use the same values.
        ''' </summary>
        Public Shared Property BeginEncap As String = "%BeginEncap%"
        Public Shared Property EndEncap As String = "%EndEncap%"

        Public Sub New()
            Name = String.Empty
            Value = String.Empty
        End Sub

        Public Sub New(ByVal name As String, ByVal value As String)
            Me.New()
            Me.Name = If(name, String.Empty)
            Me.Value = If(value, String.Empty)
        End Sub

        Public Overrides Function ToString() As String
            Return LwcpMessageProperty.ToString(Me)
        End Function

        Public Shared Function Parse(ByVal source As String) As LwcpMessageProperty
            Return Parse(Of LwcpMessageProperty)(source)
        End Function

        ''' <summary>
        ''' Only the first equals sign splits the text: Gain=a=b gives name Gain and value a=b. Text
        ''' with no equals sign becomes a name with an empty value. Quotes and spaces are kept as
        ''' they are.
        ''' </summary>
        Public Shared Function Parse(Of T As {New, ILwcpMessageProperty})(ByVal source As String) As T
            Dim out = New T
            Dim foundEquals As Boolean = False
            out.Name = String.Empty
            out.Value = String.Empty
            Dim chr As Char
            For i As Integer = 0 To source.Length - 1
                chr = source(i)
                If chr = "=" AndAlso Not foundEquals Then
                    foundEquals = True
                Else
                    If foundEquals Then
                        out.Value += chr
                    Else
                        out.Name += chr
                    End If
                End If
            Next
            Return out
        End Function

        Public Shared Overloads Function ToString(ByVal source As ILwcpMessageProperty, Optional ByVal showEmptyValues As Boolean = False) As String
            Dim propertyString As String
            Dim needsQuotes As Boolean
            Dim outstr As String = source.Name
            needsQuotes = CheckForQuoteRequire(outstr)
            ' A value that is empty or only whitespace writes just the name, or name= when
            ' showEmptyValues is set.
            If Not source.Value.Trim = String.Empty Then
                propertyString = source.Value
                ' A name ending in text or uri forces a quoted value. For any other name, one
                ' leading and one trailing quote are removed, each independently.
                If needsQuotes Then
                    If Not propertyString.StartsWith("""") OrElse Not propertyString.EndsWith("""") Then
                        propertyString = """" & propertyString & """"
                    End If
                Else
                    'This doesnt need quotes
                    'so we will remove them if it has them
                    If propertyString.StartsWith("""") Then
                        propertyString = propertyString.Substring(1)
                    End If
                    If propertyString.EndsWith("""") Then
                        propertyString = propertyString.Substring(0, propertyString.Length - 1)
                    End If
                End If

                ' A value containing CR or LF is wrapped in the Encap markers instead of being
                ' escaped or quoted.
                If propertyString.Contains(ControlChars.Cr) OrElse propertyString.Contains(ControlChars.Lf) Then
                    propertyString = Encap(propertyString)
                Else
                    ' The placeholder keeps quotes that are already escaped from being escaped a
                    ' second time, so after these three replacements each quote is escaped exactly
                    ' once.
                    propertyString = propertyString.Replace("\""", "<EXTENDEDESCAPEDQUOTE>")
                    propertyString = propertyString.Replace("""", "\""")
                    propertyString = propertyString.Replace("<EXTENDEDESCAPEDQUOTE>", "\""")

                    ' These steps turn the escaped outer quotes back into plain ones. For example,
                    ' DisplayText with the value say "hi" is first wrapped to "say "hi"", then
                    ' escaped to \"say \"hi\"\", then trimmed here to "say \"hi\"". The result is
                    ' DisplayText="say \"hi\"".
                    If propertyString.StartsWith("\""") Then
                        propertyString = propertyString.Substring(1)
                    End If

                    If propertyString.EndsWith("\""") Then
                        propertyString = propertyString.Substring(0, propertyString.Length - 2) & """"
                    End If

                    ' An unquoted value that holds = or a space is quoted so it stays a single
                    ' token; for example, Level with the value a b is written as Level="a b".
                    If Not propertyString.StartsWith("""") AndAlso Not propertyString.EndsWith("""") Then
                        If propertyString.Contains("=") OrElse propertyString.Contains(" ") Then
                            propertyString = """" & propertyString & """"
                        End If
                    End If
                End If

                outstr += "="
                outstr += propertyString
            Else
                If showEmptyValues Then
                    outstr += "="
                End If
            End If
            Return outstr
        End Function

        ''' <summary>
        ''' Name endings are matched without regard to case, so LabelText, ImageUri and a bare uri
        ''' all qualify.
        ''' </summary>
        Private Shared Function CheckForQuoteRequire(ByVal propName As String) As Boolean
            Dim needsQuotes As Boolean = False
            If propName.EndsWith("text", StringComparison.OrdinalIgnoreCase) OrElse _
               propName.EndsWith("uri", StringComparison.OrdinalIgnoreCase) Then
                needsQuotes = True
            End If
            Return needsQuotes
        End Function

        ''' <summary>
        ''' Reverses Encap: strips the outer markers, then turns each bracketed marker back into a
        ''' bare one.
        ''' </summary>
        Public Shared Function Unencap(ByVal value As String) As String
            Dim out As String
            out = RemoveHeadAndTailEncap(value)
            out = out.Replace("<" & BeginEncap & ">", BeginEncap)
            out = out.Replace("<" & EndEncap & ">", EndEncap)
            Return out
        End Function

        ''' <summary>
        ''' Any outer markers already present are removed first, so for a value without inner
        ''' markers, encapsulating twice gives the same result as once. Inner markers are bracketed
        ''' so Unencap does not take them for the outer pair. For example, a, CR LF, b becomes
        ''' %BeginEncap%, then a, CR LF, b, then %EndEncap%.
        ''' </summary>
        Public Shared Function Encap(ByVal value As String) As String
            Dim out As String
            out = RemoveHeadAndTailEncap(value)
            out = out.Replace(BeginEncap, "<" & BeginEncap & ">")
            out = out.Replace(EndEncap, "<" & EndEncap & ">")
            out = String.Format("{0}{1}{2}", BeginEncap, out, EndEncap)
            Return out
        End Function

        ''' <summary>
        ''' The markers are stripped only when both are present, compared without regard to case.
        ''' The kept length is the total length minus both marker lengths, so
        ''' %BeginEncap%x%EndEncap% (23 characters) yields x, taken from offset 12 with length 1.
        ''' </summary>
        Private Shared Function RemoveHeadAndTailEncap(ByVal value As String) As String
            Dim out As String = value
            If value.StartsWith(BeginEncap, StringComparison.OrdinalIgnoreCase) AndAlso
                value.EndsWith(EndEncap, StringComparison.OrdinalIgnoreCase) Then
                out = out.Substring(BeginEncap.Length, out.Length - (BeginEncap.Length + EndEncap.Length))
            End If
            Return out
        End Function

        ''' <summary>
        ''' Builds a fresh list on each call, naming the types ConvertStringToObject has a case for.
        ''' Integer and Int32 are the same type, as are Long and Int64, so those entries repeat.
        ''' </summary>
        Public Shared Function GetConvertableTypes() As List(Of Type)
            Dim types As New List(Of Type)

            types.Add(GetType(Boolean))
            types.Add(GetType(Integer))
            types.Add(GetType(Int16))
            types.Add(GetType(Int32))
            types.Add(GetType(Int64))
            types.Add(GetType(Long))
            types.Add(GetType(String))
            types.Add(GetType(Uri))
            types.Add(GetType(PathIO))
            types.Add(GetType(Double))
            types.Add(GetType(Single))
            types.Add(GetType(DateTimeOffset))
            types.Add(GetType(Sap2.SapMessage))
            types.Add(GetType(Sap2.SapMessageAsSapObject))
            types.Add(GetType(Guid))

            Return types
        End Function

        ''' <summary>
        ''' Select Case True takes the first case whose type test holds, and each test checks for
        ''' the exact type. A Nullable or derived type, any unlisted type, and any value that fails
        ''' to parse all give Nothing.
        ''' </summary>
        Public Shared Function ConvertStringToObject(ByVal objectValue As String, ByVal objectType As Type, Optional ByVal noDateTimeShift As Boolean = False) As Object
            Dim objectValue2 As Object = Nothing
            Select Case True
                Case objectType Is GetType(Boolean)
                    Dim tmp As Boolean
                    If LwcpMessageProperty.TryConvertStringToBoolean(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                ' Integer and Int32 are the same type, so an Int32 request stops at this case and
                ' its text is cleaned before parsing.
                Case objectType Is GetType(Integer)
                    Dim tmp As Integer
                    If LwcpMessageProperty.TryConvertStringToInteger(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                ' Int16 parses the raw text without CleanString, so a quoted value gives
                ' Nothing here.
                Case objectType Is GetType(Int16)
                    Dim tmp As Int16
                    If Int16.TryParse(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                Case objectType Is GetType(Int32)
                    Dim tmp As Int32
                    If Int32.TryParse(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                Case objectType Is GetType(Int64)
                    Dim tmp As Int64
                    If LwcpMessageProperty.TryConvertStringToLong(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                Case objectType Is GetType(Long)
                    Dim tmp As Long
                    If LwcpMessageProperty.TryConvertStringToLong(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                ' Strings are returned as received, with their quotes and spaces kept.
                Case objectType Is GetType(String)
                    objectValue2 = objectValue
                Case objectType Is GetType(Uri)
                    Dim tmp As Uri = Nothing
                    If LwcpMessageProperty.TryConvertStringToUri(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                ' The pre-built PathIO only fills the ByRef slot; if parsing fails, Nothing is
                ' returned instead.
                Case objectType Is GetType(PathIO)
                    Dim pathIOTmp As New PathIO
                    If LwcpMessageProperty.TryConvertStringToPathIo(objectValue, pathIOTmp) Then
                        objectValue2 = pathIOTmp
                    End If
                Case objectType Is GetType(Double)
                    Dim tmp As Double
                    If LwcpMessageProperty.TryConvertStringToDouble(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                Case objectType Is GetType(Single)
                    Dim tmp As Single
                    If LwcpMessageProperty.TryConvertStringToSingle(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
                Case objectType Is GetType(DateTimeOffset)
                    Dim tmp As DateTimeOffset
                    If LwcpMessageProperty.TryConvertStringToDateTimeOffset(objectValue, tmp, noDateTimeShift) Then
                        objectValue2 = tmp
                    End If
                ' Both SAP message cases hand the parser the trimmed text ending in CR LF.
                Case objectType Is GetType(Sap2.SapMessage)
                    If objectValue.Trim.EndsWith(New String(ControlChars.CrLf)) Then
                        objectValue2 = Sap2.SapMessage.Parse(objectValue.Trim)
                    Else
                        objectValue2 = Sap2.SapMessage.Parse(objectValue.Trim & New String(ControlChars.CrLf))
                    End If
                Case objectType Is GetType(Sap2.SapMessageAsSapObject)
                    If objectValue.Trim.EndsWith(New String(ControlChars.CrLf)) Then
                        objectValue2 = Sap2.SapMessageAsSapObject.Parse(objectValue.Trim)
                    Else
                        objectValue2 = Sap2.SapMessageAsSapObject.Parse(objectValue.Trim & New String(ControlChars.CrLf))
                    End If
                ' Malformed or missing text gives Nothing here.
                Case objectType Is GetType(Guid)
                    Dim tmp As Guid
                    If Guid.TryParse(objectValue, tmp) Then
                        objectValue2 = tmp
                    End If
            End Select
            Return objectValue2
        End Function

        ''' <summary>
        ''' Accepts t, true and 1, or f, false and 0, in any case after cleaning, so a quoted "True"
        ''' gives True. Any other text returns False and leaves booleanValue untouched.
        ''' </summary>
        Public Shared Function TryConvertStringToBoolean(ByVal value As String, ByRef booleanValue As Boolean) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            Select Case cleanValue.ToLower
                Case "t", "true", "1"
                    out = True
                    booleanValue = True
                Case "f", "false", "0"
                    out = True
                    booleanValue = False
            End Select
            Return out
        End Function

        ''' <summary>
        ''' Unlike the Boolean helper, the numeric helpers pass their output straight to TryParse,
        ''' which sets it to 0 when parsing fails.
        ''' </summary>
        Public Shared Function TryConvertStringToInteger(ByVal value As String, ByRef integerValue As Integer) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If Integer.TryParse(cleanValue, integerValue) Then
                out = True
            End If
            Return out
        End Function

        ''' <summary>
        ''' Single and Double parse with the current culture's number format, so the accepted
        ''' decimal separator depends on the machine's settings.
        ''' </summary>
        Public Shared Function TryConvertStringToSingle(ByVal value As String, ByRef singleValue As Single) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If Single.TryParse(cleanValue, singleValue) Then
                out = True
            End If
            Return out
        End Function

        Public Shared Function TryConvertStringToLong(ByVal value As String, ByRef longValue As Long) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If Long.TryParse(cleanValue, longValue) Then
                out = True
            End If
            Return out
        End Function

        ''' <summary>
        ''' When parsing fails, Uri.TryCreate sets uriValue to Nothing.
        ''' </summary>
        Public Shared Function TryConvertStringToUri(ByVal value As String, ByRef uriValue As Uri) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If Uri.TryCreate(cleanValue, UriKind.RelativeOrAbsolute, uriValue) Then
                out = True
            End If
            Return out
        End Function

        Public Shared Function TryConvertStringToPathIo(ByVal value As String, ByRef pathIoValue As PathIO) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If PathIO.TryParse(cleanValue, pathIoValue) Then
                out = True
            End If
            Return out
        End Function

        Public Shared Function TryConvertStringToDouble(ByVal value As String, ByRef doubleValue As Double) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            If Double.TryParse(cleanValue, doubleValue) Then
                out = True
            End If
            Return out
        End Function

        Public Shared Function TryConvertStringToDateTimeOffset(ByVal value As String, ByRef dateTimeOffsetValue As DateTimeOffset, Optional ByVal noDateTimeShift As Boolean = False) As Boolean
            Dim out As Boolean = False
            Dim cleanValue As String = CleanString(value)
            Dim timeOffset As New DateTimeOffset
            Dim parseOk As Boolean
            ' noDateTimeShift only chooses the second argument passed to
            ' SapMessage.TryParseDateTime: False when it is set, True otherwise. The output is
            ' written only when parsing succeeds.
            If noDateTimeShift Then
                parseOk = Sap2.SapMessage.TryParseDateTime(cleanValue, False, False, timeOffset)
            Else
                parseOk = Sap2.SapMessage.TryParseDateTime(cleanValue, True, False, timeOffset)
            End If
            If parseOk Then
                out = True
                dateTimeOffsetValue = timeOffset
            End If
            Return out
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string. Quotes are removed only when the string is longer than
        ''' one character and both starts and ends with a quote, and trimming comes afterwards. So "
        ''' 5 " in quotes gives 5, while a quoted value with spaces outside the quotes keeps its
        ''' quotes.
        ''' </summary>
        Public Shared Function CleanString(ByVal value As String) As String
            Dim out As String
            If value Is Nothing Then
                out = String.Empty
            Else
                out = value
            End If
            'remove quotes if string is quoted
            If out.Length > 1 AndAlso out.StartsWith("""") AndAlso out.EndsWith("""") Then
                out = out.Remove(0, 1)
                out = out.Remove(out.Length - 1, 1)
            End If
            out = out.Trim
            Return out
        End Function

    End Class

End Namespace
