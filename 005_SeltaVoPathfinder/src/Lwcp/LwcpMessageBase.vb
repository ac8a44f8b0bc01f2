' Gives protocol messages a shared shape, "Operation ObjectPath properties system-items" followed
' by CRLF, along with the helpers that build and parse that text. The Operation and ObjectPath
' setters raise dirty flags that invalidate the cached message text and the two cached path
' splits. ToMessageString and GetEnumeratedObjectPath rebuild those caches only when needed.
' ParseMultiple splits incoming text on CRLF and keeps unfinished lines in a ParsingLeftover
' across calls while encapsulation markers are unbalanced. It hands each complete message to
' Parse, which separates operation, path and a property list split on spaces and commas outside
' quoted, encapsulated or bracketed regions. The two modules at the end add name lookup over
' message objects and properties.
Imports System.Text
Imports System.Reflection
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwcp
Public MustInherit Class LwcpMessageBase
    Implements ILwcpMessage


#Region "Private Fields"
    ''' <summary>
    ''' These flags are raised in the constructor and by every ObjectPath change.
    ''' GetEnumeratedObjectPath clears the flag for the variant it has just parsed.
    ''' </summary>
    Protected m_EnumeratedObjectPathCache_InclSep_Dirty As Boolean
    Protected m_EnumeratedObjectPathCache_ExclSep_Dirty As Boolean

    ''' <summary>
    ''' Both caches start as Nothing. Because the dirty flags start True and OrElse short-circuits,
    ''' Count is read only after a parse has stored a list.
    ''' </summary>
    Protected m_EnumeratedObjectPathCache_InclSep As IList(Of String)
    Protected m_EnumeratedObjectPathCache_ExclSep As IList(Of String)


#End Region


    Public Sub New()

        ' These assignments go through the property setters; the cache flags are then set
        ' explicitly, so both caches rebuild on first use.
        Operation = String.Empty
        ObjectPath = String.Empty
        m_EnumeratedObjectPathCache_ExclSep_Dirty = True
        m_EnumeratedObjectPathCache_InclSep_Dirty = True
        m_MessageText = String.Empty
        m_MessageText_IsDirty = True

    End Sub

    ''' <summary>
    ''' Derived classes supply PropertyList and SystemItemList. Parse calls Add on both and
    ''' ToMessageString reads Count on both, so they must be non-null lists that accept additions.
    ''' </summary>
    Public MustOverride ReadOnly Property PropertyList As IList(Of String) Implements ILwcpMessage.PropertyList

    Public MustOverride ReadOnly Property SystemItemList As IList(Of ILwcpMessageSystemItem) Implements ILwcpMessage.SystemItemList

