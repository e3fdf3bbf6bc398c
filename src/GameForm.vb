''' <summary>
''' The window the engine draws into. It shows the intro and cutscene videos in VideoPicture
''' and ends each one at a VideoTimer tick, when it has played out or the player skipped it.
''' </summary>
Public Class GameForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents VideoPicture As System.Windows.Forms.PictureBox     ' the video is shown in it
    Friend WithEvents VideoTimer As System.Windows.Forms.Timer            ' Cutscene_PlayVideo switches it on
    Private bSkipVideo As Boolean                                         ' a key or a click skips the video

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Controls"
    Private Sub InitializeComponent()
        Me.VideoPicture = New System.Windows.Forms.PictureBox
        Me.VideoTimer = New System.Windows.Forms.Timer
        Me.VideoPicture.BackColor = System.Drawing.Color.Black
        Me.VideoPicture.Visible = False
        Me.VideoTimer.Interval = 100
        Me.Controls.Add(Me.VideoPicture)
        Me.BackColor = System.Drawing.Color.Black
        Me.KeyPreview = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "ZaltaRel"
    End Sub
#End Region

#Region "Video"
    Private Sub VideoTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles VideoTimer.Tick
        Dim vidCurrent As Microsoft.DirectX.AudioVideoPlayback.Video = VideoPlayer(iCurrVideo)
        If bSkipVideo = False AndAlso vidCurrent.CurrentPosition < vidCurrent.Duration Then Exit Sub

        ' The timer goes off first: Cutscene_EndVideo enters the game loop, which pumps messages.
        VideoTimer.Enabled = False
        bSkipVideo = False
        vidCurrent.Stop()
        Cutscene_EndVideo()
    End Sub

    Private Sub GameForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If bVideoPlaying Then bSkipVideo = True
    End Sub

    Private Sub GameForm_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown, VideoPicture.MouseDown
        If bVideoPlaying Then bSkipVideo = True
    End Sub
#End Region

#Region "Focus and closing"
    ' The game loop draws only while this window has the keyboard focus.
    Private Sub GameForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Me.Activate()
    End Sub

    Private Sub GameForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub
#End Region

End Class
