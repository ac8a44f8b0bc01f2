Partial Public Class clsFaderPanel
    Inherits Panel

#Region " Windows Form Designer generated code "

    ''Visible Controls 

    '' Slider As PictureBox
    '' - The actual slider control

    Private WithEvents Slider As New System.Windows.Forms.PictureBox
    '' Automation buttons
    Private WithEvents AutoOffOff As New System.Windows.Forms.PictureBox
    Private WithEvents AutoPlayOff As New System.Windows.Forms.PictureBox
    Private WithEvents AutoRecOff As New System.Windows.Forms.PictureBox
    '
    Private WithEvents lblGain As New System.Windows.Forms.Label
    Private WithEvents DataEntry As New System.Windows.Forms.MaskedTextBox
    Private WithEvents lblFadeUp As New System.Windows.Forms.Label
    Private WithEvents lblFadeDown As New System.Windows.Forms.Label
    Private WithEvents lblSource As New System.Windows.Forms.Label
    '
    Private LEDUnlit(1) As PictureBox
    Private ClipOff(1) As PictureBox
    '
    Private WithEvents ONButton As New System.Windows.Forms.PictureBox
#End Region

End Class
