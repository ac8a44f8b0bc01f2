Namespace Lwrp
''' Presents a class which represents an LWRP command
''' strings can be used and applied to elements on the unit which support LWRP 
Public Class LwrpCommand

#Region " Constants & Statics "
    ''' <summary>
    ''' Comments on the ToString and ParseLine methods assume a command is always a space-separated
    ''' line: Command, SubCommands, Identifier, attributes, then one optional modifier.
    ''' </summary>
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(LwrpCommand).FullName)
    Public Shared sm_ERROR1000 As String = "ERROR 1000 bad command"

#End Region

#Region " Properties "
    ''' The command/Element to operate on (Root, LVL, SRC[1], GPO[2]...)
    ''' at a minimum all commands have at a command/element
    Public Property Command As String
    Public Property SubCommands As List(Of String)
    Public Property Identifier As String
    ''' All tthe values which are going to change
    ''' gain, mute etc....
    Public Property Attributes As Dictionary(Of String, String)
    ''' The string to use to modify any existing values
    ''' a value of "=X" is used to reset value to default/home state
    ''' a value of "=+X" is used to adjust the `source` value up an addtional `X`
    ''' a value of "=-X" is used to adjust the `source` value down `X` from the value provided
    Public Property Modifier As KeyValuePair(Of String, String)
#End Region

#Region " Constructors "
    ''' Builds an empty LwrpCommand Object
    Sub New()
        ' Every member starts non-null, so ToString and ParseLine can read SubCommands, Attributes
        ' and Modifier without checks.
        Me.Command = String.Empty
        Me.SubCommands = New List(Of String)
        Me.Identifier = String.Empty
        Me.Attributes = New Dictionary(Of String, String)
        ' An empty key with an empty value means "no modifier". ToString writes the modifier only
        ' when one of the two is non-empty.
        Me.Modifier = New KeyValuePair(Of String, String)(String.Empty, String.Empty)
    End Sub
#End Region

#Region " Methods "
    ''' Converts this object to a string
    Public Overrides Function ToString() As String
        Return ToString(Me)
    End Function
    ''' Splits the data provided via `splitter`, 
    ''' if a splitter is found then the left portion removes all quotes
    ''' if no `splitter` is found then the entire source is returned
    ''' with no changes, cleaning is left to parent.
    Private Shared Function SplitOnCharacter(source As String, splitter As Char) As KeyValuePair(Of String, String)
        ' Splits only at the first occurrence, so "a:b:c" gives ("a","b:c"). With no splitter the
        ' whole source becomes the key and the value is empty, so "MUTE" gives ("MUTE","").
        Dim myLeft As String = source
        Dim myRight As String = String.Empty
        If source.Contains(splitter) Then
            Dim myIndex = source.IndexOf(splitter)
            myLeft = source.Substring(0, myIndex)
            myRight = source.Substring(myIndex + 1)
        End If
        Return New KeyValuePair(Of String, String)(myLeft, myRight)
    End Function
#End Region

