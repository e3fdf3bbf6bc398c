''' <summary>Level scripts, pickups, messages, level change, death and end of game.</summary>
Public Class ScriptTests

#Region "Steps"
    ''' <summary>Starts the level with the cursor at a known place and the view settled.</summary>
    Private Shared Sub StartAt(ByVal szLevel As String, Optional ByVal iHardness As Integer = 2, Optional ByVal bContinue As Boolean = False, Optional ByVal szOptions As String = "")
        ' When szOptions is empty, the option string ends in a trailing comma. iMouseX and the
        ' cursor are reset to 0, because WalkTo adds its turns to iMouseX. Ten frames let the view
        ' settle before any walking.
        Game.Start(szLevel, "-Real game mode,+FPS," & szOptions, iHardness, bContinue)
        Game.iMouseX = 0
        Game.MouseMove(0, 0)
        Game.Frames(10)
    End Sub

    ''' <summary>Turns the player toward (x, z) with the mouse and walks there with W until within sngNear.</summary>
    Private Shared Sub WalkTo(ByVal sngX As Single, ByVal sngZ As Single, Optional ByVal sngNear As Single = 0.5)
        ' Makes up to four turn-and-walk tries. Each try turns by the value TurnToward returns
        ' times 500 pixels, then holds W until the player is within sngNear or the distance grows.
        ' For example, 5, 4.8 … 0.6, 0.7 stops at the overshoot, and the next try turns back
        ' toward the target.
        For iTry As Integer = 1 To 4
            Dim vPos As Object = Game.Field("vPos")
            Dim dDist As Double = Math.Sqrt((sngX - vPos.x) ^ 2 + (sngZ - vPos.z) ^ 2)
            If dDist < sngNear Then Exit For
            Game.iMouseX += CInt(Game.TurnToward(sngX, sngZ) * 500)
            Game.MouseMove(Game.iMouseX, 0)
            Game.Frames(10)
            Game.KeyDown(Keys.W)
            Do
                Game.Frames(1)
                vPos = Game.Field("vPos")
                Dim dNow As Double = Math.Sqrt((sngX - vPos.x) ^ 2 + (sngZ - vPos.z) ^ 2)
                ' A growing distance means the player passed the target or is heading off. In both
                ' cases W is released so that the next try can turn again.
                If dNow < sngNear Or dNow > dDist Then Exit Do
                dDist = dNow
            Loop
            Game.KeyUp(Keys.W)
            ' Ten frames after release let the player come to rest before the next distance is
            ' measured.
            Game.Frames(10)
        Next
    End Sub

    Private Shared Function MeshOf(ByVal iId As Integer) As Object
        Return Game.Field("Meshes")(Game.CallSub("Helper_GetMeshIndexFromID", iId))
    End Function

    Private Shared Function Messages() As String
        ' Joins the szText of every GUITxtArray entry after index 0 with "|" and trims trailing
        ' separators. Entries "A", "B", "" give "A|B". The newest text comes first, as the
        ' crate-then-door order further on shows. An empty slot in the middle would still leave
        ' "||".
        Return String.Join("|", CType(Game.Field("GUITxtArray"), Array).Cast(Of Object)().Skip(1).Select(Function(o) CStr(o.GetType().GetField("szText").GetValue(o)))).TrimEnd("|"c)
    End Function
#End Region

    Private Shared Function Played(ByVal szSound As String) As Boolean
        ' A sound counts as played when its lChannel is nonzero.
        Return Game.Member("Sounds", szSound).lChannel <> 0
    End Function

    Private Shared Function IndexOf(ByVal iId As Integer) As Integer
        Return Game.CallSub("Helper_GetMeshIndexFromID", iId)
    End Function

    <Fact>
    Public Sub DistanceTriggers_MoveRotateShowAndCascadeHide()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml")
                          WalkTo(-6, 6, 1)
                          Game.Frames(10)
                          ' Three trigger spots are checked in turn: near (-6,6) mesh 101 rises to
                          ' y 4; near (-6,12) mesh 102 turns to 90 while 104 is still hidden; near
                          ' (-6,18) mesh 104 shows and 105 hides. The message list, newest first,
                          ' records all three.
                          Assert.Equal(4.0F, CSng(MeshOf(101).GetPosition().y))
                          WalkTo(-6, 12, 1)
                          Assert.Equal(90.0F, CSng(MeshOf(102).GetRotation().y))
                          Assert.False(MeshOf(104).IsEnabled())
                          WalkTo(-6, 18, 1)
                          Game.Frames(5)
                          Assert.True(MeshOf(104).IsEnabled())
                          Assert.False(MeshOf(105).IsEnabled())
                          Assert.StartsWith("A block vanishes.|A block appears.|The block turns.", Messages())
                      End Sub)
    End Sub

    <Fact>
    Public Sub UseKey_LockedDoorText2ThenKeyText1_VisgroupsAndLiftSprite()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml", szOptions:="+God mode")      ' the enemy's shots do not end the walk
                          ' E at the door without the key gives only the locked text. After the
                          ' key pickup at (-12,30) sets item 5, E gives the unlocked text and
                          ' starts door 107's ambient sound.
                          WalkTo(6, 4, 0.7)
                          Game.Press(Keys.E, 3)
                          Assert.Equal("The door is locked.", Messages())
                          WalkTo(-12, 30, 1)
                          Assert.True(Game.Field("PlayerItems")(5).bHasIt)
                          WalkTo(6, 4, 0.7)
                          Game.Press(Keys.E, 3)
                          Assert.StartsWith("The door is unlocked.", Messages())
                          Assert.NotEqual(0, CInt(Game.Field("Mesh")(IndexOf(107)).Mesh_Script.sAmbient.lChannel))
                          WalkTo(6, 16, 0.7)
                          Game.Press(Keys.E, 3)
                          ' E at (6,16) hides mesh 118 and stops actor 1 from rendering. E at
                          ' (6,22) undoes both, so the two scripts drive the same group in
                          ' opposite directions.
                          Assert.False(MeshOf(118).IsEnabled())
                          Assert.True(Game.Field("Actor")(1).bNoRenderActor)
                          WalkTo(6, 22, 0.7)
                          Game.Press(Keys.E, 3)
                          Assert.True(MeshOf(118).IsEnabled())
                          Assert.False(Game.Field("Actor")(1).bNoRenderActor)
                          WalkTo(6, 34.6, 0.4)
                          Game.Press(Keys.E, 3)
                          ' The lift's sprite may become active a few frames after the press, so
                          ' it is polled for up to 20 frames.
                          For i As Integer = 1 To 20
                              If Game.Field("Mesh")(IndexOf(114)).Mesh_Script.ScriptSprite.bSpriteActive Then Exit For
                              Game.Frames(1)
                          Next
                          Assert.True(Game.Field("Mesh")(IndexOf(114)).Mesh_Script.ScriptSprite.bSpriteActive)
                          Assert.Equal(4.0F, CSng(MeshOf(114).GetPosition().y))
                          Game.Frames(20)
                          Assert.Equal(1, CInt(Game.Field("Mesh")(IndexOf(114)).Mesh_Script.intRepeatCounter))    ' one of its two runs, not one a frame after
                      End Sub)
    End Sub

    <Fact>
    Public Sub BulletHit_ExplodesBarrelAfterItsDelay_WithSound()
        Game.Play(Me, Sub()
                          ' With no actors, only the barrel can hurt the player.
                          StartAt("01_start.xml", szOptions:="+No actors")
                          WalkTo(0, 16, 0.5)
                          Game.AimAt(0, 24)                                 ' at the barrel
                          Game.Click(MouseButtons.Left)
                          ' Straight after the shot, the trigger has counted once but health is
                          ' still 100. The explosion comes after the script's delay, and thirty
                          ' frames later health must have fallen by 20 to 30.
                          Assert.Equal(1, CInt(Game.Field("Mesh")(IndexOf(108)).Mesh_Script.intTriggerCounter))
                          Assert.Equal(100, CInt(Game.Member("Player", "iHealth")))
                          Game.Frames(30)
                          Assert.InRange(CInt(Game.Member("Player", "iHealth")), 70, 80)
                          Assert.Contains("The barrel explodes.", Messages())
                          Dim oScript As Object = Game.Field("Mesh")(IndexOf(108)).Mesh_Script
                          Assert.NotEqual(0, CInt(oScript.sAmbient.lChannel))
                      End Sub)
    End Sub

    <Fact>
    Public Sub CollideTrigger_Ladder_WClimbsIt()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml", szOptions:="+No actors")
                          ' The ladder (mesh 109, 2 x 6 x 1) stands at (12,3,12); the player walks into it from 3 in front.
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 12.0F, 1.0F, 9.0F)
                          Game.AimAt(12, 12)
                          Dim sngEye As Single = Game.Field("vPos").y
                          Game.KeyDown(Keys.W)
                          ' W is held for up to 1500 frames until the eye is more than 0.5 above
                          ' where it started. z must end within 0.5 of the ladder's 12.
                          FramesUntil(Function() Game.Field("vPos").y > sngEye + 0.5, 1500)
                          Game.KeyUp(Keys.W)
                          Assert.InRange(CSng(Game.Field("vPos").z), 11.5F, 12.5F)
                          Assert.True(Game.Field("vPos").y > sngEye + 0.5, "W did not climb the ladder")
                      End Sub)
    End Sub

    <Fact>
    Public Sub Pickups_HealthArmorAmmoWeaponItem()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml", szOptions:="+No actors")
                          ' Health is set to 50 so that the pack applies: 50 + 25 = 75. The pickup
                          ' mesh must then be disabled and the health sound must play.
                          Game.SetMember("Player", "iHealth", CShort(50))
                          WalkTo(-12, 6, 1)
                          Assert.Equal(75, CInt(Game.Member("Player", "iHealth")))
                          Assert.True(Played("sGetHealth"))
                          Assert.False(MeshOf(120).IsEnabled())
                          WalkTo(-12, 12, 1)
                          Assert.Equal(125, CInt(Game.Member("Player", "iArmor")))
                          Dim iColtAmmo As Integer = Game.Member("Player", "Weapon")(0).CurrentAmmo
                          WalkTo(-12, 18, 1)
                          ' The colt's ammo is read before the pickup, so only the +20 the pickup
                          ' gives is checked, whatever the count was.
                          Assert.Equal(iColtAmmo + 20, CInt(Game.Member("Player", "Weapon")(0).CurrentAmmo))
                          WalkTo(-12, 24, 1)
                          ' The MP40's slot is looked up by name through the program. Picking it
                          ' up must both grant it and put it in hand.
                          Dim iMp40 As Integer = Game.CallSub("Weapon_GetWeapon", "mp40")
                          Assert.True(Game.Member("Player", "Weapon")(iMp40).bHasIt)
                          Assert.Equal(iMp40, CInt(Game.Member("Player", "iSelWeapon")))
                          Assert.False(MeshOf(123).IsEnabled())
                          WalkTo(-12, 30, 1)
                          Assert.True(Game.Field("PlayerItems")(5).bHasIt)
                          Assert.False(MeshOf(124).IsEnabled())
                          Assert.StartsWith("You found a key.", Messages())
                      End Sub)
    End Sub

    <Fact>
    Public Sub RefusedHealthPickup_StaysUntilThePlayerIsHurt()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml", szOptions:="+No actors")
                          ' At full health the pack is refused: health stays 100 and the mesh
                          ' stays enabled. Stepping away to (-12,0) and back lets the same pickup
                          ' fire again, and 88 + 25 is capped at 100.
                          WalkTo(-12, 6, 1)
                          Assert.Equal(100, CInt(Game.Member("Player", "iHealth")))
                          Assert.True(MeshOf(120).IsEnabled())
                          WalkTo(-12, 0, 1)
                          Game.SetMember("Player", "iHealth", CShort(88))
                          WalkTo(-12, 6, 1)
                          Assert.Equal(100, CInt(Game.Member("Player", "iHealth")))       ' 88 + 25 fills to 100, no higher
                          Assert.False(MeshOf(120).IsEnabled())
                      End Sub)
    End Sub

    <Fact>
    Public Sub Messages_PushDownExpireAndAreNotRepeated()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml")
                          WalkTo(6, 4, 0.7)
                          Game.Press(Keys.E, 3)
                          ' A second E on the same door adds no second copy of the locked text.
                          Game.Press(Keys.E, 3)
                          Assert.Equal("The door is locked.", Messages())
                          Threading.Thread.Sleep(500) : Game.Frames(1)      ' the two texts are half a second apart at least
                          WalkTo(6, 10, 0.7)
                          Game.Press(Keys.E, 3)
                          ' The newest text comes first. The older text must expire first, polled
                          ' for up to 5000 frames, and then the list must empty within the same
                          ' bound.
                          Assert.Equal("The crate breaks.|The door is locked.", Messages())
                          For i As Integer = 1 To 1000
                              If Not Messages().Contains("locked") Then Exit For
                              Game.Frames(5)
                          Next
                          Assert.Equal("The crate breaks.", Messages())
                          For i As Integer = 1 To 1000
                              If Messages() = "" Then Exit For
                              Game.Frames(5)
                          Next
                          Assert.Equal("", Messages())
                      End Sub)
    End Sub

    <Fact>
    Public Sub LevelScript_LoadsTheNextLevelAndSaves_ContinueResumesIt()
        Game.Play(Me, Sub()
                          ' Hardness 3, the 98k drawn with key 2, and health 60 give known values
                          ' for the save. The first four lines of data.dat must be the level, the
                          ' hardness, the health and the selected slot.
                          StartAt("01_start.xml", 3, szOptions:="+No actors")
                          Game.Press(Keys.D2, 3)
                          Game.SetMember("Player", "iHealth", CShort(60))
                          WalkTo(12, 28, 0.7)
                          Game.Press(Keys.E, 3)
                          Game.Frames(5)
                          Assert.Equal("00_prison.xml", Game.Member("EngineSettings", "szLevel"))
                          Assert.Equal(4, CInt(Game.Field("intNumMeshes")))
                          Dim szFile As String = Application.StartupPath & "\data\data.dat"
                          ' The path is built with backslashes and turned into forward slashes
                          ' before every file access.
                          Dim szLines() As String = IO.File.ReadAllLines(szFile.Replace("\", "/"))
                          Assert.Equal({"00_prison.xml", "3", "60", "1"}, szLines.Take(4).ToArray())
                          ' The Continue start asks for hardness 1. The saved 3 must win, and the
                          ' level, health and weapon must all come from the save.
                          StartAt("01_start.xml", 1, bContinue:=True)
                          Assert.Equal("00_prison.xml", Game.Member("EngineSettings", "szLevel"))
                          Assert.Equal(3, CInt(Game.Member("EngineSettings", "GameHardness")))
                          Assert.Equal(60, CInt(Game.Member("Player", "iHealth")))
                          Assert.Equal(1, CInt(Game.Member("Player", "iSelWeapon")))
                          Assert.True(Game.Member("Player", "Weapon")(1).bHasIt)
                          Game.Window.Focus()
                          ' The player's body is moved to (0,1,10), where E at the prison leads
                          ' back to 01_start.xml and writes data.dat again.
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 0.0F, 1.0F, 10.0F)
                          Game.Press(Keys.E, 3)                                         ' the prison's way back saves again
                          Game.Frames(5)
                          Assert.Equal("01_start.xml", IO.File.ReadAllLines(szFile.Replace("\", "/"))(0))
                          ' The save is removed so that no later run continues from it.
                          IO.File.Delete(szFile.Replace("\", "/"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Continue_ThenDeath_StartsTheDieLevelAfreshNotFromTheSave()
        Game.Play(Me, Sub()
                          Dim szFile As String = (Application.StartupPath & "\data\data.dat").Replace("\", "/")
                          ' Writes a save by hand whose first four lines follow the format the
                          ' previous test reads back.
                          IO.File.WriteAllLines(szFile, {"00_prison.xml", "3", "60", "1", "True", "20", "True", "10", "False", "0"})
                          StartAt("01_start.xml", bContinue:=True)
                          ' The save is deleted right after the start. Health 60 confirms that
                          ' Continue used it.
                          IO.File.Delete(szFile)
                          Assert.Equal(60, CInt(Game.Member("Player", "iHealth")))
                          Game.SetMember("Player", "iHealth", CShort(0))
                          ' Health 0 causes a death. A fresh load shows when health becomes
                          ' positive again, waited for up to 500 frames. Health 100 and no 98k
                          ' show that the die level started anew.
                          FramesUntil(Function() Game.Member("Player", "iHealth") > 0, 500)
                          Assert.Equal(100, CInt(Game.Member("Player", "iHealth")))
                          Assert.False(Game.Member("Player", "Weapon")(1).bHasIt)    ' the prison grants the colt alone
                      End Sub)
    End Sub

    <Fact>
    Public Sub Death_FadesOutAndLoadsThePrisonWithWeaponsRefilled()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml")
                          WalkTo(0, -32, 0.7)
                          ' Walking to (0,-32) leads to the death. The level name is polled up to
                          ' 1000 times, five frames apart, until the prison is loaded.
                          For i As Integer = 1 To 1000
                              If Game.Member("EngineSettings", "szLevel") = "00_prison.xml" Then Exit For
                              Game.Frames(5)
                          Next
                          Game.Frames(2)
                          Assert.Equal(4, CInt(Game.Field("intNumMeshes")))
                          Dim aWeapons As Array = Game.Member("Player", "Weapon")
                          Assert.True(aWeapons(0).bHasIt)
                          Assert.Equal(20, CInt(aWeapons(0).CurrentAmmo))
                          Assert.False(aWeapons(1).bHasIt)
                          ' The 98k is not owned but still refilled to its MaxAmmo, and the colt
                          ' is given 20 rounds.
                          Assert.Equal(CInt(aWeapons(1).MaxAmmo), CInt(aWeapons(1).CurrentAmmo))
                          Assert.Equal(100, CInt(Game.Member("Player", "iHealth")))
                          Assert.Equal(0, CInt(Game.Member("Player", "iSelWeapon")))    ' the die level's default weapon is in hand
                      End Sub)
    End Sub

    <Fact>
    Public Sub BlackoutAction_FadesOutThenCreditsEndTheGame()
        Game.Play(Me, Sub()
                          StartAt("01_start.xml")
                          WalkTo(12, 34, 0.7)
                          Game.Press(Keys.E, 3)
                          ' The loop offers 1000 frames, and the game must end somewhere within
                          ' them.
                          For i As Integer = 1 To 100
                              Game.Frames(10)
                          Next
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub LastLevel_DeathPlaysTheLostVideoThenCreditsEndTheGame()
        Game.Play(Me, Sub()
                          StartAt("04_boss.xml")
                          Game.SetMember("Player", "iHealth", CShort(0))
                          For i As Integer = 1 To 100
                              Game.Frames(10)
                              ' DoEvents lets pending window messages be handled between the
                              ' batches of frames.
                              Application.DoEvents()
                          Next
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub LastLevel_BossDeathPlaysTheWonVideoThenCreditsEndTheGame()
        Game.Play(Me, Sub()
                          StartAt("04_boss.xml")
                          Dim aActors As Array = Game.Field("Actor")
                          ' The actor is a value type: the boxed copy is changed and written back
                          ' into the array, as with the colt earlier.
                          Dim oBoss As ValueType = aActors.GetValue(0)
                          oBoss.GetType().GetField("intActorHealth").SetValue(oBoss, CShort(0))
                          aActors.SetValue(oBoss, 0)
                          For i As Integer = 1 To 100
                              Game.Frames(10)
                              Application.DoEvents()
                          Next
                      End Sub, bEnds:=True)
    End Sub

    <Fact>
    Public Sub CustomScript3_CampGateOpensWithItems30To32()
        Game.Play(Me, Sub()
                          StartAt("03_campgate.xml")
                          ' Level 03 enables custom script 3 when it loads.
                          Assert.True(Game.Field("bCustomScriptEnabled")(3))
                          ' At the gate (0,9.5) the hint text shows and gate 20037 stays at -97.
                          ' After the three walks, the gate must stand at -94.1 and mesh 2315 at
                          ' -97.36, with sound 1 of internal script 3 playing.
                          WalkTo(0, 9.5, 0.3)
                          Assert.Contains("I would need to open this gate somehow...", Messages())
                          Assert.Equal(-97.0F, CSng(MeshOf(20037).GetPosition().y))
                          WalkTo(-8, 0, 1)
                          WalkTo(8, 0, 1)
                          WalkTo(0, -8, 1)
                          Game.Frames(5)
                          Assert.Equal(-94.1F, CSng(MeshOf(20037).GetPosition().y))
                          Assert.Equal(-97.36F, CSng(MeshOf(2315).GetPosition().y))
                          Assert.NotEqual(0, CInt(Game.Field("InternalScripts")(3).sInternal_Sound(1).lChannel))
                      End Sub)
    End Sub

End Class
