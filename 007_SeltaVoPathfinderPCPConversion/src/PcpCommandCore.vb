' Builds and reads PCP messages, each made of a two-byte header (bytes 2,2), a one-character
' command code, three four-digit hex IDs (router, source, destination), optional data and a
' two-byte trailer (bytes 3,3). ParseMessage splits a received buffer on the trailer, passes each
' piece to ParseSingleMessage and hands back any incomplete tail, which the caller must put in
' front of the next buffer. ToString produces the wire form and ToLoggingString a readable form
' with control sequences named. Instance fields are guarded by one ReaderWriterLockSlim per
' object, and the shared marker strings are set once in the shared constructor.
Imports System
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Imports System.Collections.Generic

Public Class PcpCommandCore
    Private m_ThreadLocker As System.Threading.ReaderWriterLockSlim
    Private m_Command As Integer
    Private m_RouterId As Integer
    Private m_SourceId As Integer
    Private m_DestinationId As Integer
    Private m_Data As String

    ''' <summary>
    ''' These markers are writable public shared fields, so changing one alters framing checks,
    ''' formatting and log output for every instance.
    ''' </summary>
    Public Shared sm_NullBayXY As String
    Public Shared sm_NullXY As String
    Public Shared sm_LoginBreaker As String
    Public Shared sm_End255 As String
    Public Shared sm_EOE As String
    Public Shared sm_CHR252 As String
    Public Shared sm_VBNullChar As String
    Public Shared sm_VbCrLf As String
    Public Shared sm_VbTab As String
    Public Shared sm_THeader As String
    Public Shared sm_TTailer As String

    Private Shared sm_Logger As NLog.Logger
    ''' <summary>
    ''' These are zero-based character offsets: header at 0-1, command at 2, router ID at 3-6,
    ''' source ID at 7-10, destination ID at 11-14 and data from 15.
    ''' </summary>
    Private Const sm_CommandPosition As Integer = 2
    Private Const sm_RouterIdPosition As Integer = 3
    Private Const sm_SourceIdPosition As Integer = 7
    Private Const sm_DestinationIdPosition As Integer = 11
    Private Const sm_DataBlockPosition As Integer = 15
    Private Const sm_4HexLength = 4

    ''' <summary>
    ''' Reply codes under the names the routers use; the values are those of PcpServerToClientCommands.
    ''' </summary>
    Public Enum Commands
        RouterColumnNamesList = PcpServerToClientCommands.hdrSToC_PatchColNames
        RouterNameList = PcpServerToClientCommands.hdrSToC_PatchNames
        RouterLocationDetails = PcpServerToClientCommands.hdrSToC_PointLocationData
    End Enum

    Public ReadOnly Property THeader As String
        Get
            Return PcpCommand.sm_THeader
        End Get
    End Property
    Public ReadOnly Property TTailer As String
        Get
            Return PcpCommand.sm_TTailer
        End Get
    End Property

    ''' <summary>
    ''' Each marker is built from one to three ASCII control bytes; the framing checks and the log
    ''' replacements rely on these exact values.
    ''' </summary>
    Shared Sub New()
        Dim encoder As New ASCIIEncoding
        sm_Logger = NLog.LogManager.GetLogger(GetType(PcpCommand).FullName)
        sm_THeader = encoder.GetString(New Byte() {2, 2})
        sm_TTailer = encoder.GetString(New Byte() {3, 3})
        sm_NullBayXY = "000000000000"
        sm_NullXY = "00000000"
        '' If you updated these values be sure to update the Pathfinder_Emulator_byte_array.txt file in trunk\production\pcp\tests and trunk\production\pcp\Instruction_Parser_Dll\tests

        sm_LoginBreaker = encoder.GetString(New Byte() {30, 30})
        sm_End255 = encoder.GetString(New Byte() {31})
        sm_EOE = encoder.GetString(New Byte() {30, 31, 30})
        sm_CHR252 = encoder.GetString(New Byte() {29})

        sm_VBNullChar = encoder.GetString(New Byte() {0})
        sm_VbCrLf = encoder.GetString(New Byte() {13, 10})
        sm_VbTab = encoder.GetString(New Byte() {10})
    End Sub

    Public Sub New()
        '' Create a new lock
        m_ThreadLocker = New System.Threading.ReaderWriterLockSlim()

        ' A timeout of -1 waits without limit, so the lock is normally always taken; the chained
        ' constructors each take and release it separately in turn.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            ' If I don't get a lock I don't know what else to do with the object.
            m_Command = 0
            m_RouterId = 0
            m_SourceId = 0
            m_DestinationId = 0

            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    Public Sub New(ByVal command As Integer)
        Me.New()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Command = command
            m_ThreadLocker.ExitWriteLock()
        End If

    End Sub
    Public Sub New(ByVal command As Integer, ByVal data As String)
        Me.New(command)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_Data = data
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub
    Public Sub New(ByVal command As Integer, ByVal routerId As Integer, ByVal sourceId As Integer, ByVal destinationId As Integer, ByVal data As String)
        Me.New(command, data)
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_RouterId = routerId
            m_SourceId = sourceId
            m_DestinationId = destinationId
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Each getter returns 0, or String.Empty for Data, only if the read lock cannot be taken; with
    ''' the -1 timeout it waits instead.
    ''' </summary>
    Public Property Command() As Integer
        Get
            Dim result As Integer = 0

            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_Command
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get
        Set(ByVal value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Command = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Public Property RouterId() As Integer
        Get
            Dim result As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_RouterId
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get
        Set(ByVal value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_RouterId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Public Property SourceId() As Integer
        Get
            Dim result As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_SourceId
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get
        Set(ByVal value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_SourceId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Public Property DestinationId() As Integer
        Get
            Dim result As Integer = 0
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_DestinationId
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get
        Set(ByVal value As Integer)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_DestinationId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    Public Property Data() As String
        Get
            Dim result As String = String.Empty
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                result = m_Data
                m_ThreadLocker.ExitReadLock()
            End If

            Return result
        End Get
        Set(ByVal value As String)
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_Data = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    ''' <summary>
    ''' 15 characters of header, command and IDs plus the two trailer characters gives 17, which is
    ''' a complete message with no data.
    ''' </summary>
    Public Shared ReadOnly Property MinLength() As Integer
        Get
            ' At this point data is optional.  Everything else says changes both client & emulator 
            Return (sm_DataBlockPosition + 2)
        End Get
    End Property
    ''' <summary>
    ''' Only the first character counts: its ASCII byte value is cast directly to the enum, even
    ''' when it is not a defined member, and ASCIIEncoding turns any non-ASCII character into 63
    ''' ('?').
    ''' </summary>
    Private Shared Function ParseClientToServerCommand(ByVal command As String) As PcpClientToServerCommands
        Dim enc As New ASCIIEncoding
        Dim result As PcpClientToServerCommands = PcpClientToServerCommands.hdrCToS_None
        Dim bytes() As Byte = enc.GetBytes(command)
        Dim intResult As Int16 = bytes(0)

        result = CType(intResult, PcpClientToServerCommands)
        Return result
    End Function
    ''' <summary>
    ''' Returns Nothing unless the text is at least 17 characters and starts and ends with the
    ''' markers. An ID whose hex fails to parse is left at the constructor's 0.
    ''' </summary>
    Private Shared Function ParseSingleMessage(ByVal data As String) As PcpCommand
        Dim X As Int32
        Dim result As PcpCommand = Nothing
        If (data.Length >= MinLength()) AndAlso data.StartsWith(sm_THeader) AndAlso data.EndsWith(sm_TTailer) Then
            result = New PcpCommand()
            With result
                .Command = ParseClientToServerCommand(data.Substring(sm_CommandPosition, 1))
                If TryConvertFrom4Hex(data.Substring(sm_RouterIdPosition, 4), X) Then .RouterId = X
                If TryConvertFrom4Hex(data.Substring(sm_SourceIdPosition, 4), X) Then .SourceId = X
                If TryConvertFrom4Hex(data.Substring(sm_DestinationIdPosition, 4), X) Then .DestinationId = X
                ' Data is everything between offset 15 and the trailer; for a 20-character message
                ' that is 20 - 17 = 3 characters at offsets 15-17.
                If data.Length > MinLength() Then .Data = data.Substring(sm_DataBlockPosition, data.Length - MinLength())
            End With
        End If
        Return result
    End Function
    ''' <summary>
    ''' Split removes the trailers and RemoveEmptyEntries drops empty pieces such as those between
    ''' two trailers in a row.
    ''' </summary>
    Public Shared Function ParseMessage(ByVal data As String, ByRef leftOverData As String) As IList(Of PcpCommand)
        Dim result As IList(Of PcpCommand) = New List(Of PcpCommand)
        Dim hasCompleteLastMessage As Boolean = data.EndsWith(sm_TTailer)
        Dim eachMessage() As String = data.Split(New String() {sm_TTailer}, StringSplitOptions.RemoveEmptyEntries)
        Dim messageCount As Integer
        Dim singleMsg As PcpCommand
        ' With no trailer at the end, the last piece is incomplete. For "A<tt>BB" the pieces are
        ' "A" and "BB", the upper bound is 1, messageCount is 0 and "BB" becomes leftover. For
        ' "BB" alone, messageCount is -1, so "BB" is leftover and nothing is parsed. For empty
        ' input, the upper bound is -1 and messageCount is -2, so the leftover is empty.
        If Not hasCompleteLastMessage Then
            messageCount = eachMessage.GetUpperBound(0) - 1
            If messageCount > -2 Then
                leftOverData = eachMessage(messageCount + 1)
            Else
                leftOverData = String.Empty
            End If
        Else
            messageCount = eachMessage.GetUpperBound(0)
            leftOverData = String.Empty
        End If

        If messageCount >= 0 Then
            For idx As Integer = 0 To messageCount
                ' The trailer is appended again because Split removed it and ParseSingleMessage
                ' requires it; pieces that fail its checks are skipped silently.
                singleMsg = ParseSingleMessage(eachMessage(idx) & sm_TTailer)
                If singleMsg IsNot Nothing Then
                    result.Add(singleMsg)
                End If
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' Produces uppercase hex padded to at least four digits, e.g. 255 gives "00FF". Values above
    ''' 65535 give more digits (70000 gives "11170"), and negative values give eight digits, which
    ''' would shift every later field, so IDs must stay within 0 to 65535.
    ''' </summary>
    Public Shared Function ConvertTo4Hex(ByVal value As Integer) As String
        Dim result As String = value.ToString("X")

        If result.Length < 4 Then result = result.PadLeft(4, "0"c)
        Return result
    End Function
    ''' <summary>
    ''' HexNumber accepts plain hex digits with optional surrounding white space but no "0x" prefix,
    ''' e.g. "00FF" gives 255; the fixed culture keeps parsing independent of the machine's
    ''' settings.
    ''' </summary>
    Public Shared Function TryConvertFrom4Hex(ByVal hexValue As String, ByRef value As Integer) As Boolean
        Dim style As Globalization.NumberStyles = Globalization.NumberStyles.HexNumber
        Dim culture As New Globalization.CultureInfo("en-US")

        Return Integer.TryParse(hexValue, style, culture, value)
    End Function


    ''' <summary>
    ''' Boolean values appear in message data as the single letters "T" or "F".
    ''' </summary>
    Public Shared Function GetTorF(ByVal value As Boolean) As String
        Dim result As String
        If value = True Then
            result = "T"
        Else
            result = "F"
        End If
        Return result
    End Function

    Public Overrides Function ToString() As String
        Dim result As String = String.Empty

        If m_ThreadLocker.TryEnterReadLock(-1) Then
            Try
                ' The command is written as the single character whose code is m_Command;
                ' Convert.ToChar throws for values outside 0 to 65535, and the catch then logs the
                ' error and leaves the result empty.
                Dim commandValue As Char = Convert.ToChar(m_Command)
                Dim routerValue As String = ConvertTo4Hex(m_RouterId)
                Dim sourceValue As String = ConvertTo4Hex(m_SourceId)
                Dim destinationValue As String = ConvertTo4Hex(m_DestinationId)


                ' A Nothing m_Data is formatted as nothing, giving a 17-character message.
                result = String.Format("{0}{1}{2}{3}{4}{5}{6}", sm_THeader, commandValue, routerValue, sourceValue, destinationValue, m_Data, sm_TTailer)
            Catch e As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "PcpCommand_ToString Error:" & e.Message)
            End Try
            ' The read lock is released after the Try block, so it is freed whether formatting
            ' succeeds or fails.
            m_ThreadLocker.ExitReadLock()
        End If

        Return result
    End Function
    Public Shared Function ToLoggingString(ByVal command As PcpCommand, Optional ByVal boolClientToServer As Boolean = False) As String
        Dim Stringnewcommand As String

        Dim Client2serverCommands As PcpClientToServerCommands

        Dim Server2clientCommands As PcpServerToClientCommands

        Dim strDataMod As String

        Dim Hex4ID_Route As String

        Dim Hex4ID_Source As String

        Dim Hex4ID_Destination As String

        Dim result As String = String.Empty

        ' The direction flag selects which enum names the command; a value with no matching member
        ' prints as its number.
        If boolClientToServer Then
            Client2serverCommands = CType(command.Command, PcpClientToServerCommands)
            Stringnewcommand = String.Format("<{0}>", [Client2serverCommands].ToString())
        Else
            Server2clientCommands = CType(command.Command, PcpServerToClientCommands)
            Stringnewcommand = String.Format("<{0}>", [Server2clientCommands].ToString())
        End If

        result = String.Empty

        ' The IDs are read from the fields directly without the lock, while Data below goes
        ' through the locked property.
        Hex4ID_Route = ConvertTo4Hex([command].m_RouterId)
        Hex4ID_Source = ConvertTo4Hex([command].m_SourceId)
        Hex4ID_Destination = ConvertTo4Hex([command].m_DestinationId)

        If Not ([command].Data Is Nothing) Then
            strDataMod = [command].Data
            ' Order matters: the 30,30 pair is replaced before EOE (30,31,30), and EOE is replaced
            ' before End255 because EOE contains byte 31.
            strDataMod = strDataMod.Replace(sm_LoginBreaker, "<LoginBreaker>")
            strDataMod = strDataMod.Replace(sm_EOE, "<EOE>")
            strDataMod = strDataMod.Replace(sm_End255, "<End255>")
            strDataMod = strDataMod.Replace(sm_CHR252, "<CHR252>")
            strDataMod = strDataMod.Replace(sm_VBNullChar, "<Null>")
            ' CRLF is replaced before sm_VbTab, which holds byte 10, so a CR LF pair shows as
            ' <CRLF> and not as a bare CR followed by <Tab>.
            strDataMod = strDataMod.Replace(sm_VbCrLf, "<CRLF>")
            strDataMod = strDataMod.Replace(sm_VbTab, "<Tab>")
        Else

            strDataMod = String.Empty
        End If


        result = String.Format("{0}{1}{2}{3}{4}{5}{6}", "<THeader>", Stringnewcommand, Hex4ID_Route, Hex4ID_Source, Hex4ID_Destination, strDataMod, "<TTailer>")

        Return result
    End Function

End Class