#Region "Public Functions"


    Protected m_Operation As String
    Public Property Operation As String Implements ILwcpMessage.Operation

        Get
            Return m_Operation
        End Get
        Set(ByVal value As String)
            ' Only a real change raises the text-cache flag, so assigning the same operation again
            ' keeps the cached text.
            If (Not m_Operation = value) Then
                m_Operation = value
                m_MessageText_IsDirty = True
            End If
        End Set

    End Property

    Protected m_ObjectPath As String
    Public Overridable Property ObjectPath As String Implements ILwcpMessage.ObjectPath

        Get
            Return m_ObjectPath
        End Get
        Set(ByVal value As String)

            Dim changed As Boolean = False
            ' Assigning any different path, including Nothing to a value, invalidates the cached
            ' text and both path splits. String.Equals is ordinal and case-sensitive, so a change
            ' in case also counts.
            If (Me.m_ObjectPath Is Nothing AndAlso value IsNot Nothing) Then
                changed = True
            ElseIf (Not String.Equals(m_ObjectPath, value)) Then
                changed = True
            End If

            If (changed) Then

                m_ObjectPath = value
                m_EnumeratedObjectPathCache_ExclSep_Dirty = True
                m_EnumeratedObjectPathCache_InclSep_Dirty = True
                m_MessageText_IsDirty = True

            End If

        End Set

    End Property


    ''' <summary>
    ''' Breaks the ObjectPath of an ILwcpMessage into its respective object IDs and separators and returns them in a string array.
    ''' </summary>
    Public Function GetEnumeratedObjectPath(Optional ByVal includeSeparators As Boolean = True) As IList(Of String) Implements ILwcpMessage.GetEnumeratedObjectPath
        ' The shared overload it calls reads and fills this instance's cache for the requested
        ' variant.
        Return GetEnumeratedObjectPath(Me, includeSeparators)
    End Function

#End Region 'Public Functions

    ''' <summary>Returns the message text without the end of message marker.</summary>
    Public Overrides Function ToString() As String
        ' The text comes from the shared ToMessageString with includeEOM False, so it shares the
        ' same cache.
        Return ToString(Me)
    End Function

    Public Function ToMessageString() As String Implements ILwcpMessage.ToMessageString
        Return ToMessageString(Me, True)
    End Function



    <System.Diagnostics.DebuggerStepThrough()>
    Public Shared Function GetObjectSeparator() As Char
        ' "." separates objects within a path, and "#" separates a type name from its id. For
        ' example, "BASE_MOD#M1.BUT#3" has two objects.
        Return "."c
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Shared Function GetIdSeparator() As Char
        Return "#"c
    End Function

    Public Shared Function GetEndofMessageString() As String
        ' CRLF marks the end of a message. ToMessageString removes exactly two characters to drop
        ' it, and ParseMultiple splits input on it, so changing this marker affects both.
        Return vbCrLf
    End Function

    ''' <summary>
    ''' Breaks the ObjectPath of an ILwcpMessage into its respective object IDs and separators and returns them in a string array.
    ''' </summary>
    Public Shared Function GetEnumeratedObjectPath(ByRef source As LwcpMessageBase,
                                                   Optional ByVal includeSeparators As Boolean = True) As IList(Of String)
        Dim shouldParse As Boolean
        Dim result As IList(Of String) = Nothing

        shouldParse = False
        If (includeSeparators) Then

            ' An empty cached list, as produced by an empty path, is parsed again on every call.
            If (source.m_EnumeratedObjectPathCache_InclSep_Dirty OrElse
                source.m_EnumeratedObjectPathCache_InclSep.Count = 0) Then

                shouldParse = True
            End If
        Else
            If (source.m_EnumeratedObjectPathCache_ExclSep_Dirty OrElse
                source.m_EnumeratedObjectPathCache_ExclSep.Count = 0) Then

                shouldParse = True
            End If
        End If

        If (shouldParse) Then
            ' Parsing always uses GetObjectSeparator, even though the string overload accepts
            ' another separator.
            result = GetEnumeratedObjectPath(source.ObjectPath, includeSeparators, GetObjectSeparator)
            If (includeSeparators) Then
                ' The list stored in the cache is the same instance returned to the caller, so a
                ' caller that modifies the result also modifies the cache.
                source.m_EnumeratedObjectPathCache_InclSep = result
                source.m_EnumeratedObjectPathCache_InclSep_Dirty = False
            Else
                source.m_EnumeratedObjectPathCache_ExclSep = result
                source.m_EnumeratedObjectPathCache_ExclSep_Dirty = False
            End If
        Else
            If (includeSeparators) Then
                result = source.m_EnumeratedObjectPathCache_InclSep
            Else
                result = source.m_EnumeratedObjectPathCache_ExclSep
            End If
        End If
        Return result

    End Function

    Public Shared Function GetEnumeratedObjectPath(ByRef source As String,
                                                     Optional includeSeparators As Boolean = True,
                                                     Optional objectSeparator As Char = "."c) As IList(Of String)

        ' Any "[" sends the path to the bracket-aware splitter, so separators inside a bracketed
        ' name do not split it.
        If (source.Contains("[")) Then 'implies that this is an anonymous namespace.
            Return GetEnumeratedObjectPathHasBrackets(source, includeSeparators, objectSeparator)
        End If

        ' RemoveEmptyEntries drops empty segments, so "A..B" gives "A","B" and a leading separator
        ' disappears.
        Dim result As List(Of String) = source.Split({objectSeparator}, StringSplitOptions.RemoveEmptyEntries).ToList

        If (includeSeparators) Then
            ' Separators are inserted from the end so that earlier indexes stay valid. For
            ' example, ["A#1","B#2"] becomes ["A#1",".","B#2"] after one insert at index 1.
            For i = result.Count To 1 Step -1 'Include the separators in the list.
                If (i > 1) Then
                    result.Insert(i - 1, CStr(objectSeparator))
                End If
            Next
            ' A trailing separator is kept as the last element, but a leading one was already lost
            ' in the split.
            If (source.EndsWith(CStr(objectSeparator))) Then
                result.Add(CStr(objectSeparator))
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' This splitter merges consecutive segments until their counts of "[" and "]" balance, then
    ''' emits the merged text as one element.
    ''' </summary>
    Private Shared Function GetEnumeratedObjectPathHasBrackets(ByRef source As String,
                                                               Optional includeSeparators As Boolean = True,
                                                               Optional objectSeparator As Char = "."c) As IList(Of String)

        'create and return enumerated object path for possible brackets
        Dim objPath As String
        Dim isInAnonNamespace As Boolean
        Dim enumeratedParts() As String
        Dim bracketLeftCount As Integer
        Dim bracketRightCount As Integer
        Dim bracketedPath As StringBuilder

        Dim result As New List(Of String)

        enumeratedParts = source.Split({objectSeparator}, StringSplitOptions.RemoveEmptyEntries)

        bracketLeftCount = 0
        bracketRightCount = 0
        bracketedPath = New StringBuilder

        For Each objPath In enumeratedParts

            ' The counts accumulate across segments, so a name split over several segments only
            ' balances at the segment holding its last "]".
            bracketLeftCount = bracketLeftCount + CountInstances(objPath, "["c)
            bracketRightCount = bracketRightCount + CountInstances(objPath, "]"c)

            ' For example, "A.[x.y].B" splits into "A","[x","y]","B". "A" balances and is added.
            ' "[x" is buffered. "y]" balances and is appended, giving "[x", the SapMessage
            ' separator and "y]" as one element. "B" is then added.
            If (bracketLeftCount = bracketRightCount) Then 'Found what appears to be a complete object.

                If (isInAnonNamespace) Then
                    bracketedPath.Append(objPath)
                    result.Add(bracketedPath.ToString)
                    bracketedPath.Clear()
                Else
                    result.Add(objPath)
                End If

                ' A separator follows every emitted element; the trailing one is removed after the
                ' loop unless the source itself ended with a separator.
                If (includeSeparators) Then
                    result.Add(CStr(objectSeparator))
                End If

                'reset all the properties.
                bracketLeftCount = 0
                bracketRightCount = 0
                isInAnonNamespace = False

            Else 'This is part of what is determined to be a multi-part object name.

                bracketedPath.Append(objPath)
                ' Buffered segments are rejoined with SapMessage.GetObjectSeparator, not the
                ' objectSeparator argument.
                bracketedPath.Append(SapMessage.GetObjectSeparator)
                isInAnonNamespace = True

            End If

        Next

        ' Segments still buffered when the loop ends, because their brackets never balanced, are
        ' not added to the result.
        If (includeSeparators AndAlso (Not source.EndsWith(CStr(objectSeparator))) AndAlso result.Count > 0) Then
            result.RemoveAt(result.Count - 1)
        End If


        Return result

    End Function

    ''' <summary>
    ''' This shared form shares the message's text cache with ToMessageString and returns the text
    ''' without the CRLF.
    ''' </summary>
    Public Shared Overloads Function ToString(ByRef source As LwcpMessageBase) As String
        Return ToMessageString(source, False)
    End Function

    Public Shared Function ToMessageString(ByRef source As LwcpMessageBase, Optional includeEOM As Boolean = True) As String

        ' Only the Operation and ObjectPath setters raise this flag. Changes made only to
        ' PropertyList or SystemItemList are not seen until one of those setters changes a value.
        If (source.m_MessageText_IsDirty OrElse
            source.m_MessageText = String.Empty) Then

            ' For example, Operation "SET", path "BUT#3" and properties "a=1","b=2" build "SET
            ' BUT#3 a=1, b=2" plus CRLF. Properties are joined with ", " and system items with a
            ' single space, using their ToString.
            Dim sb As New StringBuilder

            'Build the message
            sb.Append(source.Operation)
            sb.Append(" ")
            sb.Append(source.ObjectPath)

            If (source.PropertyList.Count > 0) Then
                sb.Append(" ")
                sb.Append(String.Join(", ", source.PropertyList))
            End If

            If (source.SystemItemList.Count > 0) Then
                sb.Append(" ")
                sb.Append(String.Join(" ", source.SystemItemList))
            End If
            sb.Append(GetEndofMessageString)

            source.m_MessageText = sb.ToString

            source.m_MessageText_IsDirty = False

            If (Not includeEOM) Then
                ' Removing two characters drops the CRLF end marker that is always stored in the
                ' cached text.
                Return source.m_MessageText.Substring(0, source.m_MessageText.Length - 2)
            Else
                Return source.m_MessageText
            End If

        Else

            If (Not includeEOM) Then
                Return source.m_MessageText.Substring(0, source.m_MessageText.Length - 2)
            Else
                Return source.m_MessageText
            End If

        End If


    End Function


    ''' <summary>
    ''' When the caller passes its own leftOver, any unfinished message stays in it after the call
    ''' and is completed by the next call's text. Without one, a new buffer is created and partial
    ''' data is lost when the call returns.
    ''' </summary>
    Public Shared Function ParseMultiple(Of T As {ILwcpMessage, New})(ByVal messages As String, Optional ByRef leftOver As ParsingLeftover = Nothing) As List(Of T)
        If (leftOver Is Nothing) Then
            leftOver = New ParsingLeftover()
        End If

        Dim result = New List(Of T)
        ' Splitting with StringSplitOptions.None keeps empty elements, so text ending in CRLF
        ' yields an empty final element. isLast records that the input ended on a complete line.
        Dim lines As String() = messages.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim max As Integer = lines.Length
        Dim cnt As Integer = 0

        Dim begEncapPointers As New List(Of Integer)
        Dim endEncapPointers As New List(Of Integer)
        Dim isLast As Boolean = messages.EndsWith(vbCrLf)

        For Each line In lines

            cnt += 1

            begEncapPointers.Clear()
            endEncapPointers.Clear()

            ' Marker positions are offset by CurrentLength before AddLine runs, which makes them
            ' positions within the whole buffered text, including earlier lines and earlier calls.
            begEncapPointers = line.GetInstancePositions(LwcpMessageProperty.BeginEncap, True, "<", ">")
            endEncapPointers = line.GetInstancePositions(LwcpMessageProperty.EndEncap, True, "<", ">")

            For Each ptr In begEncapPointers
                leftOver.BeginEncapsPointers.Add(ptr + leftOver.CurrentLength)
            Next
            For Each ptr In endEncapPointers
                leftOver.EndEncapsPointers.Add(ptr + leftOver.CurrentLength)
            Next

            ' On the final element, an empty remainder after a trailing CRLF is skipped. A
            ' non-empty remainder without CRLF is stored as incomplete, so the next AddLine
            ' appends to it.
            If (cnt = lines.Length) Then
                If (isLast) Then
                    If (Not line.IsNullOrEmpty) Then
                        leftOver.AddLine(line, True)
                    End If
                Else
                    leftOver.AddLine(line, False)
                End If
            Else
                leftOver.AddLine(line, True)
            End If

            Dim isEncapOk As Boolean = False
            Dim isEncapBad As Boolean = False

            Dim shouldContinue As Boolean
            ' Equal counts mean every begin marker is closed. More ends than begins, or an illegal
            ' nesting, discards the whole buffer. Otherwise the message is still open and lines
            ' keep accumulating.
            If (leftOver.BeginEncapsPointers.Count = leftOver.EndEncapsPointers.Count) Then
                shouldContinue = False
            ElseIf (leftOver.EndEncapsPointers.Count > leftOver.BeginEncapsPointers.Count) Then
                sm_Logger.Log(NLog.LogLevel.Error, "Bad Encapsulation:" + leftOver.ToString)
                leftOver.Clear()
                shouldContinue = False
                isEncapBad = True
            Else
                If (IsBadEncapsulation(leftOver.BeginEncapsPointers, leftOver.EndEncapsPointers)) Then
                    sm_Logger.Log(NLog.LogLevel.Error, "Bad Encapsulation:" + leftOver.ToString)
                    leftOver.Clear()
                    shouldContinue = False
                    isEncapBad = True
                Else
                    shouldContinue = True
                End If
            End If


            ' A balanced buffer is parsed unless it is the unfinished last line. For example, "GET
            ' A#1" CRLF "SET B" parses "GET A#1" and leaves "SET B" in leftOver.
            If (Not shouldContinue AndAlso Not isEncapBad) Then 'Need more to complete placeholders or wait for last line before assuming there is no more data coming.
                If (cnt = max AndAlso Not isLast) Then
                    isEncapOk = False
                Else
                    isEncapOk = True
                End If
            End If

            If (isEncapOk) Then
                ' Parse returns Nothing for text with fewer than two words, such as the empty
                ' buffer after a trailing CRLF, and that result is skipped. The buffer is cleared
                ' either way.
                Dim msg = Parse(Of T)(leftOver.ToString)
                If (msg IsNot Nothing) Then
                    result.Add(msg)
                End If
                leftOver.Clear()
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Called only while begins outnumber ends. For each begin except the last, a following begin
    ''' that starts before this begin's matching end is rejected. For example, begins [0,20] with
    ''' ends [30] is bad, because 20 is less than 30. Begins [0,20] with ends [10] is not bad and
    ''' waits for more data.
    ''' </summary>
    Public Shared Function IsBadEncapsulation(ByRef beginPointers As List(Of Integer), ByRef endPointers As List(Of Integer)) As Boolean
        Dim result = False
        'Bad encapsulation would be: <begincommand <a><endcommand <begincommand <d> > <b>
        'Last endcommand succesfully closes out <c> but does not take into account that the first encapsulation should have been closed by a second endcommand before it.
        'Therefore it will trail the actual working endCommand by which the next beginCommand follows, to close it.

        Dim lastBegin As Integer = beginPointers.Count - 1
        For x As Integer = 0 To lastBegin
            If (endPointers.Count > x AndAlso lastBegin > x AndAlso beginPointers(x + 1) < endPointers(x)) Then
                result = True
                sm_Logger.Log(NLog.LogLevel.Error, "Found illegal nested encapsulation")
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The text is split into at most three parts: operation, path, and the rest as one string.
    ''' Runs of spaces count as one, so "SET  BUT#3 a=1 b=2" gives "SET","BUT#3","a=1 b=2". With
    ''' fewer than two parts, the default of T is returned.
    ''' </summary>
    Public Shared Function Parse(Of T As {ILwcpMessage, New})(ByVal messageText As String) As T

        Dim result As T = Nothing
        Dim lang As String() = messageText.Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)

        If (lang.Length > 1) Then

            Dim propList As List(Of String)
            Dim msg As T

            msg = Activator.CreateInstance(Of T)
            ' Trim also removes the CRLF that ParseMultiple's buffer carries at the end of the
            ' text.
            msg.Operation = lang(0).Trim
            msg.ObjectPath = lang(1).Trim

            ' A path that begins with "$" is stored as a system item, and the path is left empty.
            If (msg.ObjectPath.StartsWith("$")) Then
                msg.SystemItemList.Add(LwcpMessageSystemItem.Parse(msg.ObjectPath.Trim))
                msg.ObjectPath = ""
            End If
            If (lang.Length = 3) Then
                propList = ParsePropertyListAll(lang(2))
                ' Each property piece is trimmed and routed by its first character: "$" pieces
                ' become system items, and the rest become plain properties.
                For Each prop In propList
                    If (prop.StartsWith("$")) Then
                        msg.SystemItemList.Add(LwcpMessageSystemItem.Parse(prop.Trim))
                    Else
                        msg.PropertyList.Add(prop.Trim)
                    End If

                Next
            End If

            Return msg

        End If

        Return result

    End Function

    ''' <summary>
    ''' Enclosed regions come from quotes, encapsulation markers and brackets. Space and comma
    ''' positions inside any of them are dropped, and the text is cut at the positions that remain.
    ''' With no cut points, the whole string is returned as one property.
    ''' </summary>
    Private Shared Function ParsePropertyListAll(data As String) As List(Of String)
        Dim result As New List(Of String)
        Dim spacePointers As New List(Of Integer)
        Dim possibleEnclosureInstances = GetQuotedRegionPointers(data)
        possibleEnclosureInstances.AddRange(GetEncapsRegionPointers(data))
        possibleEnclosureInstances.AddRange(GetBracketedRegionPointers(data))
        spacePointers = data.GetInstancePositions({" "c, ","c})

        spacePointers = PruneSpaceOrCommaPointersInRegions(spacePointers, possibleEnclosureInstances)

        If (spacePointers.Count > 0) Then
            result = data.SplitOnIndexes(spacePointers, True, False)
        Else
            result.Add(data)
        End If

        Return result

    End Function


    Private Shared Function PruneSpaceOrCommaPointersInRegions(spacePointers As List(Of Integer), enclosingRegions As List(Of KeyValuePair(Of Integer, Integer))) As List(Of Integer)
        Dim goodList As New List(Of Integer) 'Return a new list so we aren't altering the one being enumerated on.

        For Each space As Integer In spacePointers
            Dim isEnclosed As Boolean = False
            For Each enclosingRegion In enclosingRegions
                ' The comparisons are strict, so a position equal to a region's start or end is
                ' not treated as enclosed.
                If (space > enclosingRegion.Key And space < enclosingRegion.Value) Then
                    isEnclosed = True
                    Exit For
                End If
            Next
            If (Not isEnclosed) Then
                goodList.Add(space)
            End If
        Next

        Return goodList

    End Function


    ''' <summary>
    ''' Unescaped quotes toggle between open and closed, and each open-close pair becomes a region.
    ''' A quote preceded by one backslash is ignored, while one preceded by two backslashes counts.
    ''' In a="x\"y", quotes sit at 2, 5 and 7; the quote at 5 is skipped, which gives region (2,7).
    ''' An unmatched final quote adds no region.
    ''' </summary>
    Private Shared Function GetQuotedRegionPointers(ByRef data As String) As List(Of KeyValuePair(Of Integer, Integer))

        Dim result As New List(Of KeyValuePair(Of Integer, Integer))
        Dim quotes As List(Of Integer) = data.GetInstancePositions("""", True, "", "")
        Dim beginQuotedRegion As Integer = -1
        Dim endQuotedRegion As Integer = -1

        Dim quotedRegion As Boolean = False
        For Each quoteIndex In quotes
            Dim skipMe As Boolean = False
            If (quoteIndex > 0) Then
                If (data.Substring(quoteIndex - 1, 1) = "\") Then
                    If (quoteIndex > 1) Then
                        If (data.Substring(quoteIndex - 2, 1) = "\") Then
                        Else
                            skipMe = True
                        End If
                    Else
                        skipMe = True
                    End If
                End If
            End If

            If (Not skipMe) Then
                quotedRegion = Not quotedRegion
                If (quotedRegion) Then
                    beginQuotedRegion = quoteIndex
                Else
                    endQuotedRegion = quoteIndex
                    If (beginQuotedRegion > -1 AndAlso endQuotedRegion > -1 AndAlso endQuotedRegion > beginQuotedRegion) Then
                        result.Add(New KeyValuePair(Of Integer, Integer)(beginQuotedRegion, endQuotedRegion))
                    End If
                    endQuotedRegion = -1
                    beginQuotedRegion = -1
                End If
            End If

        Next

        Return result

    End Function

    Private Shared Function GetEncapsRegionPointers(ByRef data As String) As List(Of KeyValuePair(Of Integer, Integer))

        Dim result As New List(Of KeyValuePair(Of Integer, Integer))


        Dim beginEncaps As List(Of Integer) = data.GetInstancePositions(LwcpMessageProperty.BeginEncap, True, "<", ">")
        Dim endEncaps As List(Of Integer) = data.GetInstancePositions(LwcpMessageProperty.EndEncap, True, "<", ">")

        ' The i-th begin marker is paired with the i-th end marker by position order. When the
        ' counts differ or are zero, no encapsulation regions are returned, so nothing is
        ' protected from splitting.
        If (beginEncaps.Count > 0 AndAlso
            beginEncaps.Count = endEncaps.Count) Then

            For i = 0 To beginEncaps.Count - 1
                result.Add(New KeyValuePair(Of Integer, Integer)(beginEncaps(i), endEncaps(i)))
            Next

        End If

        Return result

    End Function

    Private Shared Function GetBracketedRegionPointers(ByRef data As String) As List(Of KeyValuePair(Of Integer, Integer))

        Dim result As New List(Of KeyValuePair(Of Integer, Integer))

        Dim beginBrackets As List(Of Integer) = data.GetInstancePositions("[", True, "", "")
        Dim endBrackets As List(Of Integer) = data.GetInstancePositions("]", True, "", "")

        ' Brackets are paired by order, not by nesting, so "[a[b]]" gives the pairs (0,4) and
        ' (2,5). If the counts of "[" and "]" differ, no regions are returned.
        If (beginBrackets.Count > 0 AndAlso
            beginBrackets.Count = endBrackets.Count) Then

            For i = 0 To beginBrackets.Count - 1
                result.Add(New KeyValuePair(Of Integer, Integer)(beginBrackets(i), endBrackets(i)))
            Next

        End If

        Return result

    End Function

#Region "Geerators"


    ''' <summary>
    ''' This logger receives the encapsulation errors reported by ParseMultiple and
    ''' IsBadEncapsulation.
    ''' </summary>
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwcpMessageBase).FullName)

#End Region

#Region "Cached Computations"

    ''' <summary>
    ''' The cached text always ends with the CRLF marker; it is rebuilt when the flag is raised or
    ''' the text is empty.
    ''' </summary>
    Protected m_MessageText As String
    Protected m_MessageText_IsDirty As Boolean

#End Region

End Class

#Region "Utility Classes"
''' <summary>
''' Holds the text and marker positions that ParseMultiple carries between lines and between calls
''' until a complete message can be parsed. Positions in the two pointer lists are measured from the
''' start of the buffered text.
''' </summary>
Public Class ParsingLeftover

    ''' <summary>
    ''' This counts every character added since the last Clear, including CRLFs that AddLine
    ''' appends, and ParseMultiple uses it as the offset for new marker positions.
    ''' </summary>
    Private m_CurrentLength As Integer
    Private m_LeftoverLines As List(Of String)
    ''' <summary>
    ''' False means the last stored entry is an unfinished line, so the next AddLine joins onto it
    ''' instead of adding a new entry.
    ''' </summary>
    Private m_LastLineEnded As Boolean
    Private m_BeginEncapsPointers As List(Of Integer)
    Private m_EndEncapsPointers As List(Of Integer)

    Public ReadOnly Property LeftoverLines As List(Of String)
        Get
            Return m_LeftoverLines
        End Get
    End Property

    Public Property LastLineEnded As Boolean
        Get
            Return m_LastLineEnded
        End Get
        Set(value As Boolean)
            m_LastLineEnded = value
        End Set
    End Property

    Public ReadOnly Property BeginEncapsPointers As List(Of Integer)
        Get
            Return m_BeginEncapsPointers
        End Get
    End Property

    Public ReadOnly Property EndEncapsPointers As List(Of Integer)
        Get
            Return m_EndEncapsPointers
        End Get
    End Property

    Public ReadOnly Property CurrentLength As Integer
        Get
            Return m_CurrentLength
        End Get
    End Property

    Public Sub New()
        m_LeftoverLines = New List(Of String)
        m_BeginEncapsPointers = New List(Of Integer)
        m_EndEncapsPointers = New List(Of Integer)
        m_CurrentLength = 0
        m_LastLineEnded = False
    End Sub

    Public Sub Clear()
        LeftoverLines.Clear()
        BeginEncapsPointers.Clear()
        EndEncapsPointers.Clear()
        ' After Clear the next line always starts a new entry, because the empty list also fails
        ' the Count check in AddLine.
        LastLineEnded = True
        m_CurrentLength = 0
    End Sub

    ''' <summary>
    ''' A complete line gets CRLF appended when it lacks one. For example, AddLine("SET B", False)
    ''' followed by AddLine("UT#3", True) leaves one entry, "SET BUT#3" plus CRLF, with
    ''' CurrentLength 11.
    ''' </summary>
    Public Sub AddLine(line As String, isComplete As Boolean)
        Dim totalLine As String
        Dim lastLine As String
        If (isComplete AndAlso
            Not line.EndsWith(vbCrLf)) Then
            totalLine = line & vbCrLf
        Else
            totalLine = line
        End If

        m_CurrentLength += totalLine.Length
        If (Me.LeftoverLines.Count > 0 AndAlso
            Not LastLineEnded) Then
            lastLine = Me.LeftoverLines.Last
            Me.LeftoverLines.RemoveAt(Me.LeftoverLines.Count - 1)
            lastLine += totalLine
            Me.LeftoverLines.Add(lastLine)
        Else
            Me.LeftoverLines.Add(totalLine)
        End If
        LastLineEnded = isComplete

    End Sub

    ''' <summary>
    ''' The copy gets new lists holding the same elements, so adding to or clearing the copy's lists
    ''' leaves this instance unchanged.
    ''' </summary>
    Public Function ShallowCopy() As ParsingLeftover
        Dim result As New ParsingLeftover
        result.LeftoverLines.AddRange(Me.LeftoverLines)
        result.BeginEncapsPointers.AddRange(Me.BeginEncapsPointers)
        result.EndEncapsPointers.AddRange(Me.EndEncapsPointers)
        result.m_CurrentLength = Me.m_CurrentLength
        result.LastLineEnded = Me.LastLineEnded
        Return result
    End Function

    Public Overrides Function ToString() As String
        ' Entries are joined with no separator because each complete entry already ends in CRLF.
        Return String.Join("", Me.LeftoverLines)
    End Function
End Class
#End Region

Public Module IEnumerableOfILwcpMessageObjectExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetChildByName(list As IEnumerable(Of ILwcpMessageObject), objectFullName As String) As ILwcpMessageObject
        Dim result As ILwcpMessageObject = Nothing
        Dim childName As String

        For Each obj In list
            childName = obj.FullName.ToString
            If (String.Equals(childName, objectFullName, StringComparison.OrdinalIgnoreCase)) Then
                result = obj
                Exit For
            End If
        Next

        Return result
    End Function
End Module

Public Module IEnumerableOfILwcpMessagePropertyExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPropertyByName(list As IEnumerable(Of ILwcpMessageProperty), propertyName As String) As ILwcpMessageProperty
        Dim result As ILwcpMessageProperty = Nothing
        Dim childName As String

        For Each prop In list
            childName = prop.Name
            If (String.Equals(childName, propertyName, StringComparison.OrdinalIgnoreCase)) Then
                result = prop
                Exit For
            End If
        Next

        Return result
    End Function
End Module

End Namespace