#Region " ? Expected Methods "
    ''' Determines if the next value MUST be a solo subcommand (having text and no ":" and no "=")
    ''' BRD" 7.a.2( If the argument is expected to be followed by a space separated faderLabel, such as ADI, any quotes must be removed from around the commandLevelObject and everything else left in the string must be taken as the title of the commandLevelObject, even if quotes are not used. Should the beginning quote be present but the ending quote not be present, output formattedErrorCode in response and stop. DONT PANIC - THIS CANNOT EXTEND TO ANY OTHER COMMANDS EXCEPT CFG!!!!
    ''' </summary>
    ''' <param name="command">The current command to work with</param>
    ''' <returns>True if this command requires a label for processing, false if a label is not requried</returns>
    ''' <remarks>This method will be replaced once we get more specifics as to how the lwrp parser should handle commands</remarks>
    Private Shared Function SeparateIdentifierExpected(command As String) As Boolean
        ' String.Equals is ordinal and case-sensitive, so a lowercase "src" from the wire is not
        ' recognised as needing an identifier.
        Dim myReturn As Boolean = False
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Dst) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Src) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Gpi) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Gpo) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Ich) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Och) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Mix) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Inp) Then myReturn = True
        Return myReturn
    End Function
    ''' Determines if the next value MUST be nameless attribute (Having no text/label before the ":" AND can have text after the ":")
    ''' BRD" 7.b.1) If the argument is expected to only be able to be a faderLevel, everything else left in the string must be taken as the faderLevel, even if quotes are not used.
    ''' BRD" 7.b.2) If the argument is expected to only be able to be a label, quotes must be removed from around the commandLevelObject if they exist and everything else left in the string must be taken as the title of the commandLevelObject, even if quotes are not used
    ''' </summary>
    ''' <param name="command">The command to check if a nameless attribute is required</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function NamelessAttributeExpected( _
                             command As String) As Boolean
        ' GPI and GPO are also in the identifier list, so "GPO 1 value" reads "1" as the
        ' identifier and "value" as a keyless attribute.
        Dim myReturn As Boolean = False
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Gpi) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Gpo) Then myReturn = True
        If Not myReturn AndAlso String.Equals(command, LwrpRoot.ElementNames.Lvl) Then myReturn = True
        Return myReturn
    End Function
    ''' Examines a command and determines if the next commands MUST be SubCommands
    ''' </summary>
    ''' <param name="command">The command to check for subcommand regirements</param>
    ''' <value>The string value to check against</value>
    ''' <returns>Returns true if a subcommand is required</returns>
    ''' <remarks></remarks>
    Private Shared Function SubCommandExpected(command As String) As Boolean
        ' Only CFG takes a subcommand, and ParseLine uses this only when the line has more than
        ' three parts.
        Return String.Equals(command, LwrpRoot.ElementNames.Cfg)
    End Function

#End Region

#Region " Join Methods "
    ''' <summary>
    ''' Combines a key and value as attributes to be shared with the consumer
    ''' </summary>
    ''' <param name="source">the source of the tweak</param>
    ''' <param name="separator">the separator to use</param>
    ''' <returns>A String Whic represents the attribute to be tweaked Ex "VAL:10" or "LABEL:label_text" </returns>
    ''' 
    Private Shared Function AttributeJoin(source As KeyValuePair(Of String, String), Optional ByVal separator As Char = ":"c) As String
        ' The separator is written only when both key and value are present. ("VAL","10") gives
        ' "VAL:10", ("","10") gives "10" so keyless attributes round-trip, and ("VAL","") gives
        ' "VAL". Both empty gives "", which ToString skips.
        Dim keyIsBlank = source.Key.IsNullOrEmpty
        Dim valueIsBlank = source.Value.IsNullOrEmpty
        Dim myReturn As String = String.Empty
        If Not keyIsBlank Then
            myReturn &= source.Key
        End If
        If Not keyIsBlank AndAlso Not valueIsBlank Then
            myReturn &= separator
        End If
        If Not valueIsBlank Then
            myReturn &= source.Value
        End If
        Return myReturn
    End Function
    ''' <summary>
    ''' Joins a modifier into a string
    ''' </summary>
    ''' <param name="source">The command to convert to a string</param>
    ''' <returns>the value of the modifier Ex: "VAL=+10"</returns>
    Private Shared Function ModifierJoin(source As KeyValuePair(Of String, String)) As String
        ' "=" is always written, so ("","+10") gives "=+10" and ("VAL","") gives "VAL=".
        Dim myReturn As String = String.Empty
        myReturn &= source.Key
        myReturn &= "="
        myReturn &= source.Value
        Return myReturn
    End Function
#End Region

#Region " Split Methods "
    ''' <summary>
    ''' splits attribute
    ''' </summary>
    ''' <param name="source">the Line to parse</param>
    ''' <returns>The parsed line</returns>
    ''' <remarks></remarks>
    Public Shared Function AttributeSplit(source As String) As KeyValuePair(Of String, String)
        Return SplitOnCharacter(source, ":"c)
    End Function
    ''' <summary>
    ''' split a modifier
    ''' </summary>
    ''' <param name="source">the items to splt</param>
    ''' <returns>The parsed line</returns>
    ''' <remarks></remarks>
    Public Shared Function ModifierSplit(source As String) As KeyValuePair(Of String, String)
        Return SplitOnCharacter(source, "="c)
    End Function
    ''' <summary>
    ''' Converts the base of the line from text to command by fully parsing the command
    ''' </summary>
    ''' <param name="source">the Command to Convert to text</param>
    ''' <returns>The base line</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ToString(source As LwrpCommand) As String
        Dim attributeText As String
        'Define the start of the line
        Dim myReturn As String = String.Empty
        ' This check is case-insensitive, while ParseLine's IP check is case-sensitive. IP
        ' attributes are joined with a space, so ("a","b") gives "a b", matching the token pairing
        ' in ParseLine.
        Dim isIP = source.Command.Equals(LwrpRoot.ElementNames.Ip, StringComparison.OrdinalIgnoreCase)
        ' Output order is command, subcommands, identifier, attributes, modifier. For example,
        ' Command "SRC", Identifier "1", Attributes {PSNM:x} and Modifier ("VAL","+10") give "SRC
        ' 1 PSNM:x VAL=+10".
        myReturn &= source.Command
        For Each subCommand In source.SubCommands
            myReturn &= " "
            myReturn &= subCommand
        Next
        If Not source.Identifier.IsNullOrEmpty Then
            myReturn &= " "
            myReturn &= source.Identifier
        End If
        'Add all the attributes
        For Each attribute In source.Attributes
            If isIP Then
                attributeText = AttributeJoin(attribute, " "c)
            Else
                attributeText = AttributeJoin(attribute)
            End If
            If Not attributeText.IsNullOrEmpty Then
                myReturn &= " "
                myReturn &= attributeText
            End If
        Next
        'Add the modifier if Any type of modification is needed
        Dim source_Modifier = source.Modifier 'This copys the data so the result of the if is the same result as if used here
        ' The modifier is written if either its key or its value is non-empty.
        If Not source_Modifier.Key.IsNullOrEmpty OrElse Not source.Modifier.Value.IsNullOrEmpty Then
            Dim modifierString = ModifierJoin(source.Modifier)
            If Not modifierString.IsNullOrEmpty Then
                myReturn &= " "
                myReturn &= modifierString
            End If
        End If
        Return myReturn
    End Function
    ''' <summary>
    ''' Splits An lwrp line into multiple pieces to be processed
    ''' This process removes all turnaries, By breaking on spaces it does not account for quotes spaces. quoted spaces should be either kept or removed based on the needs of the calling method.
    ''' </summary>
    ''' <param name="data">The string to split into its parts</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SplitLine(ByRef data As String) As List(Of String)
        Dim myReturn As New List(Of String)
        ' Splits on single spaces, then re-joins pieces until the running quote count is even, so
        ' quoted text stays one token with its quotes kept. For example, SRC 1 PSNM:"My Src" gives
        ' [SRC, 1, PSNM:"My Src"].
        Dim words = data.Split(" "c)
        Dim pending As String = String.Empty
        For Each word In words
            ' An empty store means a new token starts. Runs of spaces outside quotes therefore
            ' produce empty entries, which ParseLine skips.
            If pending.Equals(String.Empty) Then
                pending = word
            Else
                pending &= " " & word
            End If
            Dim quoteCount = pending.Count(Function(c) c = """")
            Dim quoteParity = (quoteCount Mod 2) 'Even(2,4,6..) should come back as 0, Odd(1,3,5..) should come back as 1
            If quoteParity = 0 Then
                ' Trim affects only the ends, so spaces inside quotes are preserved exactly.
                myReturn.Add(pending.Trim)
                pending = String.Empty
            End If
        Next
        ' Unbalanced quotes discard the whole line. The caller gets an empty list rather than
        ' Nothing, and ParseLine then returns Nothing.
        If pending <> String.Empty Then
            myReturn = New List(Of String)
            sm_Logger.Error("Throwing out a bad Lwrp CommandA: " & data)
        End If
        Return myReturn
    End Function
    ''' Shared/Common funtion to convert a string in referance form "GPO 1 LVL:10" to an LWRP Command Object
    ''' One Suposes that this would be located inside of LWRP_to_Sap_Converter, however that class assumes 
    ''' LWRP commmands which have already been filtered into "Manageable" Sets not raw lines from the 
    ''' transport layer
    ''' <param name="data">the line to Convert to an LWRP Command</param>
    ''' </summary>
    ''' <value>The LWRP line</value>
    ''' <returns>Returns An LwrpCommand if successfull or nothing if unsuccessfull</returns>
    ''' <remarks></remarks>
    Public Shared Function ParseLine(ByRef data As String) As LwrpCommand
        ' Returns Nothing for an empty or unbalanced line, for an identifier-taking element with
        ' no identifier, and for a duplicate attribute key.
        Dim myReturn As LwrpCommand = Nothing
        Dim parts As List(Of String) = SplitLine(data)
        parts.RemoveAll(Function(word) word.Length = 0)
        Dim myCurrentIndex = 0
        Dim myPrevValue As String = String.Empty
        Dim myHasError As Boolean = False
        If parts.Count > 0 Then
            'When we start This line by itself
            myReturn = New LwrpCommand
            myReturn.Command = parts.First
            'determine if the next thing has to be a subCommand, and next thing has to be an identifier, or nothing
            If SubCommandExpected(myReturn.Command) AndAlso parts.Count > 3 Then 'it has "ADD 1 LBL What Ever"
                If parts.Count > 3 Then
                    myReturn.SubCommands.Add(parts.Item(1))
                    myReturn.Identifier = parts.Item(2)
                    myCurrentIndex = 3
                Else
                    myReturn = Nothing
                End If
            ElseIf SeparateIdentifierExpected(myReturn.Command) Then
                If parts.Count > 1 Then
                    myReturn.Identifier = parts.Item(1)
                    myCurrentIndex = 2
                Else
                    myReturn = Nothing
                End If
            Else
                ' Every part after the command is read as an attribute or the modifier.
                myCurrentIndex = 1
            End If
        End If
        'now go through the rest of the commands
        'If we have success so far and there are more parts do this, else pass myReturn
        If myReturn IsNot Nothing AndAlso myCurrentIndex > 0 AndAlso parts.Count > myCurrentIndex Then
            'Add each item as a keyvalue pair, indexOf leverages 0 based indexing, which means the current indexes have to be shifted back one.
            'With these corrections minimal math will be needed inside the loop to avoid getting lost

            For index = myCurrentIndex To parts.Count - 1 'Cast to Zero Indexing

                Dim pending As String = parts.Item(index).Trim
                ' Skips the empty entries SplitLine produces from repeated spaces.
                If Not String.Equals(String.Empty, pending) Then
                    'IP is treated differently because it is alone in its style of attributes and of its need to use spaces.
                    If String.Equals(myReturn.Command, LwrpRoot.ElementNames.Ip) Then
                        'IP Specifically uses spaces as a seperation point between name and
                        If String.Equals(myPrevValue, String.Empty) Then
                            'This storage point becoems crosall point becomes the nameless atribute storage poing
                            myPrevValue = pending
                        Else
                            ' IP reads tokens in pairs, first the key and then the value, so "IP a
                            ' b c d" gives {a:b, c:d}. A trailing unpaired key is dropped without
                            ' error.
                            If TryAddAttribute(myReturn, myPrevValue, pending) Then
                                myPrevValue = String.Empty
                            Else
                                myHasError = True
                                Exit For
                            End If
                        End If
                    Else
                        ' "=" marks the modifier only when no quote precedes it. VAL=+10 gives
                        ' Modifier ("VAL","+10"), while PSNM:"a=b" stays an attribute. Each
                        ' modifier token overwrites the previous one, so only the last is kept.
                        Dim equalsIndex = pending.IndexOf("=")
                        Dim quoteIndex = pending.IndexOf("""")
                        If equalsIndex > -1 Then
                            'Contains a modifier Key and Value

                            'Determine if they are after the quotes, before the quotes, If no quotes exist then assume before the quotes...
                            If quoteIndex = -1 OrElse quoteIndex > equalsIndex Then
                                myReturn.Modifier = ModifierSplit(pending)
                                Continue For
                            End If
                        End If
                        ' For ordinary elements, PSNM:x gives ("PSNM","x"), and a token without
                        ' ":" becomes a key with an empty value.
                        Dim attributePair As KeyValuePair(Of String, String)
                        ' A leading ":" forces an empty key, so "10" becomes ("","10"). A second
                        ' keyless token on the same line collides on the empty key and rejects the
                        ' line.
                        If (NamelessAttributeExpected(myReturn.Command)) Then
                            'Converts Js Nameless Tweeking Atributes Into ":" Delimited By adding a ":" to the begining, This is safe since it has to be the first value in a key value pair
                            attributePair = AttributeSplit(":" & pending)
                        Else
                            'A regular attribute with a regular key and regular value(and OH THE DRAMA)
                            attributePair = AttributeSplit(pending)
                        End If
                        ' A duplicate key aborts parsing, so the whole command is discarded rather
                        ' than partly applied.
                        If TryAddAttribute(myReturn, attributePair.Key, attributePair.Value) Then
                        Else
                            myHasError = True
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        If myHasError Then
            sm_Logger.Error("Throwing out a bad Lwrp Command:" & data)
            myReturn = Nothing
        End If
        Return myReturn
    End Function

#End Region
#Region " Attribute Methods "
    ''' <summary>
    ''' Add a key valuePair to An LWRP Object
    ''' This method is safe to leverage while iterating thru the itempair its self
    ''' </summary>
    ''' <param name="command">A reference to the lwrp Command</param>
    ''' <param name="key">the key of the keyvalue pair</param>
    ''' <param name="value">The value of the Key value pair</param>
    ''' <returns>True if the pair was added successfully</returns>
    ''' <remarks></remarks>
    Public Shared Function TryAddAttribute(ByRef command As LwrpCommand,
                          key As String,
                          value As String) As Boolean
        ' An existing key returns False rather than being overwritten, and ParseLine treats that
        ' as a bad line.
        Dim myReturn As Boolean = False
        If Not command.Attributes.ContainsKey(key) Then
            ' Failures from Add become False, so the caller decides whether to drop the line.
            Try
                command.Attributes.Add(key, value)
                myReturn = True
            Catch ex As Exception
                'Supress exception because its more important that the parent line keep on processing
                myReturn = False
            End Try
        End If
        Return myReturn
    End Function
#End Region

End Class
End Namespace
