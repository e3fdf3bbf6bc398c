Imports System.IO

''' <summary>The start: Sub Main, the setup window, the game window and its videos.</summary>
Public Class StartTests

    <Fact>
    Public Sub SubMain_OpensTheSetupWindow()
        Game.Play(Me, Sub()
                          ' The timer is armed before Main is called, so its 200 ms ticks can
                          ' inspect the open forms while Main is still running.
                          Dim tmrCheck As New Timer With {.Interval = 200, .Enabled = True}
                          AddHandler tmrCheck.Tick, Sub()
                                                        Dim frmSetup As ZaltaRel.SetupForm = Application.OpenForms.OfType(Of ZaltaRel.SetupForm)().FirstOrDefault()
                                                        ' Ticks that come before the setup window exists and
                                                        ' is shown do nothing, so the check only ever runs
                                                        ' against a visible setup window.
                                                        If frmSetup Is Nothing OrElse Not frmSetup.Visible Then Exit Sub
                                                        ' Environment.Exit ends the process from inside the
                                                        ' tick, so the outcome reaches the caller as exit
                                                        ' code 0 when the level list holds 01_start.xml and
                                                        ' 1 otherwise.
                                                        Environment.Exit(If(frmSetup.cboLevel.Items.Contains("01_start.xml"), 0, 1))
                                                    End Sub
                          ' Main's single string-array parameter is passed as an empty array
                          ' wrapped in an Object array.
                          Game.CallSub("Main", New Object() {New String() {}})
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub NewGame_BuildsTheChosenLevelWithItsSettings()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", iHardness:=3)
                          Assert.Equal("01_start.xml", Game.Member("EngineSettings", "szLevel"))
                          Assert.Equal(3, CInt(Game.Member("EngineSettings", "GameHardness")))
                          ' The thresholds are loose lower bounds (more than 10 meshes, at least
                          ' two actors), so level content can change without breaking the test.
                          Assert.True(Game.Field("intNumMeshes") > 10)
                          Assert.True(Game.Field("intNumActors") >= 2)
                          Assert.True(Game.Field("bDoLoop"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Continue_ResumesTheSavedLevelHardnessHealthAndWeapons()
        Game.Play(Me, Sub()
                          ' The file is written before Start so the continue path reads it; the
                          ' assertions below tie its first four lines to level, hardness 1, health
                          ' 55 and selected weapon 0.
                          File.WriteAllLines(Path.Combine(Application.StartupPath, "data", "data.dat"), {"00_prison.xml", "1", "55", "0", "-1", "12", "0", "0", "-1", "30"})
                          ' The level name passed here is not the one asserted, because continuing
                          ' takes the level stored in data.dat.
                          Game.Start("01_start.xml", bContinue:=True)
                          Assert.Equal("00_prison.xml", Game.Member("EngineSettings", "szLevel"))
                          Assert.Equal(1, CInt(Game.Member("EngineSettings", "GameHardness")))
                          Dim oPlayer As Object = Game.Field("Player")
                          Assert.Equal(55, CInt(oPlayer.iHealth))
                          Assert.Equal(0, CInt(oPlayer.iSelWeapon))
                          Assert.False(oPlayer.Weapon(1).bHasIt)
                          Assert.True(oPlayer.Weapon(2).bHasIt)
                          Assert.Equal(30, CInt(oPlayer.Weapon(2).CurrentAmmo))
                      End Sub)
    End Sub

    <Fact>
    Public Sub LevelCutscene_EndsAtATimerTickAndTheLoopResumes()
        Game.Play(Me, Sub()
                          Game.Start("04_boss.xml")
                          ' Right after Start, the video index is already 2 while its player slot
                          ' is empty, the picture is hidden and the engine runs.
                          Assert.Equal(2, CInt(Game.Field("iCurrVideo")))
                          Assert.Null(Game.Field("VideoPlayer")(2))
                          Assert.False(Game.Window.VideoPicture.Visible)
                          Assert.True(Game.Field("bEnableEngine"))
                          For iVideo As Integer = 3 To 11                               ' the eleventh video takes slot 1 again
                              ' Each pass requests a reload of the same level, runs two frames to
                              ' act on it and then pumps messages until VideoTimer is switched
                              ' off.
                              Game.SetField("szCHANGELEVEL", "04_boss.xml")
                              Game.Frames(2)
                              Game.Pump(Function() Not Game.Window.VideoTimer.Enabled)
                          Next
                          Assert.Equal(1, CInt(Game.Field("iCurrVideo")))
                          Assert.True(Game.Field("bEnableEngine"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheSetupWindow_EndsTheMessageLoop()
        Game.Play(Me, Sub()
                          Dim tmrClose As New Timer With {.Interval = 200, .Enabled = True}
                          AddHandler tmrClose.Tick, Sub() Application.OpenForms.OfType(Of ZaltaRel.SetupForm)().FirstOrDefault()?.Close()
                          ' No bEnds:=True is passed here, because the test expects Main to return
                          ' once its window closes.
                          Game.CallSub("Main", New Object() {New String() {}})
                      End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheGameWindow_EndsTheProgram()
        Game.Play(Me, Sub()
                          Game.Start("00_prison.xml")
                          ' Closing the game window should end the whole process, which is why
                          ' this test passes bEnds:=True.
                          Game.Window.Close()
                      End Sub, bEnds:=True)
    End Sub

End Class
