Imports System.Reflection
Imports System.Drawing

''' <summary>Enemy AI, internal AI scripts, the actor debug overlay and vehicles.</summary>
Public Class AiVehicleTests

#Region "Helpers"
    ''' <summary>A field of actor iActor, e.g. "Actor_State" or "vAPos.z".</summary>
    Private Shared Function ActorValue(ByVal iActor As Integer, ByVal szPath As String) As Object
        ' Takes element iActor of the game's Actor array, then follows szPath one dotted name at a
        ' time through public or non-public instance fields. Each step reads a boxed copy, so this
        ' can only read, never write. A misspelt name makes GetField return Nothing, and the next
        ' GetValue throws.
        Dim oValue As Object = CType(Game.Field("Actor"), Array).GetValue(iActor)
        For Each szName As String In szPath.Split("."c)
            oValue = oValue.GetType().GetField(szName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(oValue)
        Next
        Return oValue
    End Function

    Private Shared Function PlayerWeapon(ByVal iWeapon As Integer, ByVal szMember As String) As Object
        Dim oWeapon As Object = CType(Game.Member("Player", "Weapon"), Array).GetValue(iWeapon)
        ' Plain GetField finds public fields only, so szMember must name a public field of the
        ' weapon entry.
        Return oWeapon.GetType().GetField(szMember).GetValue(oWeapon)
    End Function
#End Region

    <Fact>
    Public Sub Enemy_SearchesAttacksAndReloads_ItsShotsHitThePlayer()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "+God mode")
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 4.0F, 1.0F, 20.0F)     ' the barrel is not in the way
                          ' The waits run in order and share no deadline: up to 600 frames to
                          ' reach the attack state, then up to 600 more to face the player, then
                          ' up to 3000 to reach the reload action.
                          Assert.True(FramesUntil(Function() ActorValue(0, "Actor_State").ToString() = "AI_Actor_State_ATTACK", 600), "never attacked")
                          Assert.True(FramesUntil(Function() ActorValue(0, "bPlayerInFov"), 600), "never turned to the player")
                          Assert.True(FramesUntil(Function() ActorValue(0, "Actor_Action").ToString() = "AI_Actor_Action_ATTACK_Reload", 3000), "never reloaded")
                          Assert.True(ActorValue(0, "intActorAmmo") <= 120 - 32)
                          Assert.True(Game.Field("sDummyCounter") > 0, "the enemy's shots did not hit")     ' god mode keeps the health at 100
                      End Sub)
    End Sub

    <Fact>
    Public Sub LeftClicks_AimedAtTheEnemy_WoundAndKillIt_ItsWeaponIsTaken()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml")
                          ' Behind the enemy, which stands at (0,1,46) facing away.
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 0.0F, 1.0F, 36.0F)
                          Game.iMouseX = 0
                          ' The result is not asserted, so if bPlayerDrawing is still set after
                          ' 300 frames the test goes on and the click below may do nothing.
                          FramesUntil(Function() Not Game.Member("Player", "bPlayerDrawing"), 300)
                          Game.AimAt(0, 46)
                          Game.Click(MouseButtons.Left)
                          Assert.True(ActorValue(0, "intActorHealth") < 90, "the shot did not wound")
                          ' Up to ten more shots. Each one re-aims at the actor's x and z as read
                          ' at that moment, stops early once health is 0 or less, and then waits
                          ' for both shooting and reloading to clear before the next click.
                          For iShot As Integer = 1 To 10
                              If ActorValue(0, "intActorHealth") <= 0 Then Exit For
                              Game.AimAt(ActorValue(0, "vAPos.x"), ActorValue(0, "vAPos.z"))
                              Game.Click(MouseButtons.Left)
                              FramesUntil(Function() Not Game.Member("Player", "bPlayerShooting") And Not Game.Member("Player", "bPlayerReloading"), 300)
                          Next
                          Assert.True(FramesUntil(Function() ActorValue(0, "Actor_Action").ToString() = "AI_Actor_Action_DIE_BeDead", 300), "never died")
                          ' The index comes from the game's own lookup, so the test does not
                          ' depend on where mp40 sits in the weapon list.
                          Dim iMp40 As Integer = Game.CallSub("Weapon_GetWeapon", "mp40")
                          ' Checking that the weapon is not yet owned makes the later bHasIt check
                          ' prove that it was picked up from the body.
                          Assert.False(PlayerWeapon(iMp40, "bHasIt"))
                          ' W stays held until the weapon is taken or 1500 frames pass, so the
                          ' player walks on to the body.
                          Game.KeyDown(Keys.W)
                          Assert.True(FramesUntil(Function() PlayerWeapon(iMp40, "bHasIt"), 1500), "no weapon taken from the body")
                          Game.KeyUp(Keys.W)
                          Assert.Equal(iMp40, CInt(Game.Member("Player", "iSelWeapon")))
                          ' Integer division rounds the half down, so a MaxAmmo of 31 needs at
                          ' least 15.
                          Assert.True(PlayerWeapon(iMp40, "CurrentAmmo") >= PlayerWeapon(iMp40, "MaxAmmo") \ 2)
                      End Sub)
    End Sub

    <Fact>
    Public Sub PriestScript3_SpeaksWhenThePlayerIsNearThenMovesOn()
        Game.Play(Me, Sub()
                          Game.Start("00_prison.xml")
                          ' Actor_Internal_State arrives as Object, so "= 2" is a late-bound
                          ' comparison made each frame.
                          Assert.True(FramesUntil(Function() ActorValue(0, "Actor_Internal_State") = 2, 100), "script 3 never left its first state")
                          ' NewHandle in the sound stub increments before returning, so real
                          ' handles start at 1. A zero lSound therefore means the first internal
                          ' sound was never created.
                          Assert.NotEqual(0, CInt(ActorValue(0, "sInternal_Sound").GetValue(0).lSound))
                          Assert.True(FramesUntil(Function() ActorValue(0, "bInternal_Bool").GetValue(1), 300), "the second line was never spoken")
                      End Sub)
    End Sub

    <Fact>
    Public Sub Hardness_ScalesActorHealthAndDamage()
        Game.Play(Me, Sub()
                          ' Index 0 of both arrays stays unused, so each slot matches its hardness
                          ' level of 1 to 3.
                          Dim iHealth(3), iDamage(3) As Integer
                          For iHardness As Integer = 1 To 3
                              ' Each Start reloads the level at the given hardness, so every
                              ' reading comes from a fresh actor 0.
                              Game.Start("01_start.xml", iHardness:=iHardness)
                              iHealth(iHardness) = ActorValue(0, "intActorHealth")
                              iDamage(iHardness) = ActorValue(0, "Weapon.NormalShot")
                          Next
                          Assert.Equal({50, 90, 120}, {iHealth(1), iHealth(2), iHealth(3)})
                          Assert.Equal({2, 7, 12}, {iDamage(1), iDamage(2), iDamage(3)})
                      End Sub)
    End Sub

    <Fact>
    Public Sub BossScript10_RunsItsDialogueWhenThePlayerComesNear()
        Game.Play(Me, Sub()
                          Game.Start("04_boss.xml")
                          Assert.True(ActorValue(0, "bInternalAIScript"))
                          Assert.Equal(10S, CShort(ActorValue(0, "iInternalAIScript")))
                          Game.Frames(20)
                          ' Twenty frames after loading, with the player still standing where the
                          ' level put them, the script must still be in its waiting state of -1.
                          Assert.Equal(-1, CInt(ActorValue(0, "Actor_Internal_State")))
                          Game.KeyDown(Keys.W)
                          ' The lines have no length here, so the dialogue runs through to its last state at once.
                          Assert.True(FramesUntil(Function() ActorValue(0, "Actor_Internal_State") = 5, 600), "the boss never spoke")
                          Game.KeyUp(Keys.W)
                          ' These two checks run after the dialogue's last state: the boss's
                          ' weapon range is set to 1, and the player is free to move again.
                          Assert.Equal(1, CInt(ActorValue(0, "Weapon.MaxDistance")))
                          Assert.False(Game.Member("Player", "bNoMoveAllowed"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ActorDebug_ShowsTheSelectedActorsPanel_NumPlusMinusSelect()
        Game.Play(Me, Sub()
                          ' The option string turns "Real game mode" off and "Actor debug" on, so
                          ' the panel is drawn and NumPad plus and minus change intSelectedActor.
                          Game.Start("01_start.xml", "-Real game mode,+Actor debug")
                          Dim bmpFirst As Bitmap = PanelShot()
                          Game.Press(Keys.Add)
                          Assert.Equal(1S, CShort(Game.Field("intSelectedActor")))
                          Dim bmpSecond As Bitmap = PanelShot()
                          Game.Press(Keys.Subtract)
                          Assert.Equal(0S, CShort(Game.Field("intSelectedActor")))
                          ' And evaluates both HasGreen calls, so both shots are scanned even when
                          ' the first has no green.
                          Assert.True(HasGreen(bmpFirst) And HasGreen(bmpSecond), "no panel drawn")
                          Assert.False(SamePixels(bmpFirst, bmpSecond), "the panel did not change with the actor")
                      End Sub)
    End Sub

    ''' <summary>The value column of the actor panel (state, action and health rows) as the window last showed it.</summary>
    Private Shared Function PanelShot() As Bitmap
        ' GetTempFileName creates an empty file that Screenshot then overwrites. Clone copies the
        ' 200 by 180 region into a new Bitmap, which stays valid after the Using block disposes
        ' the loaded image and releases the file.
        Dim szFile As String = IO.Path.GetTempFileName()
        Game.Field("Engine").Screenshot(szFile, 0)
        Using bmp As New Bitmap(szFile)
            Return bmp.Clone(New Rectangle(150, 80, 200, 180), bmp.PixelFormat)
        End Using
    End Function

    Private Shared Function HasGreen(ByVal bmp As Bitmap) As Boolean
        For x As Integer = 0 To bmp.Width - 1
            ' Only the top 31 rows of the crop are scanned. A pixel counts as green when G is
            ' above 200 and R and B are both below 80, so (0,255,0) passes and (128,255,128) does
            ' not.
            For y As Integer = 0 To 30
                Dim c As Color = bmp.GetPixel(x, y)
                If c.G > 200 And c.R < 80 And c.B < 80 Then Return True
            Next
        Next
        Return False
    End Function

    Private Shared Function SamePixels(ByVal bmp1 As Bitmap, ByVal bmp2 As Bitmap) As Boolean
        ' This loops over bmp1's size and assumes bmp2 is at least as large; both come from
        ' PanelShot at 200 by 180.
        For x As Integer = 0 To bmp1.Width - 1
            For y As Integer = 0 To bmp1.Height - 1
                If bmp1.GetPixel(x, y) <> bmp2.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub Vehicle_StartsInIt_DrivesSteersTurnsTurretMovesCameraAndLeaves()
        Game.Play(Me, Sub()
                          Game.Start("02_vehicle.xml")
                          Assert.True(Game.Field("bEngineModeInVehicle"))
                          Dim vStart = Game.Field("vPos")
                          Game.Press(Keys.W, 40)
                          Dim vDriven = Game.Field("vPos")
                          Assert.True(vDriven.z > vStart.z + 1, "W did not drive forward")
                          Game.Frames(20)
                          ' Once W is released the vehicle must stop: after 20 idle frames, z must
                          ' equal vDriven.z to 3 decimal places.
                          Assert.Equal(vDriven.z, Game.Field("vPos").z, 3)
                          Game.Press(Keys.S, 20)
                          Assert.True(Game.Field("vPos").z < vDriven.z, "S did not reverse")
                          ' D is held across the whole W press, so the vehicle steers while it
                          ' drives. x must then end more than 0.2 to the right of the start.
                          Game.KeyDown(Keys.D) : Game.Press(Keys.W, 60) : Game.KeyUp(Keys.D)
                          Assert.True(Game.Field("vPos").x > vStart.x + 0.2, "D did not steer right")
                          ' Attachment 1 (gun, x axis) stops at its upper limit of 20 degrees.
                          Game.Press(Keys.NumPad6, 30)
                          Dim oVehicle As Object = CType(Game.Field("Vehicles"), Array).GetValue(0)
                          Dim vGun = CType(oVehicle.vAttachmentRot, Array).GetValue(1)
                          ' The rotation is stored in radians: 0.349 × 180 / π gives 20.0, which
                          ' is compared to 2 decimal places.
                          Assert.Equal(20.0, vGun.x * 180 / System.Math.PI, 2)
                          Dim sngAlt As Single = Game.Field("lVehAlt"), sngRot As Single = Game.Field("lVehRot")
                          Game.Press(Keys.I, 3) : Game.Press(Keys.J, 3)
                          Assert.True(Game.Field("lVehAlt") > sngAlt And Game.Field("lVehRot") > sngRot)
                          Game.Press(Keys.B)
                          Assert.False(Game.Field("bEngineModeInVehicle"))
                          Dim vLeft = Game.Field("vPos")
                          Game.Press(Keys.W, 20)
                          ' Or evaluates both axes and accepts movement along either one, since
                          ' walking off may not follow the z axis.
                          Assert.True(Game.Field("vPos").z <> vLeft.z Or Game.Field("vPos").x <> vLeft.x, "the player did not walk on")
                          ' The second argument is the level's attachments element, and the empty
                          ' third argument removes it, giving a new level file whose name is
                          ' returned.
                          Dim szLevel As String = Game.LevelVariant("02_vehicle.xml", "<attachments hasit=""1""><attachment id=""0"" axis=""y"" limit1=""-999"" limit2=""0"" speed=""1"">turret</attachment><attachment id=""1"" axis=""x"" limit1=""-10"" limit2=""20"" speed=""1"">gun</attachment></attachments>", "")
                          Game.Start(szLevel)                                           ' a vehicle with no attachments element has a static chassis
                          ' The variant is deleted only after Start has loaded it, so the levels
                          ' folder keeps just the shipped files.
                          IO.File.Delete(IO.Path.Combine(Application.StartupPath, "levels", szLevel))
                          oVehicle = CType(Game.Field("Vehicles"), Array).GetValue(0)
                          Assert.False(oVehicle.bHasAttachment)
                          Assert.NotNull(oVehicle.Vehicle_ChassisS)
                      End Sub)
    End Sub
End Class
