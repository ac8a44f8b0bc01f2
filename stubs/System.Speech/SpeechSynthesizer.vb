' Stand-in for System.Speech.Synthesis (absent from Mono), with only the members that
' SA_AudioPlay and SA_AudioPlayConfig call. The voices are those of Debian's espeak-ng, and
' speaking runs espeak-ng. There is no sound device here, so the speech is written to a
' temporary WAV file in place of the audio device and then removed.
Imports System.Collections.ObjectModel

Namespace System.Speech.Synthesis

    Public Class VoiceInfo
        Friend strLanguage As String
        Private strName As String

        Friend Sub New(ByVal name As String, ByVal language As String)
            strName = name
            strLanguage = language
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return strName
            End Get
        End Property
    End Class

    Public Class InstalledVoice
        Private prvtVoiceInfo As VoiceInfo

        Friend Sub New(ByVal info As VoiceInfo)
            prvtVoiceInfo = info
        End Sub

        Public ReadOnly Property VoiceInfo() As VoiceInfo
            Get
                Return prvtVoiceInfo
            End Get
        End Property
    End Class

    Public Class SpeechSynthesizer
        Implements IDisposable
        Private prvtVoice As VoiceInfo

        ''' <summary>
        ''' One voice per line of "espeak-ng --voices": the name is its VoiceName column, the
        ''' language column selects it for espeak-ng.
        ''' </summary>
        Public Function GetInstalledVoices() As ReadOnlyCollection(Of InstalledVoice)
            Dim lstVoices As New List(Of InstalledVoice)
            Dim strLines() As String = Split(RunEspeak("--voices", Nothing), vbLf)
            For I As Integer = 1 To strLines.Length - 1
                Dim strFields() As String = strLines(I).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If strFields.Length >= 4 Then
                    lstVoices.Add(New InstalledVoice(New VoiceInfo(strFields(3), strFields(1))))
                End If
            Next
            Return lstVoices.AsReadOnly
        End Function

        Public Sub SelectVoice(ByVal name As String)
            For Each oneVoice As InstalledVoice In GetInstalledVoices()
                If oneVoice.VoiceInfo.Name = name Then
                    prvtVoice = oneVoice.VoiceInfo
                    Exit Sub
                End If
            Next
            Throw New ArgumentException("Cannot set voice. No matching voice is installed - " & name)
        End Sub

        ''' <summary>
        ''' Returns when espeak-ng has rendered the whole text.
        ''' </summary>
        Public Sub Speak(ByVal textToSpeak As String)
            Dim strWave As String = IO.Path.GetTempFileName
            Try
                Dim strArgs As String = "--stdin -w """ & strWave & """"
                If prvtVoice IsNot Nothing Then
                    strArgs = "-v " & prvtVoice.strLanguage & " " & strArgs
                End If
                RunEspeak(strArgs, textToSpeak)
            Finally
                IO.File.Delete(strWave)
            End Try
        End Sub

        Private Function RunEspeak(ByVal strArgs As String, ByVal strInput As String) As String
            Dim psi As New ProcessStartInfo("espeak-ng", strArgs)
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Using proc As Process = Process.Start(psi)
                proc.StandardInput.Write(strInput)
                proc.StandardInput.Close()
                Dim strErr As Threading.Tasks.Task(Of String) = proc.StandardError.ReadToEndAsync
                Dim strOut As String = proc.StandardOutput.ReadToEnd
                proc.WaitForExit()
                If proc.ExitCode <> 0 Then
                    Throw New InvalidOperationException("espeak-ng failed - " & strErr.Result)
                End If
                Return strOut
            End Using
        End Function

        ''' <summary>
        ''' Each call runs espeak-ng to its end, so nothing stays open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
