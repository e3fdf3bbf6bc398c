Imports System.Drawing
Imports System.IO

''' <summary>On foot: look, move, weapons, use key, pause, quit, screenshot and viewer mode.</summary>
Public Class PlayerTests

#Region "Helpers"
    ''' <summary>Runs frames while the condition holds (at most 300).</summary>
    Private Shared Sub FramesWhile(ByVal fnBusy As Func(Of Boolean))
        ' i starts at 0, so the loop runs at most 300 single frames. If the condition still holds
        ' after that, the loop falls through to the caller's assertions instead of hanging the
        ' run.
        Dim i As Integer
        Do While fnBusy() And i < 300
            Game.Frames(1) : i += 1
        Loop
    End Sub

    Private Shared Function Weapon(ByVal iWeapon As Integer) As Object
        ' Reads one element of the Player's Weapon array by index through Array.GetValue. The
        ' element comes back as Object, so callers read its fields by late binding.
        Return CType(Game.Member("Player", "Weapon"), Array).GetValue(iWeapon)
    End Function

    ''' <summary>The width of the bright text across the middle of the frame on screen (0 if none).</summary>
    Private Shared Function MiddleTextWidth() As Integer
        ' The engine writes the current frame to a temp file. The file is read into a MemoryStream
        ' before the Bitmap is built, so the Bitmap holds no handle on the file and File.Delete
        ' can remove it afterwards.
        Dim szFile As String = Path.GetTempFileName()
        Game.Field("Engine").Screenshot(szFile, 0)
        Dim iLeft As Integer = Integer.MaxValue, iRight As Integer = -1
        Using bmpFrame As New Bitmap(New MemoryStream(File.ReadAllBytes(szFile)))
            ' Scans a band 61 rows high centred on the middle row of the frame. Every pixel whose
            ' red value is above 150 widens the left and right bounds. For example, bright pixels
            ' found only at x=300 and x=420 give a width of 120.
            For y As Integer = bmpFrame.Height \ 2 - 30 To bmpFrame.Height \ 2 + 30
                For x As Integer = 0 To bmpFrame.Width - 1
                    If bmpFrame.GetPixel(x, y).R > 150 Then iLeft = System.Math.Min(iLeft, x) : iRight = System.Math.Max(iRight, x)
                Next
            Next
        End Using
        File.Delete(szFile)
        ' iRight stays at -1 when no pixel passed, which gives 0. A single bright column also
        ' gives 0, because iRight then equals iLeft.
        Return If(iRight < 0, 0, iRight - iLeft)
    End Function
#End Region

#Region "Jobs"
    <Fact>
    Public Sub MouseAndKeys_TurnWalkCrouchAndJumpThePlayer()
        Game.Play(Me, Sub()
                          ' Here viewer mode is allowed by "-Real game mode"; the F12 test shows
                          ' that the same option with + refuses it.
                          Game.Start("01_start.xml", "-Real game mode")
                          Dim sngYaw As Single = Game.Field("vAngle").x
                          ' The second move is 60 pixels right of the first, which gives a purely
                          ' horizontal mouse delta. Three frames let the view apply it before the
                          ' yaw in vAngle.x is compared.
                          Game.MouseMove(100, 100) : Game.MouseMove(160, 100) : Game.Frames(3)
                          Assert.NotEqual(sngYaw, CSng(Game.Field("vAngle").x))

                          ' W walks along the view, D at right angles to it; vPos is what the X: Y: Z: text shows.
                          sngYaw = Game.Field("vAngle").x
                          Dim vStart = Game.Field("vPos")
                          Game.Press(Keys.W, 10)
                          Game.Frames(20)
                          Dim vWalked = Game.Field("vPos")
                          ' Projects the x/z displacement onto the view direction (sin yaw, cos
                          ' yaw). With yaw 0, forward is +z, so a move from z=0 to z=0.3 gives
                          ' 0.3; only a positive value above 0.05 counts as walking forward.
                          Dim sngForward As Single = (vWalked.x - vStart.x) * System.Math.Sin(sngYaw) + (vWalked.z - vStart.z) * System.Math.Cos(sngYaw)
                          Assert.True(sngForward > 0.05, "W walked " & sngForward)
                          Game.Press(Keys.D, 10)
                          Dim vStrafed = Game.Field("vPos")
                          Dim sngAlong As Single = (vStrafed.x - vWalked.x) * System.Math.Sin(sngYaw) + (vStrafed.z - vWalked.z) * System.Math.Cos(sngYaw)
                          ' sngAcross uses the perpendicular (cos yaw, -sin yaw). D must move more
                          ' than 0.05 across and less than 0.01 along. At yaw 0, a move of 0.2 in
                          ' x gives across 0.2 and along 0, while any forward drift of 0.01 or
                          ' more fails.
                          Dim sngAcross As Single = (vStrafed.x - vWalked.x) * System.Math.Cos(sngYaw) - (vStrafed.z - vWalked.z) * System.Math.Sin(sngYaw)
                          Assert.True(System.Math.Abs(sngAcross) > 0.05 And System.Math.Abs(sngAlong) < 0.01, "D moved " & sngAlong & " along, " & sngAcross & " across")

                          ' Left Ctrl lowers the eye while held; let go, it rises back.
                          Dim sngEye As Single = Game.Field("vPos").y
                          ' KeyDown without KeyUp keeps Ctrl held through all ten frames. The eye
                          ' must then sit more than 0.05 below where it started.
                          Game.KeyDown(Keys.LControlKey) : Game.Frames(10)
                          Dim sngCrouched As Single = Game.Field("vPos").y
                          Assert.True(sngCrouched < sngEye - 0.05)
                          Game.KeyUp(Keys.LControlKey)
                          ' The rise counts as finished once sngCrouch is no longer negative; the
                          ' wait is capped at 300 frames.
                          FramesWhile(Function() Game.Member("Player", "sngCrouch") < 0)
                          Assert.True(Game.Field("vPos").y > sngCrouched + 0.05)

                          ' Left Shift jumps: the player rises, then lands back at the eye height it started from.
                          Game.Press(Keys.LShiftKey, 5)
                          ' Read straight after the press, while the player is still in the air.
                          ' The wait that follows lasts until y is back within 0.001 of the start,
                          ' and the height is then compared to 3 decimal places.
                          Assert.True(Game.Field("vPos").y > sngEye + 0.1)
                          FramesWhile(Function() Game.Field("vPos").y > sngEye + 0.001)
                          Assert.Equal(sngEye, CSng(Game.Field("vPos").y), 3)
                      End Sub)
    End Sub

    <Fact>
    Public Sub RightShiftKeyMessage_ReadsAsRightShiftNotLeft()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode")
                          ' Virtual key &H10 alone does not say which Shift was pressed. The
                          ' assertions require the program to tell the side from the second value,
                          ' so only bKeyPressedRShift may be set.
                          Game.PostKeyDown(&H10, 62)          ' Shift, X keycode 62: the right one
                          Game.Frames(2)
                          Assert.True(Game.Field("bKeyPressedRShift"))
                          Assert.False(Game.Field("bKeyPressedLShift"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Keys123_MouseButtonsAndI_DrawFireReloadAndScope()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' Both values are read once at the start. After switching, the put-away
                          ' colt's y must equal vOutPosition's y.
                          Dim aWeapons = Game.Field("PlayerWeapons")
                          Dim vOut = Game.Field("vOutPosition")
                          Assert.Equal(0, CInt(Game.Member("Player", "iSelWeapon")))

                          ' 3: the MP40 is not owned here.
                          Game.Press(Keys.D3)
                          ' The selection stays at 0: a key for a weapon the player does not own
                          ' changes nothing.
                          Assert.Equal(0, CInt(Game.Member("Player", "iSelWeapon")))

                          ' 2 draws the 98k; the colt is put away.
                          Game.Press(Keys.D2)
                          Assert.Equal(1, CInt(Game.Member("Player", "iSelWeapon")))
                          Assert.True(Game.Member("Player", "bPlayerDrawing"))
                          ' The 98k's current animation must be its DrawAnim. The CShort keeps
                          ' both values the same type for Assert.Equal.
                          Assert.Equal(Weapon(1).DrawAnim, CShort(aWeapons(1).GetCurrentAnimation()))
                          Assert.Equal(vOut.y, aWeapons(0).GetPosition().y)
                          ' The click is made only after drawing ends, so that it is not spent
                          ' during the draw.
                          FramesWhile(Function() Game.Member("Player", "bPlayerDrawing"))

                          ' The left button fires one round: the bullet leaves the player.
                          Dim vShot = Game.Field("vPos")
                          Game.Click(MouseButtons.Left)
                          ' A single click must leave 9 rounds. The bullet in slot 1 must then lie
                          ' more than 10 units from the firing point, measured as |dx| + |dz|.
                          Assert.Equal(9, CInt(Weapon(1).CurrentAmmo))
                          Dim vBullet = Game.Field("Bullet")(1).GetPosition()
                          Assert.True(System.Math.Abs(vBullet.x - vShot.x) + System.Math.Abs(vBullet.z - vShot.z) > 10)
                          FramesWhile(Function() Game.Member("Player", "bPlayerShooting"))

                          ' I: scope on; the right button reloads, leaving the scope.
                          Game.Press(Keys.I)
                          Assert.True(Game.Member("Player", "bScopeMode"))
                          Game.Click(MouseButtons.Right)
                          Assert.False(Game.Member("Player", "bScopeMode"))
                          Assert.True(Game.Member("Player", "bPlayerReloading"))
                          ' BarCounter must be 0 when a reload starts.
                          Assert.Equal(0, CInt(Weapon(1).BarCounter))
                      End Sub)
    End Sub

    <Fact>
    Public Sub UseKey_WithinTheScriptDistance_SwitchesTheCrate()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' Crate ID 106 is resolved to its mesh index through the program's own
                          ' helper, and lPhyPlayer(1) gives the player's physics body that is
                          ' moved below.
                          Dim iCrate As Integer = Game.CallSub("Helper_GetMeshIndexFromID", 106)
                          Dim iBody As Integer = Game.Field("lPhyPlayer")(1)
                          ' The crate's body is at (6,1,12); the eye is 0.64 above the player's body.
                          Game.Field("Physics").SetBodyPosition(iBody, 6.0F, 1.0F, 8.5F)
                          ' At z=8.5 the eye is sqrt(3.5² + 0.64²) ≈ 3.56 from the crate's body;
                          ' at z=9.5 it is sqrt(2.5² + 0.64²) ≈ 2.58. E must therefore fail at the
                          ' first spot and work at the second, which puts the script distance
                          ' between those two values.
                          Game.Press(Keys.E, 2)
                          ' The mesh's file name turning into crate_broken.x is the sign that the
                          ' crate was switched.
                          Assert.NotEqual("models\objects\crate_broken.x", Game.Field("Mesh")(iCrate).szFileName)
                          Game.Field("Physics").SetBodyPosition(iBody, 6.0F, 1.0F, 9.5F)
                          Game.Press(Keys.E, 2)
                          Assert.Equal("models\objects\crate_broken.x", Game.Field("Mesh")(iCrate).szFileName)
                      End Sub)
    End Sub

    <Fact>
    Public Sub PauseKey_StopsTheGameAndShowsPaused()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          Dim sngZ As Single = Game.Field("vPos").z
                          Game.Press(Keys.Pause)
                          Assert.True(Game.Field("bPause"))
                          ' The Paused text must be 20 to 150 pixels wide. The quit question in
                          ' the menu test is wider than 150, so the width alone tells the two
                          ' texts apart.
                          Assert.InRange(MiddleTextWidth(), 20, 150)
                          Game.Press(Keys.W, 10)
                          ' W held for ten frames while paused must leave z exactly as it was.
                          ' After unpausing, the text is gone (width 0) and W moves the player
                          ' again.
                          Assert.Equal(sngZ, CSng(Game.Field("vPos").z))
                          Game.Press(Keys.Pause)
                          Assert.Equal(0, MiddleTextWidth())
                          Game.Press(Keys.W, 10)
                          Assert.NotEqual(sngZ, CSng(Game.Field("vPos").z))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Escape_WithoutTheMenu_EndsTheGameAtOnce()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' Escape is held down rather than pressed and released. The run is
                          ' marked bEnds:=True, like the other runs here that end the game.
                          Game.KeyDown(Keys.Escape)
                          Game.Frames(2)
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub Escape_StartedByMenu_AsksThenZQuitsAndEscapeCutsTheCredits()
        Game.Play(Me, Sub()
                          ' With "+Started by menu", Escape asks a question instead of ending the
                          ' game.
                          Game.Start("01_start.xml", "+Started by menu")
                          Game.Press(Keys.Escape)
                          Assert.True(Game.Field("bPause"))
                          Assert.True(MiddleTextWidth() > 150, "the quit question shows")
                          ' N declines: the pause clears and bDoLoop stays True, so play carries
                          ' on.
                          Game.Press(Keys.N)
                          Assert.False(Game.Field("bPause"))
                          Assert.True(Game.Field("bDoLoop"))

                          ' The credits scroll until Escape; then the program ends.
                          Dim iCredits As Integer
                          ' Ticks are counted only once bEndGameLoop is set, 100 ms apart. On the
                          ' fifth tick, about half a second into the credits, Escape is held. If
                          ' the credits are still running at the fiftieth tick, the process prints
                          ' a line and exits with code 5.
                          Dim tmrCredits As New Timer With {.Interval = 100, .Enabled = True}
                          AddHandler tmrCredits.Tick, Sub()
                                                          If Not Game.Field("bEndGameLoop") Then Exit Sub
                                                          iCredits += 1
                                                          If iCredits = 5 Then Game.KeyDown(Keys.Escape)
                                                          If iCredits = 50 Then Console.WriteLine("Escape did not end the credits.") : Environment.Exit(5)
                                                      End Sub
                          ' Escape asks the quit question again, and Z answers it with quit, which
                          ' leads into the credits.
                          Game.Press(Keys.Escape)
                          Game.KeyDown(Keys.Z)
                          Game.Frames(2)
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub X_WritesAScreenshotFile()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' The existing screenshot files are recorded first, so that only the
                          ' files X creates are checked and deleted.
                          Dim szBefore() As String = Directory.GetFiles(".", "Screenshot*.png")
                          Game.Press(Keys.X)
                          Dim szNew() As String = Directory.GetFiles(".", "Screenshot*.png").Except(szBefore).ToArray()
                          Assert.NotEmpty(szNew)
                          ' The name must be "Screenshot", then twelve digits, then ".png".
                          Assert.Matches("Screenshot\d{12}\.png$", szNew(0))
                          For Each szFile As String In szNew : File.Delete(szFile) : Next
                      End Sub)
    End Sub

    <Fact>
    Public Sub F12_SwitchesViewerModeOnlyOutsideRealGameMode()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode")
                          Game.Press(Keys.F12)
                          ' Viewer mode turns gravity to 0 and stops drawing the weapons and the
                          ' HUD.
                          Assert.True(Game.Field("bEngineModeViewer"))
                          Assert.Equal(0.0F, CSng(Game.Field("cGravity")))
                          Assert.False(Game.Member("EngineSettings", "bRenderWeapons"))
                          Assert.False(Game.Member("EngineSettings", "bRenderHUD"))
                          ' Free flight: looking up, W flies up along the view.
                          Dim sngY As Single = Game.Field("vPos").y
                          ' The mouse moves 200 pixels upward to look up. Ten frames of W must
                          ' then change the height by more than 0.05, so movement follows the
                          ' pitch.
                          Game.MouseMove(100, 300) : Game.MouseMove(100, 100) : Game.Frames(3)
                          Game.Press(Keys.W, 10)
                          Assert.True(System.Math.Abs(Game.Field("vPos").y - sngY) > 0.05)
                          Dim vFrom = Game.Field("vPos")
                          Game.AimAt(vFrom.x + 10, vFrom.z + 10)                        ' level, 45 degrees right: as far across as ahead
                          vFrom = Game.Field("vPos")
                          Game.Press(Keys.W, 10)
                          Dim vTo = Game.Field("vPos")
                          ' The x/z ratio may lie 20% either side of 1. For example, 0.5 across
                          ' and 0.45 ahead gives 1.11. If z does not change at all, the ratio is
                          ' infinite and fails the range.
                          Assert.InRange(CDbl((vTo.x - vFrom.x) / (vTo.z - vFrom.z)), 0.8, 1.25)
                          Game.Press(Keys.F12)
                          Assert.False(Game.Field("bEngineModeViewer"))
                          Assert.True(Game.Member("EngineSettings", "bRenderHUD"))

                          ' The level is started again, this time in real game mode, where F12
                          ' must leave viewer mode off.
                          Game.Start("01_start.xml", "+Real game mode")
                          Game.Press(Keys.F12)
                          Assert.False(Game.Field("bEngineModeViewer"))
                      End Sub)
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub Firing_ReloadsAfterAMagazine_RefusesSwitchWhileBusy_AndNothingWhenEmpty()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' The colt reloads after 7 shots: the 8th pull reloads instead of firing.
                          For i As Integer = 1 To 7
                              ' Each shot must finish before the next click, so that every click
                              ' counts as a separate pull.
                              Game.Click(MouseButtons.Left)
                              FramesWhile(Function() Game.Member("Player", "bPlayerShooting"))
                          Next
                          ' Seven shots leave 43 rounds. The eighth click leaves the count at 43
                          ' because it starts a reload instead of firing.
                          Assert.Equal(43, CInt(Weapon(0).CurrentAmmo))
                          Game.Click(MouseButtons.Left)
                          Assert.Equal(43, CInt(Weapon(0).CurrentAmmo))
                          Assert.True(Game.Member("Player", "bPlayerReloading"))
                          Assert.Equal(0, CInt(Weapon(0).BarCounter))
                          ' No switching while reloading.
                          Game.Press(Keys.D2)
                          Assert.Equal(0, CInt(Game.Member("Player", "iSelWeapon")))
                          ' The reload must finish before the colt is emptied, or the next clicks
                          ' would meet a busy weapon.
                          FramesWhile(Function() Game.Member("Player", "bPlayerReloading"))

                          ' Empty: the trigger fires nothing and the right button does not reload.
                          Dim aWeapons As Array = CType(Game.Member("Player", "Weapon"), Array)
                          ' Weapon elements are value types. GetValue returns a boxed copy,
                          ' reflection's SetValue changes that box, and writing the box back into
                          ' the array is what empties the colt the player holds.
                          Dim oColt As ValueType = CType(aWeapons.GetValue(0), ValueType)
                          oColt.GetType().GetField("CurrentAmmo").SetValue(oColt, CShort(0))
                          aWeapons.SetValue(oColt, 0)
                          Game.Click(MouseButtons.Left)
                          ' Neither button may start an action on an empty weapon, and the ammo
                          ' stays at 0.
                          Assert.False(Game.Member("Player", "bPlayerShooting"))
                          Game.Click(MouseButtons.Right)
                          Assert.False(Game.Member("Player", "bPlayerReloading"))
                          Assert.Equal(0, CInt(Weapon(0).CurrentAmmo))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Crouching_SlowsAndBarsJumping_AndThePitchStopsAt09()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          Game.KeyDown(Keys.LControlKey) : Game.Frames(5)
                          ' After five frames with Ctrl held, the speed must be exactly 0.5.
                          Assert.Equal(0.5F, CSng(Game.Member("Player", "sngSpeed")))
                          Dim sngEye As Single = Game.Field("vPos").y
                          Game.Press(Keys.LShiftKey, 5)
                          ' A jump tried while crouched must never lift the eye above its crouched
                          ' height.
                          Assert.True(Game.Field("vPos").y <= sngEye)
                          Game.KeyUp(Keys.LControlKey)

                          ' The mouse moves 2000 pixels down, far beyond any limit. The pitch in
                          ' vAngle.y must stop at exactly 0.9.
                          Game.MouseMove(100, 0) : Game.MouseMove(100, 2000) : Game.Frames(10)
                          Assert.Equal(0.9F, CSng(Game.Field("vAngle").y))
                      End Sub)
    End Sub
#End Region

End Class
