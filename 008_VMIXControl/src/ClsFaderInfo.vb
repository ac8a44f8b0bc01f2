Option Explicit On

Public Class ClsFaderInfo
    'Info on each source assigned to this fader.

    Friend Enum enmAutoState 'Displays Auto control state.
        ''' <summary>
        ''' enmAutoOff is the zero value, so a new fader starts with automation off.
        ''' </summary>
        enmAutoOff
        enmAutoPlay
        enmAutoRecord
    End Enum
    Friend Enum enmFaderType 'Is Fader normal, Master on Sub master.
        ''' <summary>
        ''' enmFaderNormal is the zero value, so a new fader starts as normal.
        ''' </summary>
        enmFaderNormal
        enmFaderSubMaster
        enmFaderMaster
    End Enum
    Public Sub New()
        'Clear any junk we may pick up.

        ReDim sngMeter(2)

        ' ReDim sngMeter(2) gives three slots, 0 to 2, all already zero, so these lines only
        ' restate the defaults.
        sngMeter(0) = 0
        sngMeter(1) = 0
        sngGain = 0
        boolFaderOn = False
        intID = 0

    End Sub

    Friend sngGain As Single

    Friend sngMeter() As Single

    Friend boolFaderOn As Boolean 'Pre on
    Friend intID As Integer '1 to 32. Just a means to identify the fader.
    Friend FaderStyle As enmFaderType 'Normal, Sub Master or Master.
    Friend sngFadeUp, sngFadeDown As Single

    Friend AutomationState As enmAutoState 'What the automation state is.

    'Source info is now in a class.
    Friend strSourceID As String 'Internal value that identifies the source for this fader.
    ''' <summary>
    ''' Source strings are not set in New and stay Nothing until assigned.
    ''' </summary>
    Friend strSourceName As String 'Sources Name
    Friend strSourcePath As String 'Source path

    Friend strTag As String 'Info on the source you can set in this program.
    Friend strAudioMap As String 'Info on the audio routing for this source.

    Friend intFaderLWRPID As Integer 'is it L, W, R or P on the VMix and what set is it?
    Friend boolIsDest As Boolean 'is this the destination.
    Friend boolIsVisisble As Boolean 'Is it visable on the screen.

End Class
