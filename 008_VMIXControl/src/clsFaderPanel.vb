Imports System.Threading


''' <summary>
''' Provides a custom control that holds a slider and a level meter
''' </summary>
''' <remarks></remarks>
Partial Public Class clsFaderPanel
    Inherits Panel
    '
    ' Holds the information that is the state of the fader
    Private prvtFaderInfo As New ClsFaderInfo
    '
    ' The font we use to display text
    Dim TextFont As New Font("Arial", 7, FontStyle.Bold)
    '
    ' Times the mouse wheel movements on the slider
    Private WithEvents timWheel As System.Windows.Forms.Timer
    '
    ' Fires when a gain value changes on the fader
    Friend Event GainChanged(ByRef Fader As clsFaderPanel, ByVal sngGain As Single)
    '
    ' Fires when the ON/OFF button is pushed on the fader
    Friend Event OnOffButton(ByRef Fader As clsFaderPanel, ByVal boolOn As Boolean)
    ' Fires when an Auto Mode button is pressed
    Friend Event AutoButtonPushed(ByRef Fader As clsFaderPanel, ByVal enmState As ClsFaderInfo.enmAutoState)
    ''' <summary>
    ''' boolFadeUp is True for the fade-up time and False for the fade-down time.
    ''' </summary>
    Friend Event FadeTimeChanged(ByRef Fader As clsFaderPanel, ByVal boolFadeUp As Boolean, ByVal sngTime As Single)

    '
    'Internal variable to control state on dragging
    Dim intFaderStart As Integer = -1
    ''' <summary>
    ''' -1 in both means no drag or wheel move is in progress; FaderGain checks intFaderStart for
    ''' this.
    ''' </summary>
    Dim intFaderMouseStart As Integer = -1
    '
    ' The fader elements can live in three places from top to bottom to
    ' below zero (where the increment changes and below the -60 db for
    ' the last increment of 0.5 dB.  The following consts record these spots
    Const FaderTop = 77
    ''' <summary>
    ''' Slider Top positions: 77 is +10 dB, 107 is 0 dB, 227 is -40 dB, 258 is -60 dB and 288 is
    ''' -100 dB.
    ''' </summary>
    Const FaderLowTop = 258
    Const FaderMidTop = 227
    Const FaderBottom = 288
    Const FaderAt0 = 107
    '
    ' This represents the last choice for what kind of record we should 
    ' open-  the entry for fade down or fade up.  Fader entry times always
    ' open with the same record regardless of what we choose
    Private Enum enmOpenDataEntry As Integer
        enmFadeUp = 0
        emmFadeDown = 1
        enmGain = 2
    End Enum
    ''' <summary>
    ''' One DataEntry box serves the gain and both fade times; this records which label opened it.
    ''' </summary>
    Dim OpenDataEntry As enmOpenDataEntry
    '
    ' Output Wiring
    Friend SourceIO As New clsSourceIO
    '

    Public Sub New()
        MyBase.New()

        ' Starts off, matching the off-button image loaded for ONButton below.
        prvtFaderInfo.boolFaderOn = False


        '
        ' Create the custom controls
        '


        ClipOff(0) = New PictureBox
        ClipOff(1) = New PictureBox
        LEDUnlit(0) = New PictureBox
        LEDUnlit(1) = New PictureBox
        timWheel = New System.Windows.Forms.Timer
        ' Wheel moves hold off outside gain updates for this long after the last notch.
        timWheel.Interval = 500
        ''
        With Me
            ' Images load from a Graphics folder relative to the current directory; Image.FromFile
            ' throws if a file is missing and keeps the file open while the image lives.
            .BackgroundImage = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-Main.png")
            .BackgroundImageLayout = ImageLayout.None
            .AutoSize = False
            ' Fixed 110 by 391 size; every child position below is an absolute pixel offset laid
            ' over the background image.
            .Width = 110
            .Height = 391
            .BackColor = System.Drawing.Color.Gray
            ' Controls added earlier sit higher in the z-order, so the slider is drawn over
            ' everything added after it.
            .Controls.Add(Slider)
            .Controls.Add(lblGain)
            .Controls.Add(ClipOff(0))
            .Controls.Add(ClipOff(1))
            .Controls.Add(LEDUnlit(0))
            .Controls.Add(LEDUnlit(1))
            .Controls.Add(ONButton)
            .Controls.Add(lblFadeUp)
            .Controls.Add(lblFadeDown)
            .Controls.Add(lblSource)
            .Controls.Add(DataEntry)
            DataEntry.Visible = False
        End With

        With Slider
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "SliderReg.png")
            .BackColor = System.Drawing.Color.Transparent
            .SizeMode = PictureBoxSizeMode.Zoom
            .Left = 30
            ' 167 is -20 dB on the top section (10 - 90 / 3), matching the starting text of
            ' lblGain.
            .Top = 167
            .Width = 42
            .Height = 70
            .Visible = True
        End With
        With lblGain
            .AutoSize = False
            .Font = TextFont
            .Left = 76
            .Top = 116
            .Width = 31
            .Height = 13
            .Visible = True
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = "-20.0"
        End With
        '
        '
        With lblFadeUp
            .AutoSize = False
            .Font = TextFont
            .Left = 53
            .Top = 33
            .Width = 49
            .Height = 13
            .Visible = True
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = "2.0"
        End With
        With lblFadeDown
            .AutoSize = False
            .Font = TextFont
            .Left = 53
            .Top = 50
            .Width = 49
            .Height = 13
            .Visible = True
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = "2.0"
        End With
        With LEDUnlit(0)
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-DimLightsL.png")
            .SizeMode = PictureBoxSizeMode.Normal
            .Left = 80
            .Top = 140
            .Height = 184
            .Width = 11
            .BackColor = Color.Transparent
            .Visible = True
            .BringToFront()
        End With
        With LEDUnlit(1)
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-DimLightsR.png")
            .SizeMode = PictureBoxSizeMode.Normal
            .Left = 91
            .Top = 140
            .Height = 184
            .Width = 11
            .BackColor = Color.Transparent
            .Visible = True
            .BringToFront()
        End With
        With ONButton
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-OffButton.png")
            .SizeMode = PictureBoxSizeMode.Normal
            .Left = 0
            .Top = 349
            .Height = 35
            .Width = 88
            .BackColor = Color.Transparent
            .Visible = True
        End With
        With ClipOff(0)
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-ClipLightL.png")
            .SizeMode = PictureBoxSizeMode.Normal
            .Left = 81
            .Top = 130
            .Height = 5
            .Width = 9
            .BackColor = Color.Transparent
            .Visible = True
        End With
        With ClipOff(1)
            .Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-ClipLightR.png")
            .SizeMode = PictureBoxSizeMode.Normal
            .Left = 93
            .Top = 130
            .Height = 5
            .Width = 9
            .BackColor = Color.Transparent
            .Visible = True
        End With

        With lblSource
            .AutoSize = False
            .Font = TextFont
            .Left = 8
            .Top = 13
            .Width = 96
            .Height = 13
            .Visible = True
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = "Unknown"
        End With
    End Sub

    'This routine sets the source when it is changed on the fader
    Private Delegate Sub dgtSetSource(ByVal strname As String)
    Private Sub SetSource(ByVal strName As String)
        Try
            SourceIO.LWRPReported = strName
            lblSource.Text = SourceIO.strSourceName
        Catch ex As Exception
            'ignore missing form
        End Try
    End Sub

    ' Sets the gain display and slider for the fader
    Private Delegate Sub dgtDisplaySliderValue(ByVal sngValue As Single)
    Private Sub DisplaySliderValue(ByVal sngValue As Single)
        Dim intSpot As Single
        Try
            intSpot = PositionFromGain(sngValue)
            ' The Single position is rounded to a whole pixel when stored in Top.
            Slider.Top = intSpot
            lblGain.Text = Format(sngValue, "##0.0")
        Catch ex As Exception
            'Ignore the slider being pushed off the bottom
        End Try
    End Sub

    'Puts the fade up value in the given label
    Private Delegate Sub dgtDisplayFadeUp(ByVal sngValue As Single)
    Private Sub DisplayFadeUp(ByVal sngValue As Single)
        Try
            lblFadeUp.Text = Format(sngValue, "#0.0")
        Catch ex As Exception
            'ignore missing form
        End Try
    End Sub

    'Puts the fade down value in the given label
    Private Delegate Sub dgtDisplayFadeDown(ByVal sngValue As Single)
    Private Sub DisplayFadeDown(ByVal sngValue As Single)
        Try
            lblFadeDown.Text = Format(sngValue, "#0.0")
        Catch ex As Exception
            'ignore missing form
        End Try
    End Sub

    'Shows the meter portion of the left LED stack
    Private Delegate Sub dgtDisplayLeftMeter(ByVal sngValue As Single)
    Private Sub DisplayLeftMeter(ByVal sngValue As Single)
        Try
            ' At -2 or above the clip cover is hidden, which is what shows the clip light; below
            ' -2 it is put back.
            If sngValue >= -2 Then
                'This one will turn on the clip led
                If ClipOff(0).Visible = True Then ClipOff(0).Visible = False
            Else
                If ClipOff(0).Visible = False Then ClipOff(0).Visible = True
            End If
            ' The dim-LED overlay height follows the same scale as the slider position.
            LEDUnlit(0).Height = GetMeterCoverHeight(sngValue)
        Catch ex As Exception
            'ignore missing form
        End Try
    End Sub

    'Shows the meter portion of the right LED stack
    Private Delegate Sub dgtDisplayRightMeter(ByVal sngValue As Single)
    Private Sub DisplayRightMeter(ByVal sngValue As Single)
        Try
            If sngValue >= -2 Then
                'This one will turn on the clip led
                If ClipOff(1).Visible = True Then ClipOff(1).Visible = False
            Else
                If ClipOff(1).Visible = False Then ClipOff(1).Visible = True
            End If
            LEDUnlit(1).Height = GetMeterCoverHeight(sngValue)
        Catch ex As Exception
            'ignore missing form
        End Try
    End Sub

