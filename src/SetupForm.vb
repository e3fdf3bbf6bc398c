Imports System.IO

''' <summary>
''' The setup window, the program's start for the player: it fills EngineSettings, then starts
''' a new game or continues the game saved in data\data.dat. Closing it without starting ends
''' the program.
''' </summary>
Public Class SetupForm
    Inherits System.Windows.Forms.Form

#Region "Controls"
    ''' <summary>
    ''' The drop-down-list style means each box's Text is always one of its items (or empty), and
    ''' SetupForm_FillSettings relies on that when it reads the text.
    ''' </summary>
    Friend WithEvents cboLevel As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents cboHardness As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents cboResolution As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The value 0 to 10 goes straight into EngineSettings.lSoundVolume through CInt.
    ''' </summary>
    Friend WithEvents nudVolume As New NumericUpDown With {.Minimum = 0, .Maximum = 10, .Value = 8}
    Friend WithEvents lstOptions As New CheckedListBox With {.CheckOnClick = True}
    Friend WithEvents btnNewGame As New Button With {.Text = "New game"}
    Friend WithEvents btnContinue As New Button With {.Text = "Continue"}
    Friend WithEvents btnExit As New Button With {.Text = "Exit"}
    Private bStarted As Boolean                     ' the game was started, so closing does not end the program

    ' The choices shown in lstOptions, with their defaults: a playable windowed game with 2D text and HUD.
    Private ReadOnly szOptions() As String = {"Fullscreen", "Sound", "Music", "God mode", "Started by menu", "Real game mode", "Viewer mode", "Pick mode", "FPS", "2D text", "HUD", "Actor debug", "Own profiler", "Engine profiler", "Engine debug log", "Physics debug", "Balanced start", "No actors", "Licence file"}
    ''' <summary>
    ''' Each entry must match an szOptions name exactly, because the constructor matches them with
    ''' Array.IndexOf; a misspelled entry just leaves that option unchecked.
    ''' </summary>
    Private ReadOnly szDefaultOn() As String = {"Sound", "Music", "Real game mode", "2D text", "HUD", "Balanced start"}
#End Region

    Public Sub New()
        Dim szFile As String
        Me.Text = "ZaltaRel setup"
        Me.ClientSize = New System.Drawing.Size(400, 420)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False

        ' The rows sit 30 pixels apart; the options list starts at 130, below the last row.
        SetupForm_AddRow("Level", cboLevel, 10)
        SetupForm_AddRow("Hardness", cboHardness, 40)
        SetupForm_AddRow("Resolution", cboResolution, 70)
        SetupForm_AddRow("Volume (0-10)", nudVolume, 100)
        lstOptions.SetBounds(10, 130, 380, 240)
        btnNewGame.SetBounds(10, 382, 120, 28)
        btnContinue.SetBounds(140, 382, 120, 28)
        btnExit.SetBounds(270, 382, 120, 28)
        Me.Controls.AddRange(New Control() {lstOptions, btnNewGame, btnContinue, btnExit})

        ' With no levels folder or no .xml files in it, cboLevel stays empty and szLevel becomes
        ' the empty string.
        If Directory.Exists(Application.StartupPath & "\levels") Then
            For Each szFile In Directory.GetFiles(Application.StartupPath & "\levels", "*.xml")
                cboLevel.Items.Add(Path.GetFileName(szFile))
            Next
        End If
        If cboLevel.Items.Count > 0 Then cboLevel.SelectedIndex = 0
        cboHardness.Items.AddRange(New Object() {"Easy", "Medium", "Hard"})
        ' Index 1 is Medium; SetupForm_FillSettings adds 1, so Easy, Medium and Hard become
        ' hardness values 1, 2 and 3.
        cboHardness.SelectedIndex = 1
        cboResolution.Items.AddRange(New Object() {"640x480", "800x600", "1024x768", "1280x720"})
        cboResolution.SelectedIndex = 1
        ' The items are added in szOptions order, so an item's index in lstOptions equals its
        ' index in szOptions, which SetupForm_Option relies on.
        For Each szFile In szOptions
            lstOptions.Items.Add(szFile, Array.IndexOf(szDefaultOn, szFile) >= 0)
        Next
        ' This is checked once, when the form is made; a save written later does not enable the
        ' button.
        btnContinue.Enabled = File.Exists(Application.StartupPath & "\data\data.dat")
    End Sub

    ''' <summary>
    ''' The label is moved down 3 pixels to line up with the input. The input spans x 130 to 390,
    ''' the same right edge as lstOptions.
    ''' </summary>
    Private Sub SetupForm_AddRow(ByVal szLabel As String, ByVal ctlInput As Control, ByVal iTop As Integer)
        Me.Controls.Add(New Label With {.Text = szLabel, .Left = 10, .Top = iTop + 3, .Width = 110})
        ctlInput.SetBounds(130, iTop, 260, 24)
        Me.Controls.Add(ctlInput)
    End Sub

    ''' <summary>
    ''' The name must be spelled as in szOptions: an unknown name gives index -1, and GetItemChecked
    ''' throws for it.
    ''' </summary>
    Private Function SetupForm_Option(ByVal szOption As String) As Boolean
        Return lstOptions.GetItemChecked(Array.IndexOf(szOptions, szOption))
    End Function

