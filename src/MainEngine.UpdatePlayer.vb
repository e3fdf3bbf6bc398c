' Drives the first-person player each frame. Update_Player turns mouse and movement input into
' camera angles and a velocity for the active physics body, places the camera at that body's eye
' height, and mirrors the camera position into vPos. Update_PlayerFall and Update_PlayerJump then
' use vPos in a downward collision ray to measure height above ground. Update_PlayerCheck runs the
' death fade, respawn and end-game videos. Crouching swaps the active body through
' Update_PlayerChangeDummy, and Check_Areas kills a player who leaves a polygon in the x–z plane.
' Shared state is the module fields plus Player, vPos and vAngle.
Partial Module MainEngine
    '************************************************************************************************************
    '-----------------------------------------------[CONSTANTS]------------------------------------------------
    '************************************************************************************************************
    Private Const PI As Double = 3.14159265358979
    ' Program Definitions
    Private intSVehicle As Short
    ''' <summary>
    ''' Ladder flag. Update_Player clears it at the end of every call, so ladder mode only lasts
    ''' while it is set again before each call.
    ''' </summary>
    Private bEngineModePlayerLadder As Boolean
    ''' <summary>
    ''' Set when a death happens with strDieLevel equal to "LASTLEVEL"; the next completed death
    ''' then plays the loss video instead of respawning.
    ''' </summary>
    Private bEndGameLevel As Boolean
    ''' <summary>
    ''' Latches after the first call that sees the player dead, so the fade and death sound start
    ''' only once while the fade runs.
    ''' </summary>
    Private bBlackOutPlayerDead As Boolean

    'Main Variables

    Private vOlPos As MTV3D65.TV_3DVECTOR
    ''' <summary>
    ''' Movement input: x is forward/back and z is strafe. Update_Player halves both each call, so
    ''' input decays unless it is fed again.
    ''' </summary>
    Private vMove As MTV3D65.TV_3DVECTOR
    ''' <summary>
    ''' Smoothed rotation speed: mouse deltas are added here, it is damped, and it is then
    ''' integrated into vAngle.
    ''' </summary>
    Private vRotate As MTV3D65.TV_3DVECTOR
    ''' <summary>
    ''' Corners of the allowed area, tested by InsidePolygon in x and z only.
    ''' </summary>
    Private vBOPoints() As MTV3D65.TV_3DVECTOR
    ''' <summary>
    ''' When set, Check_Areas kills the player outside vBOPoints.
    ''' </summary>
    Private bBlackOut As Boolean

    ''' <summary>
    ''' Mouse deltas for x (yaw) and y (pitch); they are read but not set in this procedure.
    ''' </summary>
    Private Mx As Integer, My_Renamed As Integer

    'Player Engine Variables

    Private lVehRot As Single
    ''' <summary>
    ''' lVehAlt lifts both vehicle camera offsets, and lVehRot is the orbit angle passed to
    ''' RotateAroundMesh.
    ''' </summary>
    Private lVehAlt As Single

    'Physics

    'Physic Objects

    Private Sub Update_Player()
        Dim ApplyForce As MTV3D65.TV_3DVECTOR
        Dim ApplyReverseForce As MTV3D65.TV_3DVECTOR
        Dim vecForce As MTV3D65.TV_3DVECTOR
        Dim vecI As MTV3D65.TV_3DVECTOR
        Dim vecL As MTV3D65.TV_3DVECTOR
        Dim vecV As MTV3D65.TV_3DVECTOR
        Dim vecShake As MTV3D65.TV_3DVECTOR
        Dim vecVcoll As MTV3D65.TV_3DVECTOR
        Dim bm As Integer, bu As Integer
        ' Keeps the previous frame's camera position before vPos is overwritten at the end of this
        ' call.
        vOlPos = vPos
        Inp.GetAbsMouseState(bm, bu)

        ' Mouse y feeds vRotate.y (pitch) and mouse x feeds vRotate.x (yaw); the delta is scaled
        ' by 0.1, so a delta of 10 adds 1.0.
        vRotate.y = vRotate.y + My_Renamed * 0.1
        vRotate.x = vRotate.x + Mx * 0.1

        ' Subtracting 40*0.02 = 0.8 of the value leaves 20%, so a speed of 1.0 drops to 0.2 and
        ' the turn eases out over a few frames.
        vRotate.x = vRotate.x - 40 * vRotate.x * 0.02
        vRotate.y = vRotate.y - 40 * vRotate.y * 0.02
        If (bPlayerModel And Player.iSelWeapon > -1) Then
            Physics.SetBodyRotation(lPhyPlayer(Player.intCPDummy), 0, PlayerWeapons(Player.iSelWeapon).GetRotation.y + PI, 0)
        End If
        ' The angle grows by speed*0.08; with vRotate.x at 0.2, yaw advances 0.016 rad this call.
        vAngle.x = vAngle.x + vRotate.x * 40 * 0.002
        vAngle.y = vAngle.y + vRotate.y * 40 * 0.002

        ' Pitch is limited to ±0.9 rad when walking and ±1.2 rad in viewer mode. Zeroing vRotate.y
        ' at the limit keeps leftover speed from pushing straight back against the clamp.
        If bEngineModeViewer = False Then
            If vAngle.y > 0.9 Then
                vAngle.y = 0.9
                vRotate.y = 0
            End If
            If vAngle.y < -0.9 Then
                vAngle.y = -0.9
                vRotate.y = 0
            End If
        Else
            If vAngle.y > 1.2 Then
                vAngle.y = 1.2
                vRotate.y = 0
            End If
            If vAngle.y < -1.2 Then
                vAngle.y = -1.2
                vRotate.y = 0
            End If
        End If

        ' Yaw wraps into (0, 2π]; an exact 0 becomes 2π.
        If vAngle.x >= 2 * PI Then
            vAngle.x = vAngle.x - 2 * PI
        End If
        If vAngle.x <= 0 Then
            vAngle.x = vAngle.x + 2 * PI
        End If

        ' Each call halves the input until its size is 0.0001 or less, then snaps it to zero. A
        ' value of 1.0 reaches zero on about the fifteenth call, so the velocity below is never
        ' left with a tiny remainder.
        Select Case vMove.x
            Case Is > 0.0001
                vMove.x = vMove.x - 50 * vMove.x * 0.01
            Case Is < -0.0001
                vMove.x = vMove.x - 50 * vMove.x * 0.01
            Case Else
                vMove.x = 0
        End Select

        Select Case vMove.z
            Case Is > 0.0001
                vMove.z = vMove.z - 50 * vMove.z * 0.01
            Case Is < -0.0001
                vMove.z = vMove.z - 50 * vMove.z * 0.01
            Case Else
                vMove.z = 0
        End Select

        ' On a ladder the body gets a vertical force of minus cGravity times its mass, plus
        ' damping of 1000, and forward input becomes a vertical push scaled by sngTick.
        If bEngineModePlayerLadder Then
            ' Resetting this counter holds off fall detection in Update_PlayerFall for 30 calls
            ' after leaving the ladder.
            Player.sngNoLadderTime = 0
            Physics.SetForce(lPhyPlayer(Player.intCPDummy), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, -cGravity * Physics.GetBodyMass(lPhyPlayer(Player.intCPDummy)), 0))
            Physics.SetDamping(lPhyPlayer(Player.intCPDummy), 1000, UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, 0, 0))
            Physics.AddForce(lPhyPlayer(Player.intCPDummy), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, 12 * vMove.x * sngTick, 0))
            If System.Math.Round(System.Math.Abs(vMove.x), 4) > 0 Then
                ' Step sounds are spaced by accumulated sngTick: once the total passes 500 a sound
                ' plays and the total restarts.
                If Player.sngStepSound > 500 Then
                    Player.sngStepSound = 0
                    Select Case Int(Rnd() * 4) + 1
                        Case 1 : Sound_Play(Sounds.sLadderStep1, vPos)
                        Case 2 : Sound_Play(Sounds.sLadderStep2, vPos)
                    End Select
                Else
                    Player.sngStepSound = Player.sngStepSound + sngTick
                End If
            End If
            ' Consumed here, so ladder input does not also produce horizontal velocity below.
            vMove.x = 0
        Else
            ' Counts calls spent off the ladder; Update_PlayerFall compares it with 30.
            Player.sngNoLadderTime = Player.sngNoLadderTime + 1
            vecV = Physics.GetForce(lPhyPlayer(Player.intCPDummy))
            If vecV.y <= 1 Then
                vecV.y = 0
            End If
            ' With vecV.y at 0, the force set below is the zero vector and zero damping, which
            ' clears any force or damping left from a ladder frame.
            vecV.y = 0
            Physics.SetDamping(lPhyPlayer(Player.intCPDummy), 0, UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, 0, 0))
            Physics.SetForce(lPhyPlayer(Player.intCPDummy), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, -vecV.y * 4, 0))
        End If
        Scene.GetCamera.SetRotation(vAngle.y, vAngle.x, vAngle.z)
        ' Current velocity of the body; its y part is carried into the new velocity, so setting
        ' horizontal movement does not cancel falling.
        vecVcoll = Physics.GetBodyLinearVelocity(lPhyPlayer(Player.intCPDummy), False)

        If vMove.x <> 0 Then
            If bEngineModeViewer = False Then
                ' Forward motion follows yaw: x = sin(yaw), z = cos(yaw), scaled by
                ' 4*iWorldScale*sngSpeed. With yaw 0, vMove.x 1, scale 1 and speed 1.4, the result
                ' is (0, 0, 5.6). Viewer mode also adds a vertical part, cos(pitch+π/2), so it
                ' flies along the view.
                ApplyReverseForce = UpgradeSupport.TV3D65TVGlobals_definst.Vector(System.Math.Sin(vAngle.x) * vMove.x * 4 * iWorldScale * Player.sngSpeed, 0, System.Math.Cos(vAngle.x) * vMove.x * 4 * iWorldScale * Player.sngSpeed)
            Else
                ApplyReverseForce = UpgradeSupport.TV3D65TVGlobals_definst.Vector(System.Math.Sin(vAngle.x) * vMove.x * 4 * iWorldScale * Player.sngSpeed, System.Math.Cos(vAngle.y + PI / 2) * vMove.x * 4 * iWorldScale * Player.sngSpeed, System.Math.Cos(vAngle.x) * vMove.x * 4 * iWorldScale * Player.sngSpeed)
            End If
        End If
        If vMove.z <> 0 Then
            ' Strafing uses yaw minus π/2, at right angles to forward. The locals start at zero on
            ' each call, so an axis with no input adds nothing to the sum.
            ApplyForce = UpgradeSupport.TV3D65TVGlobals_definst.Vector(System.Math.Sin(vAngle.x - PI / 2) * vMove.z * 4 * iWorldScale * Player.sngSpeed, 0, System.Math.Cos(vAngle.x - PI / 2) * vMove.z * 4 * iWorldScale * Player.sngSpeed)
        End If
        If bEngineModeViewer = False Then
            ' Walking velocity is input plus the body's own vertical velocity plus
            ' sngCrouch*sngTick*0.01. sngCrouch is zero or negative, so this term only pushes
            ' down. Viewer mode uses input alone, so gravity is not carried over.
            vecForce = Math.VAdd(Math.VAdd(Math.VAdd(ApplyReverseForce, ApplyForce), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, vecVcoll.y, 0)), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, Player.sngCrouch * sngTick * 0.01, 0))
        Else
            vecForce = Math.VAdd(ApplyReverseForce, ApplyForce)
        End If

        ' Velocity is only written for a living player who may move. A dead player's body is left
        ' alone, and bNoMoveAllowed stops it completely.
        If ((vecForce.x <> 0) Or (vecForce.z <> 0) Or (vecForce.y <> 0)) And Player.bDead = False And Player.bNoMoveAllowed = False Then
            Physics.SetBodyLinearVelocity(lPhyPlayer(Player.intCPDummy), vecForce)
            If Player.sngCrouch = 0 And bEngineModePlayerLadder = False Then
                ' The vertical test goes through CLng, so a vertical speed under about 0.5 does
                ' not count as stepping, while any horizontal speed of 0.001 or more does.
                If (System.Math.Round(vecForce.x, 3) <> 0) Or (System.Math.Round(vecForce.z, 3) <> 0) Or CLng(System.Math.Round(vecForce.y, 3)) <> 0 Then
                    If Player.sngStepSound > 500 Then
                        Player.sngStepSound = 0
                        Select Case Int(Rnd() * 4) + 1
                            Case 1 : Sound_Play(Sounds.sStep1, vPos)
                            Case 2 : Sound_Play(Sounds.sStep2, vPos)
                            Case 3 : Sound_Play(Sounds.sStep3, vPos)
                            Case 4 : Sound_Play(Sounds.sStep4, vPos)
                        End Select
                    Else
                        Player.sngStepSound = Player.sngStepSound + sngTick
                    End If
                End If
            End If
        ElseIf Player.bNoMoveAllowed Then
            vecL = UpgradeSupport.TV3D65TVGlobals_definst.Vector3(0, 0, 0)
            Physics.SetBodyLinearVelocity(lPhyPlayer(Player.intCPDummy), vecL)
        End If
        vecI = Physics.GetBodyPosition(lPhyPlayer(Player.intCPDummy))
        ' The check runs before the countdown, so shaking stops on the call after iShakeInternal
        ' goes negative. Larger iShakeForce gives a weaker shake; rotation jitter is divided by
        ' 200 and position jitter by 40.
        If Player.bShaking Then
            If Player.iShakeInternal < 0 Then Player.bShaking = False
            vecShake.x = (AI_Actor_Func_Rnd3(-5, 5) / 40) / Player.iShakeForce
            vecShake.y = (AI_Actor_Func_Rnd3(-5, 5) / 40) / Player.iShakeForce
            vecShake.z = (AI_Actor_Func_Rnd3(-5, 5) / 40) / Player.iShakeForce
            vecL.x = (AI_Actor_Func_Rnd3(-5, 5) / 200) / Player.iShakeForce
            vecL.y = (AI_Actor_Func_Rnd3(-5, 5) / 200) / Player.iShakeForce
            vecL.z = (AI_Actor_Func_Rnd3(-5, 5) / 200) / Player.iShakeForce
            Scene.GetCamera.SetRotation(vAngle.y + vecL.x, vAngle.x + vecL.y, vAngle.z + vecL.z)
            ' Counts down by sngTick/10, rounded by CShort; at sngTick 16, 100 becomes 98.
            Player.iShakeInternal = CShort(Player.iShakeInternal - (sngTick / 10))
        Else
            vecShake.x = 0
            vecShake.y = 0
            vecShake.z = 0
        End If
        ' The camera sits at the body position raised by standing height. The crouch offset (zero
        ' or negative) and the shake offset are added on top.
        Scene.GetCamera.SetPosition(vecI.x + vecShake.x, vecI.y + Player.sngHeightStand + Player.sngCrouch + vecShake.y, vecI.z + vecShake.z)
        ' vPos is read back from the camera, so it holds eye height and shake, and the fall and
        ' jump rays start from there.
        vecI = Scene.GetCamera.GetPosition()
        vPos.x = vecI.x
        vPos.y = vecI.y
        vPos.z = vecI.z
        If Player.bDead = False Then Update_PlayerFall()
        bEngineModePlayerLadder = False
        If Player.bDead = False And bEndGame = False Then
            If Player.bHitDisplay Then
                ' The blood overlay fades by 0.0008 per tick unit: 0.2 takes 250 units, and 0.4
                ' takes 500.
                Player.sngBloodAlpha = Player.sngBloodAlpha - sngTick * 0.0008
                If Player.sngBloodAlpha <= 0 Then
                    Player.bHitDisplay = False
                End If
            End If
        End If

        ' Drowning takes 10 health each time the water counter passes 1000. Fire does the same
        ' past 400, so burning hurts more often. Both reset their counter and raise a 0.2 overlay.
        If Player.sngWaterInterval > 1000 And EngineSettings.bGodMode = False And Player.bDead = False Then
            Player.iHealth = Player.iHealth - 10
            Player.sngWaterInterval = 0
            Sound_Play(Sounds.sDrowning, vPos)
            Player.bHitDisplay = True
            Player.sngBloodAlpha = 0.2
        End If

        If Player.sngFireInterval > 400 And EngineSettings.bGodMode = False And Player.bDead = False Then
            Player.iHealth = Player.iHealth - 10
            Player.sngFireInterval = 0
            Sound_Play(Sounds.sFireBurn, vPos)
            Player.bHitDisplay = True
            Player.sngBloodAlpha = 0.2
        End If
    End Sub

    Private Sub Update_Vehicle()
        Dim vecMatrix As MTV3D65.TV_3DMATRIX

        ' The body named by intSVehicle sets the camera frame. The player body is parked
        ' 7.15*iWorldScale above the chassis, and the player dummy mesh sits on it to serve as the
        ' orbit centre.
        vecMatrix = Physics.GetBodyMatrix(Vehicles(intSVehicle).lPhyChassis)
        vPos = Physics.GetBodyPosition(Vehicles(intSVehicle).lPhyChassis)
        Physics.SetBodyPosition(lPhyPlayer(Player.intCPDummy), vPos.x, vPos.y + 7.15 * iWorldScale, vPos.z)
        PlayerDummy(Player.intCPDummy).SetPosition(vPos.x, vPos.y, vPos.z)
        ' Offsets scale with iWorldScale and are lifted by lVehAlt; sngTick*10 is passed as the
        ' chase speed.
        Scene.GetCamera.ChaseCameraMatrix(vecMatrix, UpgradeSupport.TV3D65TVGlobals_definst.Vector3(1.85 * iWorldScale, 2.6 * iWorldScale + lVehAlt, 5.15 * iWorldScale), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, 0, 0), sngTick * 10, False)
        Scene.GetCamera.RotateAroundMesh(PlayerDummy(Player.intCPDummy), True, lVehRot, 7.14 * iWorldScale, 3.57 * iWorldScale + lVehAlt)
    End Sub

    Private Sub Update_PlayerFall()
        Dim intCount As Short
        Dim vecResult As MTV3D65.TV_COLLISIONRESULT
        Dim intColMeshModel As Single
        ' Meshes flagged bNoBulletColl are enabled only for this ray so the player can stand on
        ' them, then disabled again. The player dummy is excluded so the ray does not hit the
        ' player.
        For intCount = 0 To intNumMeshes - 1
            If Mesh(intCount).bNoBulletColl Then
                Meshes(intCount).SetCollisionEnable(True)
            End If
        Next
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(False)
        Scene.AdvancedCollision(vPos, Math.VAdd(vPos, UpgradeSupport.TV3D65TVGlobals_definst.Vector3(0, -100, 0)), vecResult, MTV3D65.CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Or MTV3D65.CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE, MTV3D65.CONST_TV_TESTTYPE.TV_TESTTYPE_ACCURATETESTING)
        For intCount = 0 To intNumMeshes - 1
            If Mesh(intCount).bNoBulletColl Then
                Meshes(intCount).SetCollisionEnable(False)
            End If
        Next
        ' Height of vPos above whatever the ray hit, within 100 units down.
        intColMeshModel = vPos.y - vecResult.vCollisionImpact.y
        ' Ladders, the first 30 calls after leaving one, and water cancel any fall. The dummy's
        ' collision must be restored before leaving early.
        If bEngineModePlayerLadder Or Player.sngNoLadderTime < 30 Or Player.bInWater = True Then
            Player.bFallMode = False
            Player.sngFallHitMultiplier = 0
            PlayerDummy(Player.intCPDummy).SetCollisionEnable(True)
            Exit Sub
        End If
        ' A fall starts above 5 units, with a multiplier of height/5; 12 units gives 2.4. The
        ' highest multiplier seen during the fall is kept.
        If intColMeshModel > 5 And Player.bFallMode = False Then
            Player.bFallMode = True
            Player.sngFallHitMultiplier = intColMeshModel / 5
            Player.sngFallStartHeight = vPos.y
        ElseIf intColMeshModel > 5 And Player.bFallMode Then
            If Player.sngFallHitMultiplier < intColMeshModel / 5 Then
                Player.sngFallHitMultiplier = intColMeshModel / 5
            End If
        ElseIf intColMeshModel < 1.4 And Player.bFallMode Then
            If System.Math.Abs(Player.sngFallStartHeight - vPos.y) > 0.9 Then
                Player.iHealth = Player.iHealth - (10 * Player.sngFallHitMultiplier)
                Player.sngFallHitMultiplier = 0
                Player.bFallMode = False
                Sound_Play(Sounds.sFallPain, vPos)
                Player.bHitDisplay = True
                Player.sngBloodAlpha = 0.4
            Else
                Player.sngFallHitMultiplier = 0
                Player.bFallMode = False
            End If
        End If
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(True)
    End Sub

    Private Sub Update_PlayerCheck()
        Dim i As Short

        ' Death runs over several calls. The first call starts a 1500 fade and the death sound,
        ' and each call exits early until the fade ends.
        If Player.iHealth <= 0 And EngineSettings.bGodMode = False And bEndGameWon = False Then 'Player DEAD
            If bBlackOutPlayerDead = False Then
                GFXEffects.FadeOut(1500)
                Sound_Play(Sounds.sDie, vPos)
            End If
            bBlackOutPlayerDead = True
            If GFXEffects.IsFadeFinished = False Then
                Player.sngDieDelay = Player.sngDieDelay + (0.1 * sngTick)
                Player.iHealth = 0
                Exit Sub
            End If
            ' After the fade the player is marked dead and the screen is cleared. If bEndGameLevel
            ' is set, the loss video plays and the game ends without a respawn.
            bBlackOutPlayerDead = False
            Player.iHealth = 0
            Player.sngDieDelay = 0
            Engine.Clear(False)
            Engine.RenderToScreen()
            Player.bDead = True
            Player.bScopeMode = False
            If bEndGameLevel Then
                bEndGame = True
                Engine.Clear(False)
                Engine.RenderToScreen()
                Cutscene_PlayVideo("videos\lost.wmv", False)
                Exit Sub
            Else
                ' Respawning removes every weapon but refills each one's ammo to its maximum.
                EngineSettings.bNewGame = True
                For i = 0 To intNumWeapons - 1
                    Player.Weapon(i).bHasIt = False
                    Player.Weapon(i).CurrentAmmo = Player.Weapon(i).MaxAmmo
                Next
                ' An empty strDieLevel sends the player to "00_prison.xml". "LASTLEVEL" keeps the
                ' current szCHANGELEVEL and arms bEndGameLevel for the next death. Any other value
                ' is used as the level name.
                If strDieLevel = "" Then
                    szCHANGELEVEL = "00_prison.xml"
                ElseIf strDieLevel = "LASTLEVEL" Then
                    bEndGameLevel = True
                Else
                    szCHANGELEVEL = strDieLevel
                End If
                EngineSettings.szLevel = szCHANGELEVEL
            End If
            ' The dead body sinks toward -0.85*iWorldScale and is frozen.
            If Player.sngCrouch > -0.85 * iWorldScale Then
                Player.sngCrouch = Player.sngCrouch - sngTick * 0.02
            ElseIf Player.sngCrouch <= -0.85 * iWorldScale Then
                Player.sngCrouch = -0.85 * iWorldScale
            End If
            Physics.FreezeBody(lPhyPlayer(Player.intCPDummy))
            Player.iHealth = 0
        ElseIf EngineSettings.bGodMode And bEndGameWon = False Then
            Player.iHealth = 100
        End If
        ' The win video only plays when the game is won on a level whose strDieLevel is
        ' "LASTLEVEL".
        If bEndGameWon And strDieLevel = "LASTLEVEL" Then
            bEndGame = True
            bEndGameLevel = True
            Engine.Clear(False)
            Engine.RenderToScreen()
            Cutscene_PlayVideo("videos\won.wmv", False)
        End If
    End Sub

    Private Sub Update_PlayerJump()
        Dim intCount As Short
        Dim vecResult As MTV3D65.TV_COLLISIONRESULT
        Dim sngColMeshModel As Single
        Dim vVel As MTV3D65.TV_3DVECTOR
        ' The same temporary collision setup as in Update_PlayerFall, so the ground test matches.
        For intCount = 0 To intNumMeshes - 1
            If Mesh(intCount).bNoBulletColl Then
                Meshes(intCount).SetCollisionEnable(True)
            End If
        Next
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(False)
        Scene.AdvancedCollision(vPos, Math.VAdd(vPos, UpgradeSupport.TV3D65TVGlobals_definst.Vector3(0, -100, 0)), vecResult, MTV3D65.CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Or MTV3D65.CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE, MTV3D65.CONST_TV_TESTTYPE.TV_TESTTYPE_ACCURATETESTING)
        For intCount = 0 To intNumMeshes - 1
            If Mesh(intCount).bNoBulletColl Then
                Meshes(intCount).SetCollisionEnable(False)
            End If
        Next

        sngColMeshModel = vPos.y - vecResult.vCollisionImpact.y
        If Player.bDead = False And bEngineModePlayerLadder = False Then
            ' A jump needs all of these: alive, off any ladder, within 1.9 of ground, fully
            ' standing, and a vertical speed that CShort rounds to 0.
            If sngColMeshModel < 1.9 Then
                vVel = Physics.GetBodyLinearVelocity(lPhyPlayer(Player.intCPDummy), True)
                If Player.sngCrouch >= 0 And System.Math.Abs(CShort(vVel.y)) = 0 Then

                    Sound_Play(Sounds.sJump, vPos)
                    ' Vertical speed is 4.2*iWorldScale. Forward input carries along yaw at
                    ' 1.4*vMove.x*iWorldScale, while strafe input is dropped.
                    Physics.SetBodyLinearVelocity(lPhyPlayer(Player.intCPDummy), UpgradeSupport.TV3D65TVGlobals_definst.Vector(System.Math.Sin(vAngle.x) * vMove.x * 2 * 0.7 * iWorldScale, 4.2 * iWorldScale, System.Math.Cos(vAngle.x) * vMove.x * 0.7 * 2 * iWorldScale))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Crouching lowers sngCrouch by sngTick*0.0005*iWorldScale per call until it reaches
    ''' -sngHeightCrouch, then switches to dummy 2. Standing rises twice as fast and switches to
    ''' dummy 1 at zero. At height 0.8, scale 1 and tick 16, going down takes 100 calls and going up
    ''' takes 50.
    ''' </summary>
    Private Sub Update_PlayerCrouch(ByRef bDown As Boolean)
        If Player.bDead = False And bEngineModePlayerLadder = False Then
            If Player.sngCrouch > -Player.sngHeightCrouch And bDown = True Then
                Player.sngCrouch = Player.sngCrouch - sngTick * 0.0005 * iWorldScale
                Player.sngSpeed = 0.5
            ElseIf Player.sngCrouch <= -Player.sngHeightCrouch And bDown = True Then
                Player.sngCrouch = -Player.sngHeightCrouch
                Player.sngSpeed = 0.5
                Update_PlayerChangeDummy(2)
            ElseIf bDown = False And Player.sngCrouch < 0 Then
                Player.sngCrouch = Player.sngCrouch + sngTick * 0.001 * iWorldScale
                Player.sngSpeed = 1.4 * sngSpeedUp
            ElseIf bDown = False And Player.sngCrouch >= 0 Then
                Player.sngCrouch = 0
                Player.sngSpeed = 1.4 * sngSpeedUp
                Update_PlayerChangeDummy(1)
            End If
        End If
    End Sub

    Private Sub Update_PlayerChangeDummy(ByRef intDummyNum As Short)
        Dim intNSD As Short, intOSD As Short
        Dim vBodyPos(2) As MTV3D65.TV_3DVECTOR
        ' Nothing happens if the requested dummy is already active, so the repeated calls from
        ' Update_PlayerCrouch are harmless.
        If intDummyNum <> Player.intCPDummy Then
            If intDummyNum = 1 Then
                intNSD = 1
                intOSD = 2
            ElseIf intDummyNum = 2 Then
                intNSD = 2
                intOSD = 1
            End If
            ' Only dummies 1 and 2 are handled, and index 0 of vBodyPos is unused.
            Player.intCPDummy = intNSD
            ' Both bodies are frozen while they trade places. The new body takes the old one's
            ' spot, raised by 1 unit for standing or 0.5 for crouching, and the old body is parked
            ' where the new one was. Only the new body is unfrozen, so the parked one stays still.
            Physics.FreezeBody(lPhyPlayer(intOSD))
            Physics.FreezeBody(lPhyPlayer(intNSD))
            vBodyPos(intOSD) = Physics.GetBodyPosition(lPhyPlayer(intOSD))
            vBodyPos(intNSD) = Physics.GetBodyPosition(lPhyPlayer(intNSD))
            If intNSD = 1 Then
                vBodyPos(intOSD).y = vBodyPos(intOSD).y + 1 * iWorldScale
            ElseIf intNSD = 2 Then
                vBodyPos(intOSD).y = vBodyPos(intOSD).y + 0.5 * iWorldScale
            End If
            Physics.SetBodyPosition(lPhyPlayer(intNSD), vBodyPos(intOSD).x, vBodyPos(intOSD).y, vBodyPos(intOSD).z)
            Physics.SetBodyPosition(lPhyPlayer(intOSD), vBodyPos(intNSD).x, vBodyPos(intNSD).y, vBodyPos(intNSD).z)
            Physics.UnfreezeBody(lPhyPlayer(intNSD))
        End If
    End Sub

    Private Sub Check_Areas()
        ' Zeroing health here lets Update_PlayerCheck run the normal death sequence.
        If bBlackOut Then
            If InsidePolygon(vBOPoints, vPos) = False Then
                Player.iHealth = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Even-odd ray casting in the x–z plane, with y ignored. For a square from (0,0) to (10,10)
    ''' and the point (5,5), only the edges at x=10 and x=0 span z=5. Since 5 &lt; 10, one crossing
    ''' is counted, so the point is inside.
    ''' </summary>
    Private Function InsidePolygon(ByRef polygon() As MTV3D65.TV_3DVECTOR, ByRef point As MTV3D65.TV_3DVECTOR) As Boolean
        Dim intC As Short
        Dim intJ As Short
        Dim inCount As Short, intNPoints As Short
        ' An empty array gives intNPoints 0, so the loop is skipped and the result is False.
        intNPoints = UBound(polygon) + 1
        intJ = intNPoints - 1
        For inCount = 0 To intNPoints - 1
            ' The half-open test counts a shared vertex once. It also ensures the two z values
            ' differ, so the division below never divides by zero.
            If (((polygon(inCount).z <= point.z) And (point.z < polygon(intJ).z)) Or ((polygon(intJ).z <= point.z) And (point.z < polygon(inCount).z))) Then
                If (point.x < (polygon(intJ).x - polygon(inCount).x) * (point.z - polygon(inCount).z) / (polygon(intJ).z - polygon(inCount).z) + polygon(inCount).x) Then
                    ' Not flips intC between 0 and -1, so an odd number of crossings leaves it
                    ' nonzero.
                    intC = Not intC
                End If
            End If
            intJ = inCount
        Next
        InsidePolygon = intC <> 0
    End Function

End Module
