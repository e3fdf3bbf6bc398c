Imports System.IO

''' <summary>The start: Sub Main, the setup window, the game window and its videos.</summary>
Public Class StartTests

    <Fact>
    Public Sub SubMain_OpensTheSetupWindow()
        Game.Play(Me, Sub()
                          Dim tmrCheck As New Timer With {.Interval = 200, .Enabled = True}
                          AddHandler tmrCheck.Tick, Sub()
                                                        Dim frmSetup As ZaltaRel.SetupForm = Application.OpenForms.OfType(Of ZaltaRel.SetupForm)().FirstOrDefault()
                                                        If frmSetup Is Nothing OrElse Not frmSetup.Visible Then Exit Sub
                                                        Environment.Exit(If(frmSetup.cboLevel.Items.Contains("01_start.xml"), 0, 1))
                                                    End Sub
                          Game.CallSub("Main", New Object() {New String() {}})
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub NewGame_BuildsTheChosenLevelWithItsSettings()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", iHardness:=3)
                          Assert.Equal("01_start.xml", Game.Member("EngineSettings", "szLevel"))
                          Assert.Equal(3, CInt(Game.Member("EngineSettings", "GameHardness")))
                          Assert.True(Game.Field("intNumMeshes") > 10)
                          Assert.True(Game.Field("intNumActors") >= 2)
                          Assert.True(Game.Field("bDoLoop"))
                      End Sub)
    End Sub

End Class