#Region "Property Interface"
    ''' <summary>
    '''  Gets fader information
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property FaderInfo() As ClsFaderInfo
        Get
            Return prvtFaderInfo
        End Get
        Set(ByVal value As ClsFaderInfo)
            ' The panel keeps the host's own object, so changes stored in the host show here. The
            ' new info takes the old style first, so the FaderStyle set below reloads the slider
            ' image only when the style differs.
            Dim enmStyle As ClsFaderInfo.enmFaderType = value.FaderStyle
            value.FaderStyle = prvtFaderInfo.FaderStyle
            prvtFaderInfo = value
            FaderStyle = enmStyle
            FaderOn = value.boolFaderOn
            DisplaySliderValue(value.sngGain)
            DisplayFadeUp(value.sngFadeUp)
            DisplayFadeDown(value.sngFadeDown)
            If value.strSourceName Is Nothing Then lblSource.Text = "Unknown" Else SetSource(value.strSourceName)
        End Set
    End Property

    Default Friend Property MeterLevel(ByVal intChannel As Integer) As Single
        Get
            Try
                ' An out-of-range channel throws inside the Try, and the getter then returns 0.
                Return prvtFaderInfo.sngMeter(intChannel)
            Catch ex As Exception
                'Can't display a meter on a missing form
            End Try
        End Get
        Set(ByVal value As Single)
            Try
                prvtFaderInfo.sngMeter(intChannel) = value
                ' Channel 0 drives the left meter and any other index the right one.
                If intChannel = 0 Then
                    If LEDUnlit(0).InvokeRequired Then
                        LEDUnlit(0).Invoke(New dgtDisplayLeftMeter(AddressOf DisplayLeftMeter), New Object() {value})
                    Else
                        DisplayLeftMeter(value)
                    End If
                Else
                    If LEDUnlit(1).InvokeRequired Then
                        LEDUnlit(1).Invoke(New dgtDisplayRightMeter(AddressOf DisplayRightMeter), New Object() {value})
                    Else
                        DisplayRightMeter(value)
                    End If

                End If
            Catch ex As Exception
                'Can't display a meter on a missing form
            End Try
        End Set
    End Property
    '
    Private Sub ONButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ONButton.Click
        ' Reports the current state, not a toggled one; the button image changes only when FaderOn
        ' is set.
        RaiseEvent OnOffButton(Me, prvtFaderInfo.boolFaderOn)
    End Sub
    '
    ' Changes the state of the on/off button based on the status of the fader
    Friend Property FaderOn() As Boolean
        Get
            Return prvtFaderInfo.boolFaderOn
        End Get
        Set(ByVal value As Boolean)
            prvtFaderInfo.boolFaderOn = value
            If value Then
                ONButton.Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-OnButton.png")
            Else
                ONButton.Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "Fader-OffButton.png")
            End If
        End Set
    End Property
    '
    ' Returns the current fader value in dB
    Friend Overloads Property FaderGain(ByVal boolNoEvent As Boolean,
                              Optional ByVal boolForce As Boolean = False) As Single
        Get
            Return prvtFaderInfo.sngGain
        End Get
        Set(ByVal value As Single)
            'If the value is different, store it and reflect it in the GUI
            If Not (value = prvtFaderInfo.sngGain) Or boolForce Then
                prvtFaderInfo.sngGain = value
                Dim intSpot As Single = PositionFromGain(prvtFaderInfo.sngGain)
                'Change the form
                If intFaderStart = -1 Then
                    If Slider.InvokeRequired Or lblGain.InvokeRequired Then
                        ' One Invoke on Slider updates both the slider and the label through
                        ' DisplaySliderValue.
                        Slider.Invoke(New dgtDisplaySliderValue(AddressOf DisplaySliderValue), New Object() {value})
                    Else
                        ' Without handles the value is kept in FaderInfo, but the slider and label
                        ' stay put until a later set.
                        If Slider.IsHandleCreated And lblGain.IsHandleCreated Then
                            Slider.Top = intSpot
                            lblGain.Text = prvtFaderInfo.sngGain
                        End If
                    End If
                    'Fire an event to tell others there is a new gain - changes from the API
                    'can signal this way
                    If Not boolNoEvent Then
                        RaiseEvent GainChanged(Me, value)
                    End If
                End If
            End If
        End Set
    End Property
    '
    Private Sub AutoOffOff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoOffOff.Click
        RaiseEvent AutoButtonPushed(Me, ClsFaderInfo.enmAutoState.enmAutoOff)
    End Sub

    Private Sub AutoPlayOff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoPlayOff.Click
        RaiseEvent AutoButtonPushed(Me, ClsFaderInfo.enmAutoState.enmAutoPlay)
    End Sub

    Private Sub AutoRecOff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoRecOff.Click
        RaiseEvent AutoButtonPushed(Me, ClsFaderInfo.enmAutoState.enmAutoRecord)
    End Sub
    '
    Friend Property AutoState() As ClsFaderInfo.enmAutoState
        Get
            Return FaderInfo.AutomationState
        End Get
        Set(ByVal value As ClsFaderInfo.enmAutoState)
            FaderInfo.AutomationState = value
            ' The picture for the active mode is hidden and the other two shown; a value outside
            ' the three leaves visibility unchanged.
            Select Case value
                Case ClsFaderInfo.enmAutoState.enmAutoOff
                    AutoOffOff.Visible = False
                    AutoPlayOff.Visible = True
                    AutoRecOff.Visible = True
                Case ClsFaderInfo.enmAutoState.enmAutoPlay
                    AutoOffOff.Visible = True
                    AutoPlayOff.Visible = False
                    AutoRecOff.Visible = True
                Case ClsFaderInfo.enmAutoState.enmAutoRecord
                    AutoOffOff.Visible = True
                    AutoPlayOff.Visible = True
                    AutoRecOff.Visible = False
            End Select
        End Set
    End Property
    '
    ' The source that is wired to the fader
    Friend Property SourceName() As String
        Get
            Return FaderInfo.strSourceName
        End Get
        Set(ByVal value As String)
            FaderInfo.strSourceName = value
            If lblSource.InvokeRequired Then
                lblSource.Invoke(New dgtSetSource(AddressOf SetSource), New Object() {value})
            Else
                If lblSource.IsHandleCreated Then
                    SourceIO.LWRPReported = value
                    ' The label shows the name SourceIO resolves from the reported value, not the
                    ' raw value stored above.
                    lblSource.Text = SourceIO.strSourceName
                End If
            End If
        End Set
    End Property