#Region "Settings"
    ''' <summary>
    ''' Every EngineSettings field the program reads gets its value here: from the controls, or a
    ''' plain default.
    ''' </summary>
    Private Sub SetupForm_FillSettings()
        ' For example, "800x600" splits into "800" and "600", giving iResW 800 and iResH 600; the
        ' list style guarantees the two parts.
        Dim szRes() As String = cboResolution.Text.Split("x"c)
        With EngineSettings
            .szLevel = cboLevel.Text
            ' The combo index is 0-based, so 1 is added: Hard, at index 2, gives 3.
            .GameHardness = CType(cboHardness.SelectedIndex + 1, ENUM_AI_Hardness)
            .iResW = CShort(szRes(0))
            .iResH = CShort(szRes(1))
            .bFullscreen = SetupForm_Option("Fullscreen")
            ' The two flags are kept opposite, so exactly one display mode is ever set.
            .bWindowed = Not .bFullscreen
            .bSoundEnable = SetupForm_Option("Sound")
            .bMusicEnable = SetupForm_Option("Music")
            .lSoundVolume = CInt(nudVolume.Value)
            .bGodMode = SetupForm_Option("God mode")
            .bStartedByMenu = SetupForm_Option("Started by menu")
            .bRealGameMode = SetupForm_Option("Real game mode")
            .bViewerMode = SetupForm_Option("Viewer mode")
            .bPickMode = SetupForm_Option("Pick mode")
            .bFPS = SetupForm_Option("FPS")
            .bRender2D = SetupForm_Option("2D text")
            .bRenderHUD = SetupForm_Option("HUD")
            .bDrawActorDebug = SetupForm_Option("Actor debug")
            .bProfilerOwn = SetupForm_Option("Own profiler")
            .bProfilerTV = SetupForm_Option("Engine profiler")
            .bTVDebug = SetupForm_Option("Engine debug log")
            .bDrawPhyDebug = SetupForm_Option("Physics debug")
            .bPhyBalanceStartup = SetupForm_Option("Balanced start")
            .bPerf_NoActors = SetupForm_Option("No actors")
            .bLicenseFile = SetupForm_Option("Licence file")

            ' Plain defaults for the rest.
            .iResBPP = 32
            .iDepthBuffer = 24
            .iTextFilter = 1
            .iShademode = 0
            .sGamma = 1
            .bTNL = True
            .bVSync = False
            .bAntialias = False
            .bShadows = False
            .bWaterShader = False
            .bDOF = False
            .bGlow = False
        End With
    End Sub
#End Region

#Region "Start and exit"
    Private Sub btnNewGame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewGame.Click
        SetupForm_FillSettings()
        EngineSettings.bNewGame = True
        EngineSettings.bContinueGame = False
        SetupForm_Start()
    End Sub

    ''' <summary>
    ''' The save holds the level and the hardness in its first two lines; Create_Player reads the
    ''' rest, and needs the weapon table made for a new game.
    ''' </summary>
    Private Sub btnContinue_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnContinue.Click
        ' The save is read before the settings are filled, then its first two lines override the
        ' chosen level and hardness. The file must have at least two lines, the second an integer.
        Dim szLines() As String = File.ReadAllLines(Application.StartupPath & "\data\data.dat")
        SetupForm_FillSettings()
        EngineSettings.szLevel = szLines(0)
        EngineSettings.GameHardness = CType(CInt(szLines(1)), ENUM_AI_Hardness)
        ' bNewGame stays True when continuing, so the new-game setup that Create_Player needs
        ' still runs.
        EngineSettings.bNewGame = True
        EngineSettings.bContinueGame = True
        SetupForm_Start()
    End Sub

    ''' <summary>
    ''' bStarted is set before anything else, so that closing this form from now on does not end the
    ''' program.
    ''' </summary>
    Private Sub SetupForm_Start()
        bStarted = True
        Me.Hide()
        ' The game window is shown before Engine_Init runs.
        GameForm.Show()
        Engine_Init()
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing before a game starts, by Exit or the window's close box, ends the program; after a
    ''' start, the hidden form does not.
    ''' </summary>
    Private Sub SetupForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If bStarted = False Then Application.Exit()
    End Sub
#End Region

End Class
