Imports System.ComponentModel

''' <summary>
''' Plays one file per call on a BackgroundWorker and raises PlaybackComplete with a status text. A
''' second PlayAudio while busy makes RunWorkerAsync throw InvalidOperationException.
''' </summary>
Class clsPlayer

    Private WithEvents BackWorker As New BackgroundWorker
    Private CallbackDelegate As [Delegate]
    ' Calls without a reply pass "" rather than vbNullString: Mono's marshalling of the ByVal
    ' String reply buffer fails on Nothing.
    Private Declare Ansi Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    Private Const PBALIAS As String = "SAAudioPlay"
    Public Event PlaybackComplete(ByRef sender As clsPlayer, ByVal strMessages As String)
    Private strMessages As String
    ''' <summary>
    ''' -1 means no subscriber has been assigned yet.
    ''' </summary>
    Private prvtCallingID As Long = -1
    Private prvtFileName As String

    Public ReadOnly Property FileName() As Object
        Get
            Return prvtFileName
        End Get
    End Property

    Public Property SubscriberID() As Long
        Get
            Return prvtCallingID
        End Get
        Set(ByVal value As Long)
            prvtCallingID = value
        End Set
    End Property

    ''' <summary>
    ''' The subscriber ID is kept so a PlaybackComplete handler can tell whose audio ended.
    ''' </summary>
    Public Sub PlayAudio(ByVal strFile As String, ByVal lngSubscriberID As Long)
        prvtCallingID = lngSubscriberID
        prvtFileName = strFile
        BackWorker.RunWorkerAsync(strFile)
    End Sub

    Private Function PlayWithProgress(ByVal strFile As String) As String
        Dim strRetMsg As String = Nothing
        Dim ThreadID As Long
        Dim playlength As Long
        Dim ProgressPos As Long
        Dim riValue As Long
        Dim strAlias As String
        Dim strMCI As String
        Dim strRet As String

        Try
            'a file name that holds a quote cannot be passed inside the quoted MCI argument
            If strFile Is Nothing OrElse strFile.IndexOf(""""c) >= 0 Then
                Return "Error playing audio - " & strFile
            End If
            ' Receives MCI status replies. Its 128 characters match the length passed with each
            ' status query.
            strRet = Space(128)
            'need to get hash code string for threadID so that a unique alias is generated
            'this prevents multiple threads or applications from accessing the
            'same media alias at the same time causing a MCI error (263)
            ThreadID = System.Threading.Thread.CurrentThread.GetHashCode
            strAlias = PBALIAS & CStr(ThreadID)
            'close sound file (if open) on this alias
            Try
                ' Clears an alias left open by an earlier play on the same thread. Failures here
                ' only show in the ignored return codes.
                strMCI = "stop " & strAlias
                riValue = mciSendString(strMCI, "", 0, 0)
                strMCI = "close " & strAlias
                riValue = mciSendString(strMCI, "", 0, 0)
            Catch ex As Exception
                'an error occured when closing the sound (most likely already closed)
            End Try
            'open sound file
            strMCI = "open """ & strFile & """ alias " & strAlias
            riValue = mciSendString(strMCI, "", 0, 0)
            'play opened sound file on its alias
            strMCI = "play " & strAlias
            riValue = mciSendString(strMCI, "", 0, 0)
            ' Only a successful play is waited on. If the length query fails, playlength stays 0,
            ' the loop is skipped and completion is reported at once.
            If riValue = 0 Then
                strMCI = "status " & strAlias & " length"
                riValue = mciSendString(strMCI, strRet, 128, 0)
                If riValue = 0 Then
                    playlength = Val(strRet)
                End If
                ProgressPos = 0
                ' Polls every 100 ms, so the worker thread stays busy for the whole clip. A failed
                ' position query keeps the last position and the loop continues.
                While ProgressPos < playlength
                    System.Threading.Thread.Sleep(100)
                    strMCI = "status " & strAlias & " position"
                    riValue = mciSendString(strMCI, strRet, 128, 0)
                    If riValue = 0 Then
                        ProgressPos = Val(strRet)
                    End If
                End While
            Else
                strRetMsg = "Error playing audio - " & strFile
            End If
            'now that playing is complete, close sound file on this alias
            Try
                strMCI = "stop " & strAlias
                riValue = mciSendString(strMCI, "", 0, 0)
                strMCI = "close " & strAlias
                riValue = mciSendString(strMCI, "", 0, 0)
            Catch ex As Exception
                'an error occured when closing the sound (most likely already closed)
            End Try
            ' strRetMsg is set only when play failed, so any other path reports completion.
            If strRetMsg = Nothing Then
                strRetMsg = "Playback Complete - " & strFile
            End If
            Return strRetMsg
        Catch ex As Exception
            Return "Playback Failed - " & strFile & "   " & ex.Message
        End Try
    End Function

    Private Sub BackWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackWorker.DoWork
        Dim strMsg As String = PlayWithProgress(e.Argument.ToString)
        ' The message is kept in a field and read by RunWorkerCompleted, which runs only after
        ' DoWork returns.
        strMessages = strMsg
    End Sub

    Private Sub BackWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackWorker.RunWorkerCompleted
        ' Passing Me lets the handler read SubscriberID and FileName for the finished play.
        RaiseEvent PlaybackComplete(Me, strMessages)
    End Sub

End Class