#Region "source ID"


    Friend Property SourceID() As String
        Get
            Return FaderInfo.strSourceID
        End Get
        Set(ByVal value As String)
            FaderInfo.strSourceID = value
        End Set
    End Property
#End Region
    '
    ' Settings for the fader fade up and fade down times
    Friend Property FadeUp() As Single
        Get
            Return FaderInfo.sngFadeUp
        End Get
        Set(ByVal value As Single)
            Try
                prvtFaderInfo.sngFadeUp = value
                If lblFadeUp.InvokeRequired Then
                    lblFadeUp.Invoke(New dgtDisplayFadeUp(AddressOf DisplayFadeUp), New Object() {value})
                Else
                    If lblFadeUp.IsHandleCreated Then
                        lblFadeUp.Text = Format(value, "#0.0")
                    End If
                End If
            Catch ex As Exception
                'Can't display a fader on a missing form
            End Try
        End Set
    End Property
    '
    Friend Property FadeDown() As Single
        Get
            Return FaderInfo.sngFadeDown
        End Get
        Set(ByVal value As Single)
            Try
                prvtFaderInfo.sngFadeDown = value
                If lblFadeDown.InvokeRequired Then
                    lblFadeDown.Invoke(New dgtDisplayFadeDown(AddressOf DisplayFadeDown), New Object() {value})
                Else
                    DisplayFadeDown(value)
                End If
            Catch ex As Exception
                'Can't display a fader on a missing form
            End Try
        End Set
    End Property
    '
    ' Sets the fader style
    Friend Property FaderStyle() As ClsFaderInfo.enmFaderType
        Get
            Return FaderInfo.FaderStyle
        End Get
        Set(ByVal value As ClsFaderInfo.enmFaderType)
            ' The slider image is reloaded only when the style actually changes.
            If Not FaderInfo.FaderStyle = value Then
                FaderInfo.FaderStyle = value
                Select Case value
                    Case ClsFaderInfo.enmFaderType.enmFaderNormal
                        Slider.Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "SliderReg.png")
                    Case ClsFaderInfo.enmFaderType.enmFaderMaster
                        Slider.Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "SliderRed.png")
                    Case ClsFaderInfo.enmFaderType.enmFaderSubMaster
                        Slider.Image = System.Drawing.Image.FromFile("Graphics" & System.IO.Path.DirectorySeparatorChar & "SliderBlue.png")
                End Select
            End If
        End Set
    End Property
#End Region
    '

    'Translates the position of the slider to the amount of gain to the fader
    '
    Private Function GainFromPosition(ByVal lngPosition As Long) As Double
        Dim dblResult As Double
        '
        Try
            '
            ' Each top section of the slider is 150 pixels long and holds
            ' 50 increments of 1 dB.  The middle section is 31 pixels long
            ' and holds 20 increments of 1 dB while the bottom section is 
            ' 30 pixels long and holds 40 increments of .5 dB
            '
            Select Case lngPosition
                Case Is > FaderLowTop
                    '
                    ' calculate the bottom section
                    '
                    dblResult = (lngPosition - FaderLowTop) / 30 * 40 - 100
                    'Turn from degrees attenuation to degrees increase
                    dblResult = 100 - dblResult
                    dblResult = dblResult - 260
                Case Is > FaderMidTop
                    '
                    ' Calculate the middle section
                    '
                    If lngPosition <= FaderLowTop Then
                        ' Middle section works out to -40 - (position - 227) * 20 / 31, so 227
                        ' gives -40 dB and 258 gives -60 dB, about 0.65 dB per pixel.
                        dblResult = (lngPosition - FaderMidTop) / 31 * 20 - 60
                        'Turn from degrees attenuation to degrees increase
                        dblResult = 60 - dblResult
                        dblResult = dblResult - 160
                    End If
                Case Is >= FaderTop
                    '
                    ' Calculate the top portion- 
                    If lngPosition <= FaderMidTop Then
                        ' Top section works out to 10 - (position - 77) / 3, so 77 gives +10 dB,
                        ' 107 gives 0 dB and 227 gives -40 dB, at 3 pixels per dB.
                        dblResult = (lngPosition - FaderTop) / 150 * 50 - 40
                        'Turn from degrees attenuation to degrees increase
                        dblResult = 40 - dblResult
                        dblResult = dblResult - 70
                    End If
                Case Else
                    'It is above the top and is left at zero
            End Select
            '
            Return dblResult
        Catch ex As Exception
            'Whatever
        End Try
    End Function

    'Translates the gain to the position for the gain control
    '
    Private Function PositionFromGain(ByVal sngGain As Single) As Single
        Dim sngResult As Single
        '
        Try
            '
            ' Each top section of the slider is 150 pixels long and holds
            ' 50 increments of 1 dB.  The middle section is 31 pixels long
            ' and holds 20 increments of 1 dB while the bottom section is 
            ' 30 pixels long and holds 40 increments of .5 dB
            '
            Select Case sngGain
                Case Is < -60
                    '
                    ' calculate the bottom section- 
                    'Turn from degrees increase to degrees attenuation for display purposes
                    sngResult = (sngGain + 100) / 40 * 30 + 258
                    'Lower is bigger
                    sngResult = FaderLowTop - sngResult + FaderBottom
                Case Is < -40
                    '
                    ' Calculate the middle section- 
                    If sngGain >= -60 Then
                        'Turn from degrees increase to degrees attenuation for display purposes
                        sngResult = (sngGain + 60) / 20 * 31 + 227
                        'lower is bigger
                        sngResult = FaderMidTop - sngResult + FaderLowTop
                    End If
                Case Is >= -40
                    '
                    ' Calculate the top portion- 
                    'Turn from degrees increase to degrees attenuation for display purposes
                    sngResult = (sngGain + 40) / 50 * 150 + 77
                    'Lower is bigger
                    sngResult = FaderTop - sngResult + FaderMidTop
                ' Only a NaN gain gets here, and it returns position 0.
                Case Else

            End Select
            '
            Return sngResult
        Catch ex As Exception
            'Whatever
        End Try
    End Function
    'Handles the vagaries of calculating how much to cover the LED meter
    '
    Private Function GetMeterCoverHeight(ByVal intLevel As Single) As Integer
        Dim sngResult As Single
        '
        Try
            sngResult = PositionFromGain(intLevel)
            ' The meter uses the slider's scale, shifted by the meter's top and half the slider
            ' height (70 / 2 = 35), so -40 dB gives 227 - 77 - 35 + 2 = 117 pixels, -100 dB gives
            ' 178 and 0 dB gives -3. Changing Slider.Height shifts every meter reading.
            Return sngResult - FaderTop - (Slider.Height / 2) + 2
        Catch ex As Exception
            'Bad request
        End Try
    End Function
    '
    Private Sub lblGain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblGain.Click
        '
        Dim sngTemp As Single
        Dim strTemp As String
        'Change controls sizes to fit
        OpenDataEntry = enmOpenDataEntry.enmGain
        With DataEntry
            .Mask = "###.#"
            .Left = lblGain.Left
            .Width = lblGain.Width
            .Top = lblGain.Top - 2
            .Font = lblGain.Font
            .Height = lblGain.Height
            .Visible = True
            sngTemp = CSng(lblGain.Text)
            If sngTemp < 0 Then
                ' This is -sngTemp; the sign fills the first mask slot and the digits are
                ' right-aligned in the other four, so -5.0 becomes "- 5.0" and 5.0 becomes "
                ' 5.0".
                sngTemp = sngTemp - sngTemp - sngTemp
                strTemp = Format(sngTemp, "##0.0")
                .Text = "-" & strTemp.PadLeft(4)
            Else
                strTemp = Format(sngTemp, "##0.0")
                .Text = strTemp.PadLeft(5)
            End If
            .BringToFront()
            .Focus()
        End With
        ' We later return to watch the return
    End Sub

    ' Handles the status of the data entry fields
    Private Sub DataEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DataEntry.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ' Escape discards the entry without changing any value.
                    DataEntry.Hide()
                Case Keys.Enter
                    ' OpenDataEntry, set by whichever label was clicked, decides where the typed
                    ' value goes.
                    Select Case OpenDataEntry
                        Case enmOpenDataEntry.emmFadeDown
                            ' The text converts to Single here; non-numeric text throws, is
                            ' caught, and leaves the box open because Hide is skipped.
                            FadeDown = DataEntry.Text
                            RaiseEvent FadeTimeChanged(Me, False, FadeDown)
                        Case enmOpenDataEntry.enmFadeUp
                            FadeUp = DataEntry.Text
                            RaiseEvent FadeTimeChanged(Me, True, FadeUp)
                        Case enmOpenDataEntry.enmGain
                            ' The entry is prefilled as "- 6.5" for one-digit losses; the space is dropped.
                            prvtFaderInfo.sngGain = CSng(Replace(DataEntry.Text, " ", Nothing))
                            DisplaySliderValue(prvtFaderInfo.sngGain)
                            RaiseEvent GainChanged(Me, prvtFaderInfo.sngGain)
                    End Select
                    DataEntry.Hide()
            End Select
        Catch ex As Exception
            'Not happning
        End Try
    End Sub

    Private Sub lblFadeUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFadeUp.Click
        Dim strValue As String
        Try
            OpenDataEntry = enmOpenDataEntry.enmFadeUp
            With DataEntry
                ' Two digits, point, one digit, so fade times go up to 99.9; the value is padded
                ' to four characters to line up with the mask.
                .Mask = "##.#"
                .Left = lblFadeUp.Left
                .Width = lblFadeUp.Width
                .Top = lblFadeUp.Top - 2
                .Font = lblFadeUp.Font
                .Height = lblFadeUp.Height
                .Visible = True
                strValue = Format(CSng(lblFadeUp.Text), "#0.0")
                .Text = strValue.PadLeft(4)
                .BringToFront()
                .Focus()
            End With
        Catch ex As Exception
            ' Serious error here
        End Try
    End Sub

    Private Sub lblFadeDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFadeDown.Click
        Dim strValue As String
        OpenDataEntry = enmOpenDataEntry.emmFadeDown
        With DataEntry
            .Mask = "##.#"
            .Left = lblFadeDown.Left
            .Width = lblFadeDown.Width
            .Top = lblFadeDown.Top - 2
            .Font = lblFadeDown.Font
            .Height = lblFadeDown.Height
            .Visible = True
            strValue = Format(CSng(lblFadeDown.Text), "#0.0")
            .Text = strValue.PadLeft(4)
            .BringToFront()
            .Focus()
        End With
    End Sub
    '
    'Fills in name and description for the fader
    '
    Private Sub FillNameDescription()
        '
    End Sub

    Private Sub lblSource_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSource.Click
        frmSourceSelector.Show()
        frmSourceSelector.SetLocations(prvtFaderInfo.strSourcePath, prvtFaderInfo.strAudioMap)
    End Sub

    'Position the slider for the mouse
    Private Sub Slider_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Slider.DoubleClick
        Dim sngValue As Double
        Dim strValue As String
        ' FaderAt0 is exactly 0 dB on the top section.
        Slider.Top = FaderAt0
        sngValue = GainFromPosition(Slider.Top)
        If sngValue = 0 Then
            strValue = "0"
        Else
            strValue = Format(sngValue, "###.#")
        End If
        If Not (lblGain.Text = strValue) Then
            lblGain.Text = strValue
            RaiseEvent GainChanged(Me, lblGain.Text)
            prvtFaderInfo.sngGain = lblGain.Text
        End If
    End Sub
    ' Responds to a mouse down event on this slider
    Private Sub Slider_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Slider.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            intFaderStart = Slider.Top
            ' MousePosition is in screen coordinates, so moving the slider under the cursor does
            ' not change the measured distance the way a slider-relative e.Y would.
            intFaderMouseStart = MousePosition.Y
        End If
    End Sub
    ' Responds to a mouse hover event.  Sets the focus on this control
    Private Sub Slider_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Slider.MouseHover
        ' The wheel is routed to the focused control, so hovering gives the slider focus for
        ' Slider_MouseWheel.
        Slider.Focus()
    End Sub
    ' Responds to a mouse move event.  Only works if a mouse down has started it
    Private Sub Slider_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Slider.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If intFaderStart > -1 And intFaderMouseStart > -1 Then
                '
                Dim intDiff As Integer = intFaderMouseStart - MousePosition.Y
                Dim intTemp As Integer = intFaderStart - intDiff
                Dim sngValue As Double
                Dim strValue As String
                If intTemp < FaderTop Then
                    intTemp = FaderTop
                End If
                If intTemp > FaderBottom Then
                    intTemp = FaderBottom
                End If
                Slider.Top = intTemp
                sngValue = GainFromPosition(Slider.Top)
                ' "###.#" prints no digits for zero, hence the explicit "0"; it also drops the
                ' leading zero, so -0.5 shows as "-.5".
                If sngValue = 0 Then
                    strValue = "0"
                Else
                    strValue = Format(sngValue, "###.#")
                End If
                ' Comparing formatted text means GainChanged fires only when the shown text
                ' changes, so moves that round to the same tenth of a dB raise nothing.
                If Not (lblGain.Text = strValue) Then
                    lblGain.Text = strValue
                    RaiseEvent GainChanged(Me, lblGain.Text)
                    ' sngGain is stored after the event, so a handler reading FaderGain during
                    ' GainChanged still gets the previous value.
                    prvtFaderInfo.sngGain = lblGain.Text
                End If
            End If
        End If
    End Sub

    Private Sub Slider_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Slider.MouseUp
        ' Back to -1 so FaderGain may move the slider again.
        intFaderStart = -1
        intFaderMouseStart = -1
    End Sub

    Private Sub Slider_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Slider.MouseWheel
        Dim sngValue As Double
        Dim strValue As String
        Try
            ' Marks a move in progress so FaderGain holds off outside updates; timWheel clears it
            ' 500 ms after the last notch.
            intFaderStart = Slider.Top
            ' Disabling before enabling restarts the interval, so each notch pushes the release
            ' back another 500 ms.
            If timWheel.Enabled Then
                timWheel.Enabled = False
            End If
            timWheel.Enabled = True
            '120 is the value given for a normal click on the wheel, so 
            'each click moves the slider 6 pixels
            If Not (FaderTop > Slider.Top - e.Delta / 20) Then
                If Not (FaderBottom < Slider.Top - e.Delta / 20) Then
                    ' Wheel up gives a positive Delta, which lowers Top and raises gain; one notch
                    ' of 120 is 6 pixels, 2 dB in the top section.
                    Slider.Top = Slider.Top - e.Delta / 20
                Else
                    Slider.Top = FaderBottom
                End If
            Else
                Slider.Top = FaderTop
            End If
            '
            sngValue = GainFromPosition(Slider.Top)
            If sngValue = 0 Then
                strValue = "0"
            Else
                strValue = Format(sngValue, "###.#")
            End If
            If Not (lblGain.Text = strValue) Then
                lblGain.Text = strValue
                RaiseEvent GainChanged(Me, lblGain.Text)
                prvtFaderInfo.sngGain = lblGain.Text
            End If
        Catch ex As Exception
            'Input must be small -ignore
        End Try
    End Sub
    Private Sub timWheel_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timWheel.Tick
        timWheel.Enabled = False
        intFaderStart = -1
    End Sub
End Class
