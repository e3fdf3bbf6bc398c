' Runs per-frame mission scripts, each of which keeps its progress in one InternalScripts slot. A
' call with bInit True loads that script's sounds, material and textures and sets its starting
' state. Every later call with bInit False advances the script from the player position vPos, the
' frame time sngTick, the E-key flag and the PlayerItems inventory, so the init call has to come
' first. The handlers find meshes by ID through Helper_GetMeshIndexFromID and add each hint
' through GUI_AddText only while GUI_IsOnList says it is not already shown. When an objective is
' met they move or swap meshes and physics bodies. The two sabotage handlers share GameTimer for a
' 30-unit countdown and its 60 stopwatch frames.
Imports MTV3D65

Partial Module MainEngine

    ''' <summary>
    ''' Handles the rocket sabotage, storing everything in InternalScripts(2). State 1 waits for the
    ''' player to stand at marker mesh 800 holding item 20 and press E. State 2 runs the countdown
    ''' on charge mesh 801, and state 3 runs after the blast. Sng(1) is a distance-refresh ticker in
    ''' state 1 and is reused as the post-blast counter in state 3.
    ''' </summary>
    Private Sub Script_Update_Custom_02(ByVal bInit As Boolean) '<SUB> ROCKET1_SABOTAGE
        Dim M As Short
        Dim vMeshPos As TV_3DVECTOR
        Dim vPlayerTargetPos As TV_3DVECTOR

        ' The init branch sets state 1, the ticker, the opacity and two sounds, then moves mesh
        ' 2315 and loads the stopwatch frames. It returns without running the state machine.
        If bInit = True Then
            '
            '*************************
            'guidance of the initiation
            '*************************
            'MAIN: 0=inactive; 1=active; 2=completed
            '/---
            'STATES:
            ' 0=inactive
            ' 1=waiting for the player to plant TNT
            ' 2=TNT planted
            ' 3=TNT exploded
            '---/
            'Sng: 
            '  1='standard state ticker (y-axis height)
            '  2='opacity value
            '  3='target m09_target1
            'Bln:
            '  1='sound playing
            'Itg:
            ' 1='rocket exploding sound
            '
            '*************************

            'create the material
            Materials.CreateMaterialQuick(1, 1, 1, 1, "button_material1")

            'initiate script
            With InternalScripts(2)

                'state
                .Internal_State = 1

                'sng
                .sngInternal_Sng(1) = 3 'ticker
                ' Sng(1) starts at 3, above the refresh threshold of 2, so the first update
                ' measures the distance into Sng(3) before the E-key test reads it. Sng(2) is the
                ' opacity the marker pulse starts from.
                .sngInternal_Sng(2) = 0.5 'opacity ticker

                'snd
                .sInternal_Sound(1) = Sound_Create("sounds\tick.wav", 10, 1000, False, False, 128, False)
                ' Sound slot 1 is the countdown tick played at the charge, and slot 2 plays once
                ' in state 3.
                .sInternal_Sound(2) = Sound_Create("sounds\voices\rocketexplodes.wav", 50, 50, False, True, 128, True)


            End With

            'turn the mesh invencible
            vMeshPos = Meshes(Helper_GetMeshIndexFromID(2315)).GetPosition
            ' Mesh 2315 is raised by 100 here and lowered by the same 100 in state 3, so the two
            ' offsets must stay equal for it to return to its starting height.
            Meshes(Helper_GetMeshIndexFromID(2315)).SetPosition(vMeshPos.x, vMeshPos.y + 100, vMeshPos.z)

            'animate the texture
            Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_16BITS)
            ' Fills GameTimer.lStopwatchTex(1..60) with the frame number zero-padded to four
            ' digits, so M = 7 loads frame_0007.png.
            For M = 1 To 60
                GameTimer.lStopwatchTex(M) = Textures.LoadTexture("textures\hud\stopwatch\stopwatch_animated4_frame_" & M.ToString.PadLeft(4, "0") & ".png", -1, -1, -1, &HFFFAFFAC)
            Next M
            ' Restores 32-bit mode so that only the stopwatch frames are loaded under the 16-bit
            ' setting.
            Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_32BITS)

            'finished
            Exit Sub
        End If
        '
        '----------------------------------------------------------------------
        '
        With InternalScripts(2)

            ' Each frame runs only the branch for the current state. The states go 1, then 2, then
            ' 3, none of them steps back, and state 3 keeps running every frame.
            Select Case .Internal_State

                Case 1 '<--- waiting for the player to plant TNT

                    'update tick
                    .sngInternal_Sng(1) += 0.05 * sngTick

                    ' The ticker gains 0.05 per unit of sngTick and fires once it passes 2. With
                    ' sngTick = 20 it gains 1 per frame (0, 1, 2, 3) and fires every third frame.
                    ' The E-key test below therefore uses the distance from the last refresh.
                    If InternalScripts(2).sngInternal_Sng(1) > 2 Then
                        'reset the ticker
                        InternalScripts(2).sngInternal_Sng(1) = 0

                        '  slower tick
                        InternalScripts(2).sngInternal_Sng(2) += 0.04

                        'calculate the distance to the next waypoint
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(800)).GetPosition
                        ' Sng(3) holds the player's distance to marker 800, and planting needs it
                        ' below 0.8.
                        InternalScripts(2).sngInternal_Sng(3) = AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos)

                        'refresh
                        If InternalScripts(2).sngInternal_Sng(2) > 1 Then
                            ' Wraps the pulse: from 0.5 it takes 13 refreshes (0.5 + 13 × 0.04 =
                            ' 1.02) to exceed 1 and jump back to 0.5.
                            InternalScripts(2).sngInternal_Sng(2) = 0.5
                        End If
                    End If

                    'set the opacity
                    Materials.SetOpacity(TV3D65TVGlobals_definst.GetMat("button_material1"), InternalScripts(2).sngInternal_Sng(2))
                    ' The material is looked up by name and reapplied to the marker every frame so
                    ' that the changed opacity shows on it.
                    Meshes(Helper_GetMeshIndexFromID(800)).SetMaterial(TV3D65TVGlobals_definst.GetMat("button_material1"))

                    'check if the player presses E at the location
                    If bKeyPressedE = True And PlayerItems(20).bHasIt = True And InternalScripts(2).sngInternal_Sng(3) < 0.8 Then

                        '  explosives used
                        InternalScripts(2).Internal_State = 2

                        '  reset sng(3)
                        InternalScripts(2).sngInternal_Sng(3) = 0

                        '  remove the current script
                        Meshes(Helper_GetMeshIndexFromID(800)).Enable(False)
                        ' The marker is destroyed once planting succeeds, and states 2 and 3 never
                        ' touch mesh 800 again.
                        Meshes(Helper_GetMeshIndexFromID(800)).Destroy()

                        '  enable the sabotaged item
                        Meshes(Helper_GetMeshIndexFromID(801)).Enable(True)
                        ' The charge is placed at a fixed world position and rotation, not at the
                        ' marker's position.
                        Meshes(Helper_GetMeshIndexFromID(801)).SetPosition(452.53!, -123.41!, 491.86!)
                        Meshes(Helper_GetMeshIndexFromID(801)).SetRotation(268.91!, 38.17!, 0)

                        '  enable the timer
                        GameTimer.bEnabled = True
                        ' Arms the countdown that state 2 lowers by 0.001 per unit of sngTick.
                        GameTimer.sngTimer = 30

                    ElseIf bKeyPressedE = True And InternalScripts(2).sngInternal_Sng(3) < 0.8 And PlayerItems(20).bHasIt = False Then
                        'player is missing the explosives
                        If GUI_IsOnList("I would need some sort of explosives here...") = False Then GUI_AddText("I would need some sort of explosives here...")
                    End If

                    ' Standing within 2 units of this fixed point shows the hint, added only while
                    ' it is not already on the GUI list.
                    Dim vCenterPos As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(452.8!, -90.4!, 499.6!)
                    If AI_Actor_Func_Dist3D(vPos, vCenterPos) < 2 Then
                        If GUI_IsOnList("I shouldn't leave this rocket intact. I should try something to destroy it.") = False Then GUI_AddText("I shouldn't leave this rocket intact. I should try something to destroy it.")
                    End If

                ' Here the distance to the charge is refreshed every frame, unlike in state 1,
                ' because the death check at expiry reads it.
                Case 2 '<--- TNT planted

                    'get rockets position
                    vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(801)).GetPosition
                    'calculate the distance to the next waypoint
                    InternalScripts(2).sngInternal_Sng(3) = AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos)

                    'start / update exploding process
                    GameTimer.sngTimer -= 0.001 * sngTick
                    ' A tick plays whenever the timer, rounded to a whole number, differs from the
                    ' last shown value, which means about once per unit. With sngTick = 20 the
                    ' timer drops 0.02 per frame, so 30 lasts 1500 frames. The rounded value
                    ' changes near each half-way point, and Math.Round sends exact midpoints to
                    ' the even number.
                    If System.Math.Round(GameTimer.sngTimer) <> GameTimer.iShowTimer Then
                        'play tick sound
                        Sound_Play(InternalScripts(2).sInternal_Sound(1), Meshes(Helper_GetMeshIndexFromID(801)).GetPosition)
                    End If
                    'get current second(timer is in milliseconds)
                    GameTimer.iShowTimer = System.Math.Round(GameTimer.sngTimer)

                    'if we are close to the waypoint show the PICK ME message
                    Dim vCenterPos As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(452.8!, -90.4!, 499.6!)
                    ' Uses the same fixed hint point as state 1, now with the reminder to wait for
                    ' the explosion.
                    If AI_Actor_Func_Dist3D(vPos, vCenterPos) < 2 Then
                        If GUI_IsOnList("Need to make sure that the TNT really does explode before escaping!") = False Then GUI_AddText("Need to make sure that the TNT really does explode before escaping!")
                    End If

                    ' Once the timer goes below zero the blast resolves in this one frame, since
                    ' the state then becomes 3. The player dies if their distance to the charge is
                    ' under 5, and actors within 15 of mesh 300 are killed. The charge is hidden,
                    ' Script_SetBulletCollided is called for meshes 300 and 301, and Sng(1) is
                    ' cleared for reuse as the post-blast counter.
                    If GameTimer.sngTimer < 0 Then

                        'if the player is close enough then kill him
                        If InternalScripts(2).sngInternal_Sng(3) < 5 Then
                            'kill him
                            Player.iHealth = 0
                        End If

                        'kill actors
                        AI_Actor_KillActorsByRadius(Meshes(Helper_GetMeshIndexFromID(300)).GetPosition, 15)

                        'remove the tank
                        Meshes(Helper_GetMeshIndexFromID(801)).Enable(False)

                        'prevent collision
                        Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(300))
                        Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(301))

                        'state
                        InternalScripts(2).Internal_State = 3

                        '  reset sng(1)
                        InternalScripts(2).sngInternal_Sng(1) = 0
                    End If

                ' After the blast, Player.sngFireInterval grows by the frame time on every frame
                ' the player is within 10 of the hidden charge mesh.
                Case 3 'explosion

                    vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(801)).GetPosition
                    If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 10 Then
                        Player.sngFireInterval += sngTick
                    End If

                    ' The post-blast counter stops once Bool(1) is set, so it only climbs until
                    ' the one-time step below.
                    If InternalScripts(2).bInternal_Bool(1) = False Then
                        InternalScripts(2).sngInternal_Sng(1) += 0.05 * sngTick
                    End If

                    '  make the button to dissapear
                    If InternalScripts(2).sngInternal_Sng(1) > 150 And InternalScripts(2).bInternal_Bool(1) = False Then
                        ' This step is reached when the counter passes 150, which at 0.05 per
                        ' sngTick unit is 3000 units of summed frame time, for example 150 frames
                        ' at sngTick = 20. The sound plays at the player's position, and Bool(1)
                        ' keeps it from repeating.
                        Sound_Play(InternalScripts(2).sInternal_Sound(2), vPos)
                        InternalScripts(2).bInternal_Bool(1) = True

                        vMeshPos = Meshes(Helper_GetMeshIndexFromID(2315)).GetPosition
                        ' Lowers mesh 2315 by the same 100 it was raised by at init.
                        Meshes(Helper_GetMeshIndexFromID(2315)).SetPosition(vMeshPos.x, vMeshPos.y - 100, vMeshPos.z)
                    End If

            End Select

        End With
    End Sub

    ''' <summary>
    ''' Handles the camp gate in InternalScripts(3). A hint shows near the gate's physics body until
    ''' the gate opens, and it opens once, when items 30, 31 and 32 are all held. Bool(1) records
    ''' the opening and switches off both steps.
    ''' </summary>
    Private Sub Script_Update_Custom_03(ByVal bInit As Boolean) '<SUB> NAZI_CAMP_GATEOPEN
        If bInit = True Then
            '
            '*************************
            'guidance of the initiation
            '*************************
            'MAIN: 0=inactive; 1=active; 2=completed
            '/---
            'STATES:
            ' 0=player has no gate items
            ' 1=gate opened
            '---/
            'Bln:
            '  1='gate opened
            '
            '*************************

            InternalScripts(3).sInternal_Sound(1) = Sound_Create("sounds\sliding_open.wav", 10, 1000, False, False, 128, False)

            'finished
            Exit Sub
        End If
        'continue

        'add dialog if the player is close
        If InternalScripts(3).bInternal_Bool(1) = False Then
            '  calculate the distance to the next waypoint
            Dim vTargetPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(20037)))
            ' The distance is measured to the physics body of mesh 20037, not to its render mesh.
            Dim sngTemp As Single = AI_Actor_Func_Dist3D(vPos, vTargetPos)

            ' Within 2 units, the hint is added only if it is not already listed.
            If sngTemp < 2 Then
                If GUI_IsOnList("I would need to open this gate somehow...") = False Then
                    GUI_AddText("I would need to open this gate somehow...")
                End If
            End If
        End If

        'check if the player has all the items
        If PlayerItems(30).bHasIt = True And PlayerItems(31).bHasIt = True And PlayerItems(32).bHasIt = True Then
            '
            'check if the gate is still closed
            '
            If InternalScripts(3).bInternal_Bool(1) = False Then

                '
                'open the gate
                '
                InternalScripts(3).bInternal_Bool(1) = True

                'move the gate
                Dim vGatePos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(20037)))
                ' The gate body is set to an absolute height of -94.1, keeping its x and z, rather
                ' than moved by an offset.
                vGatePos.y = -94.1
                Physics.SetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(20037)), vGatePos.x, vGatePos.y, vGatePos.z)

                'sound
                Sound_Play(InternalScripts(3).sInternal_Sound(1), vGatePos)

                'gate light should be turned on
                vGatePos = Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(2315)))
                ' The physics body of mesh 2315 is likewise set to an absolute height of -97.36.
                vGatePos.y = -97.36
                Physics.SetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(2315)), vGatePos.x, vGatePos.y, vGatePos.z)
                ' The lamp texture is loaded and put on mesh 20040 with second argument 1. This
                ' happens once, because Bool(1) was set before the move.
                Dim lTexID As Integer = Textures.LoadTexture("models\objects\switch_lampg_texture_1.png")
                Meshes(Helper_GetMeshIndexFromID(20040)).SetTexture(lTexID, 1)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Handles the door in InternalScripts(4). The player has to stand on door mesh 20046 and move
    ''' up and down on it. After enough cycles the door mesh and its physics body are swapped once
    ''' for another model, and pressing E on the door only gives a hint.
    ''' </summary>
    Private Sub Script_Update_Custom_04(ByVal bInit As Boolean) '<SUB> NAZI_CAMP_DOOR_OPEN1
        ' Init creates the break sound and sets the cycle counter, then returns.
        If bInit = True Then
            '
            '*************************
            'guidance of the initiation
            '*************************
            'MAIN: 0=inactive; 1=active; 2=completed
            '/---
            'STATES:
            ' 0=door closed
            ' 1=door open
            '---/
            'Sng: 
            ' 2='tremor_amount'
            'Bln:
            ' 1='door broken
            ' 2='tremor trigger
            '
            '*************************

            InternalScripts(4).sInternal_Sound(1) = Sound_Create("sounds\break_door.wav", 10, 1000, False, False, 128, False)

            ' The cycle counter starts at 1, so the test for more than 3 passes after three full
            ' up-down cycles (1, 2, 3, 4).
            InternalScripts(4).sngInternal_Sng(2) = 1

            'finished
            Exit Sub
        End If
        'continue

        If bInit = False And InternalScripts(4).bInternal_Bool(1) = False Then
            '
            'check if the player stands on the door
            '
            Dim tCollision As TV_COLLISIONRESULT
            ' Casts a ray from the player straight down 2 units against the door mesh. A hit means
            ' the player is over the door, and fDistance is the hit distance along that ray.
            Meshes(Helper_GetMeshIndexFromID(20046)).AdvancedCollision(vPos, TV3D65TVGlobals_definst.Vector3(vPos.x, vPos.y - 2, vPos.z), tCollision)

            ' Pressing E while on the door only adds the locked-door hint once.
            If tCollision.bHasCollided = True And bKeyPressedE = True Then
                '
                'door is locked!
                '
                If GUI_IsOnList("It's not opening... I need to find some other way to open it!") = False Then
                    GUI_AddText("It's not opening... I need to find some other way to open it!")
                End If
            End If

            'tremor timer
            If tCollision.bHasCollided = True And tCollision.fDistance > 1.6 And InternalScripts(4).bInternal_Bool(2) = False Then
                ' Bool(2) latches when the hit distance is over 1.6 and is cleared by the next
                ' step when it drops under 1.4. The gap between 1.4 and 1.6 keeps small jitter
                ' from counting.
                InternalScripts(4).bInternal_Bool(2) = True
            End If
            If tCollision.bHasCollided = True And tCollision.fDistance < 1.4 And InternalScripts(4).bInternal_Bool(2) = True Then
                ' Each full cycle, high then low, adds exactly 1 to the counter.
                InternalScripts(4).sngInternal_Sng(2) += 1
                InternalScripts(4).bInternal_Bool(2) = False
            End If

            'back and forth move
            If tCollision.bHasCollided = True And InternalScripts(4).bInternal_Bool(1) = False And InternalScripts(4).sngInternal_Sng(2) > 3 Then
                'door move
                InternalScripts(4).bInternal_Bool(1) = True

                'update the scale
                Dim tobeId As Integer = Helper_GetMeshIndexFromID(20046)
                ' Scale is taken from the render mesh, while rotation and position come from the
                ' physics body.
                Dim vScale As TV_3DVECTOR = Meshes(tobeId).GetScale
                Dim vRot As TV_3DVECTOR = Physics.GetBodyRotation(lPhyMeshes(tobeId))
                Dim vBodyPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(tobeId))

                Dim sFileName As String = "maps\airfield\airfield_door2d.x"
                ' The mesh record's file name is kept in step with the newly loaded model.
                Mesh(tobeId).szFileName = sFileName
                ' The replacement loads in 16-bit texture mode with the auto transparency colour
                ' set, and the mode is set back to 32-bit after the swap.
                Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_16BITS)
                Scene.SetAutoTransColor(&HFF0000FF, False)
                Dim m As TVMesh = Scene.CreateMeshBuilder
                m.LoadXFile(sFileName)
                m.SetScale(vScale.x, vScale.y, vScale.z)
                ' The new mesh keeps the body's x and z but sits at a fixed height of -127.52.
                m.SetPosition(vBodyPos.x, -127.52, vBodyPos.z)
                m.SetRotation(vRot.x, vRot.y, vRot.z)
                m.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                m.SetAlphaTest(True, 128)

                ' The swap runs in this order: the old mesh is destroyed, a duplicate of the
                ' builder mesh goes into the same slot, and the builder is then released.
                Meshes(tobeId).Destroy()
                Meshes(tobeId) = m.Duplicate
                m.Destroy()

                ' The old body is destroyed and a static body is built from the new mesh so that
                ' collision follows the new model. Bool(1) is already set, so this block never
                ' runs again.
                Physics.DestroyBody(lPhyMeshes(tobeId))
                lPhyMeshes(tobeId) = Physics.CreateStaticMeshBody(Meshes(tobeId))
                Scene.SetAutoTransColor(&HFF0000FF, False)
                Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_32BITS)

                'play sound
                Sound_Play(InternalScripts(4).sInternal_Sound(1), vBodyPos)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Handles the prison gate in InternalScripts(5). A hint shows near the physics body of mesh
    ''' 30121, and once items 30 and 31 are held the script plays the sliding sound and swaps the
    ''' gate for another model, once. Item 32 is not checked here.
    ''' </summary>
    Private Sub Script_Update_Custom_05(ByVal bInit As Boolean) '<SUB> POWC_PRISON_1_OPEN
        If bInit = True Then
            '
            '*************************
            'guidance of the initiation
            '*************************
            'MAIN: 0=inactive; 1=active; 2=completed
            '/---
            'STATES:
            ' 0=player has no gate items
            ' 1=gate opened
            '---/
            'Bln:
            '  1='gate opened
            '
            '*************************

            InternalScripts(5).sInternal_Sound(1) = Sound_Create("sounds\sliding_open.wav", 10, 1000, False, False, 128, False)

            'finished
            Exit Sub
        End If
        'continue

        'add dialog if the player is close
        If InternalScripts(5).bInternal_Bool(1) = False Then
            '  calculate the distance to the next waypoint
            Dim vTargetPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(30121)))
            Dim sngTemp As Single = AI_Actor_Func_Dist3D(vPos, vTargetPos)

            ' Applies the same 2-unit, show-once hint rule as the camp gate.
            If sngTemp < 2 Then
                If GUI_IsOnList("I would need to open this gate somehow...") = False Then
                    GUI_AddText("I would need to open this gate somehow...")
                End If
            End If
        End If

        'check if the player has all the items
        If PlayerItems(30).bHasIt = True And PlayerItems(31).bHasIt = True And InternalScripts(5).bInternal_Bool(1) = False Then
            '
            'open the gate
            '
            Dim iObj As Integer = Helper_GetMeshIndexFromID(30121)
            ' Setting Bool(1) first makes the condition above false on every later frame, so the
            ' swap runs only once.
            InternalScripts(5).bInternal_Bool(1) = True

            'play sound
            Dim vGatePos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(iObj))
            Sound_Play(InternalScripts(5).sInternal_Sound(1), vGatePos)

            'replace the object
            'update the scale
            Dim vScale As TV_3DVECTOR = Meshes(iObj).GetScale
            ' Scale comes from the render mesh and rotation and position from the physics body,
            ' and all three are copied onto the new model so it sits in the same place.
            Dim vRot As TV_3DVECTOR = Physics.GetBodyRotation(lPhyMeshes(iObj))
            Dim vBodyPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(iObj))

            Dim sFileName As String = "maps\powcamp\powcamp_door2b.x"
            Mesh(iObj).szFileName = sFileName
            Dim m As TVMesh = Scene.CreateMeshBuilder
            m.LoadXFile(sFileName)
            m.SetScale(vScale.x, vScale.y, vScale.z)
            m.SetPosition(vBodyPos.x, vBodyPos.y, vBodyPos.z)
            m.SetRotation(vRot.x, vRot.y, vRot.z)
            m.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
            m.SetAlphaTest(True, 128)

            ' Uses the same destroy, duplicate and release order as the door swap, but here the
            ' height is kept and the texture mode is left unchanged.
            Meshes(iObj).Destroy()
            Meshes(iObj) = m.Duplicate
            m.Destroy()

            'update the trigger
            Physics.DestroyBody(lPhyMeshes(iObj))
            ' A static body is rebuilt from the new mesh so that collision matches it.
            lPhyMeshes(iObj) = Physics.CreateStaticMeshBody(Meshes(iObj))

            'gate light should be turned on
            Dim lTexID As Integer = Textures.LoadTexture("models\objects\switch_lampg_texture_1.png")
            ' Both lamp meshes, 30123 and 29123, get the loaded texture with second argument 1.
            Meshes(Helper_GetMeshIndexFromID(30123)).SetTexture(lTexID, 1)
            Meshes(Helper_GetMeshIndexFromID(29123)).SetTexture(lTexID, 1)

        End If
    End Sub

    ''' <summary>
    ''' Handles the two-target plane sabotage in InternalScripts(6), with markers 800 and 900 and
    ''' charges 801 and 901. Bool(1) and Bool(2) mark a target as planted, and Bool(3) and Bool(4)
    ''' mark it as blown. State 1 lets the player plant at either marker, and state 2 counts down
    ''' the charge just armed and then returns to state 1 until both are planted. State 3 ends the
    ''' level at a fixed point.
    ''' </summary>
    Private Sub Script_Update_Custom_06(ByVal bInit As Boolean) '<SUB> TRAININGCAMP_DESTROYPLANES
        Dim vPlayerTargetPos As TV_3DVECTOR

        If bInit = True Then
            '
            '*************************
            'guidance of the initiation
            '*************************
            'MAIN: 0=inactive; 1=active; 2=completed
            '/---
            'STATES:
            ' 0=inactive
            ' 1=waiting for the player to plant TNT
            ' 2=TNT planted
            ' 3=TNT exploded
            '---/
            'Sng: 
            '  1='standard state ticker (y-axis height)
            '  2='opacity value
            '  3='target m09_target1
            '  4='target m09_target2
            'Bln:
            ' 1=m09_target1_done
            ' 2=m09_target2_done
            ' 3=m09_target1_trigger
            ' 4=m09_target2_trigger
            'Itg:
            ' 1='rocket exploding sound
            '
            '*************************

            'create the material
            Materials.CreateMaterialQuick(1, 1, 1, 1, "button_material1")

            'initiate script
            With InternalScripts(6)

                'state
                .Internal_State = 1

                'sng
                .sngInternal_Sng(1) = 3 'ticker
                ' Sng(1) starts above the threshold of 2 so both target distances are measured on
                ' the first update. Sng(2) is the pulse opacity.
                .sngInternal_Sng(2) = 0.5 'opacity ticker

                'snd
                .sInternal_Sound(1) = Sound_Create("sounds\tick.wav", 10, 1000, False, False, 128, False)
                .sInternal_Sound(2) = Sound_Create("sounds\voices\rocketexplodes.wav", 50, 50, False, True, 128, True)


            End With

            'turn the mesh invencible
            Dim vMeshPos As TV_3DVECTOR = Meshes(Helper_GetMeshIndexFromID(2315)).GetPosition
            ' Raises mesh 2315 by 100, and state 3 later passes this mesh's index to
            ' Script_Play_Level.
            Meshes(Helper_GetMeshIndexFromID(2315)).SetPosition(vMeshPos.x, vMeshPos.y + 100, vMeshPos.z)

            'animate the texture
            Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_16BITS)
            ' Loads the same 60 stopwatch frames, with the same texture-mode switch, as the rocket
            ' handler.
            For M As Short = 1 To 60
                GameTimer.lStopwatchTex(M) = Textures.LoadTexture("textures\hud\stopwatch\stopwatch_animated4_frame_" & M.ToString.PadLeft(4, "0") & ".png", -1, -1, -1, &HFFFAFFAC)
            Next M
            Textures.SetTextureMode(CONST_TV_TEXTUREMODE.TV_TEXTUREMODE_32BITS)

            'finished
            Exit Sub
        End If
        '
        '----------------------------------------------------------------------
        '
        With InternalScripts(6)

            ' States 1 and 2 can alternate: each armed charge takes the script from 1 to 2, and
            ' the blast sends it back to 1 unless both targets are planted, in which case it goes
            ' to 3.
            Select Case .Internal_State

                Case 1 '<--- waiting for the player to plant TNT

                    'if we are close to the waypoint show the PICK ME message
                    Dim vCenterPos As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(534.7!, -123.8!, 378.5!)
                    ' This hint point is also the exit that state 3 checks.
                    If AI_Actor_Func_Dist3D(vPos, vCenterPos) < 2 Then
                        If GUI_IsOnList("Need to explode all the planes before escaping!") = False Then GUI_AddText("Need to explode all the planes before escaping!")
                    End If

                    'update tick
                    .sngInternal_Sng(1) += 0.05 * sngTick

                    ' Refreshes when the ticker passes 2, with the same timing as the rocket
                    ' handler.
                    If InternalScripts(6).sngInternal_Sng(1) > 2 Then
                        'reset the ticker
                        InternalScripts(6).sngInternal_Sng(1) = 0

                        '  slower tick
                        InternalScripts(6).sngInternal_Sng(2) += 0.04

                        'calculate the distance to the next waypoint
                        'target 1
                        If InternalScripts(6).bInternal_Bool(1) = False Then
                            vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(800)).GetPosition
                            ' Sng(3) holds the distance to marker 800 and Sng(4) the distance to
                            ' marker 900, and each is measured only while its marker is unplanted,
                            ' because a planted marker mesh is destroyed.
                            InternalScripts(6).sngInternal_Sng(3) = AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos)
                        End If
                        'target 2
                        If InternalScripts(6).bInternal_Bool(2) = False Then
                            vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(900)).GetPosition
                            InternalScripts(6).sngInternal_Sng(4) = AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos)
                        End If

                        'refresh
                        If InternalScripts(6).sngInternal_Sng(2) > 1 Then
                            ' Wraps the opacity back to 0.5 after 13 steps of 0.04.
                            InternalScripts(6).sngInternal_Sng(2) = 0.5
                        End If
                    End If

                    'set the opacity
                    Materials.SetOpacity(TV3D65TVGlobals_definst.GetMat("button_material1"), InternalScripts(6).sngInternal_Sng(2))
                    ' A planted target's button mesh is destroyed, so only the others are lit.
                    If InternalScripts(6).bInternal_Bool(1) = False Then Meshes(Helper_GetMeshIndexFromID(800)).SetMaterial(TV3D65TVGlobals_definst.GetMat("button_material1"))
                    If InternalScripts(6).bInternal_Bool(2) = False Then Meshes(Helper_GetMeshIndexFromID(900)).SetMaterial(TV3D65TVGlobals_definst.GetMat("button_material1"))

                    'check if the player presses E at the location
                    'helipad 1
                    If bKeyPressedE = True And (PlayerItems(70).bHasIt = True Or PlayerItems(71).bHasIt = True) And InternalScripts(6).sngInternal_Sng(3) < 0.8 And InternalScripts(6).bInternal_Bool(1) = False Then

                        'use explosives
                        Dim bUsedItem As Boolean = False
                        ' Exactly one explosive is used, with item 70 taken before 71 when both
                        ' are held. bUsedItem prevents a chain: clearing 70 in the first test
                        ' would otherwise make the third test true and clear 71 as well.
                        If PlayerItems(70).bHasIt = True And PlayerItems(71).bHasIt = True And bUsedItem = False Then
                            PlayerItems(70).bHasIt = False
                            bUsedItem = True
                        End If
                        If PlayerItems(70).bHasIt = True And PlayerItems(71).bHasIt = False And bUsedItem = False Then
                            PlayerItems(70).bHasIt = False
                            bUsedItem = True
                        End If
                        If PlayerItems(70).bHasIt = False And PlayerItems(71).bHasIt = True And bUsedItem = False Then
                            PlayerItems(71).bHasIt = False
                            bUsedItem = True
                        End If

                        'item 1 planted
                        InternalScripts(6).bInternal_Bool(1) = True

                        '  explosives used
                        InternalScripts(6).Internal_State = 2

                        '  reset sng(3)
                        InternalScripts(6).sngInternal_Sng(3) = 0

                        '  remove the current script
                        Meshes(Helper_GetMeshIndexFromID(800)).Enable(False)
                        ' Marker 800 is destroyed, which is why its distance and material steps
                        ' check Bool(1) first.
                        Meshes(Helper_GetMeshIndexFromID(800)).Destroy()

                        '  enable the sabotaged item
                        Meshes(Helper_GetMeshIndexFromID(801)).Enable(True)
                        ' The charge goes to a fixed position, and its rotation values are
                        ' converted from degrees with Math.Deg2Rad.
                        Meshes(Helper_GetMeshIndexFromID(801)).SetPosition(483.27!, -123.82!, 356.08!)
                        Meshes(Helper_GetMeshIndexFromID(801)).SetRotation(Math.Deg2Rad(76.2!), Math.Deg2Rad(-43.43!), 0)

                        '  enable the timer
                        GameTimer.bEnabled = True
                        ' Starts the 30-unit countdown, and state 2 counts down one charge at a
                        ' time.
                        GameTimer.sngTimer = 30

                    ElseIf bKeyPressedE = True And InternalScripts(6).sngInternal_Sng(3) < 0.8 And PlayerItems(70).bHasIt = False And PlayerItems(71).bHasIt = False And InternalScripts(6).bInternal_Bool(1) = False Then
                        'player is missing the explosives
                        If GUI_IsOnList("I would need some sort of explosives here...") = False Then GUI_AddText("I would need some sort of explosives here...")
                    End If

                    'helipad 2
                    If bKeyPressedE = True And (PlayerItems(70).bHasIt = True Or PlayerItems(71).bHasIt = True) And InternalScripts(6).sngInternal_Sng(4) < 0.8 And InternalScripts(6).bInternal_Bool(2) = False Then

                        'use explosives
                        Dim bUsedItem As Boolean = False
                        ' Applies the same one-item rule as helipad 1, taking item 70 before 71.
                        If PlayerItems(70).bHasIt = True And PlayerItems(71).bHasIt = True And bUsedItem = False Then
                            PlayerItems(70).bHasIt = False
                            bUsedItem = True
                        End If
                        If PlayerItems(70).bHasIt = True And PlayerItems(71).bHasIt = False And bUsedItem = False Then
                            PlayerItems(70).bHasIt = False
                            bUsedItem = True
                        End If
                        If PlayerItems(70).bHasIt = False And PlayerItems(71).bHasIt = True And bUsedItem = False Then
                            PlayerItems(71).bHasIt = False
                            bUsedItem = True
                        End If

                        'item 2 planted
                        InternalScripts(6).bInternal_Bool(2) = True

                        '  explosives used
                        InternalScripts(6).Internal_State = 2

                        '  reset sng(4)
                        InternalScripts(6).sngInternal_Sng(4) = 0

                        '  remove the current script
                        Meshes(Helper_GetMeshIndexFromID(900)).Enable(False)
                        ' Marker 900 is destroyed, and Bool(2) keeps later frames from touching
                        ' it.
                        Meshes(Helper_GetMeshIndexFromID(900)).Destroy()

                        '  enable the sabotaged item
                        Meshes(Helper_GetMeshIndexFromID(901)).Enable(True)
                        Meshes(Helper_GetMeshIndexFromID(901)).SetPosition(586.38!, -123.92!, 328.41!)
                        Meshes(Helper_GetMeshIndexFromID(901)).SetRotation(Math.Deg2Rad(88.44!), Math.Deg2Rad(121.01!), 0)

                        '  enable the timer
                        GameTimer.bEnabled = True
                        ' The timer restarts at 30 for this charge.
                        GameTimer.sngTimer = 30

                    ElseIf bKeyPressedE = True And InternalScripts(6).sngInternal_Sng(4) < 0.8 And PlayerItems(70).bHasIt = False And PlayerItems(71).bHasIt = False And InternalScripts(6).bInternal_Bool(2) = False Then
                        'player is missing the explosives
                        If GUI_IsOnList("I would need some sort of explosives here...") = False Then GUI_AddText("I would need some sort of explosives here...")
                    End If

                    'update game level
                    If InternalScripts(6).bInternal_Bool(3) = True Then
                        ' After a target has blown, Player.sngFireInterval grows by the frame time
                        ' while the player is within 5 of mesh 30144 or 30245. States 2 and 3
                        ' repeat the same two tests.
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30144)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If
                    If InternalScripts(6).bInternal_Bool(4) = True Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30245)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If

                ' Targets the charge that is planted but not yet blown, which is 801 if target 1
                ' is armed and otherwise 901. Planting happens only in state 1, so at most one
                ' charge is armed at a time.
                Case 2 '<--- TNT planted

                    'get rockets position
                    If InternalScripts(6).bInternal_Bool(1) = True And InternalScripts(6).bInternal_Bool(3) = False Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(801)).GetPosition
                    ElseIf InternalScripts(6).bInternal_Bool(2) = True And InternalScripts(6).bInternal_Bool(4) = False Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(901)).GetPosition
                    End If


                    'calculate the distance to the next waypoint
                    InternalScripts(6).sngInternal_Sng(3) = AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos)

                    'start / update exploding process
                    GameTimer.sngTimer -= 0.001 * sngTick
                    ' Uses the same rounded-value tick as the rocket handler, played at the armed
                    ' charge.
                    If System.Math.Round(GameTimer.sngTimer) <> GameTimer.iShowTimer Then
                        'play tick sound
                        Sound_Play(InternalScripts(6).sInternal_Sound(1), vPlayerTargetPos)
                    End If
                    'get current second(timer is in milliseconds)
                    GameTimer.iShowTimer = System.Math.Round(GameTimer.sngTimer)

                    'if we are close to the waypoint show the PICK ME message
                    Dim vCenterPos As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(534.7!, -123.8!, 378.5!)
                    ' Shows the same reminder hint while a charge is counting down.
                    If AI_Actor_Func_Dist3D(vPos, vCenterPos) < 2 Then
                        If GUI_IsOnList("Need to explode all the planes before escaping!") = False Then GUI_AddText("Need to explode all the planes before escaping!")
                    End If

                    ' On expiry the death check reads Sng(3), which was just refreshed to the
                    ' distance from the armed charge. Only the charge picked by the same
                    ' planted-but-not-blown test is blown: its flag is set and actors within 15 of
                    ' its first mesh are killed.
                    If GameTimer.sngTimer < 0 Then

                        'if the player is close enough then kill him
                        If InternalScripts(6).sngInternal_Sng(3) < 5 Then
                            'kill him
                            Player.iHealth = 0
                        End If

                        'remove the tank + building
                        If InternalScripts(6).bInternal_Bool(1) = True And InternalScripts(6).bInternal_Bool(3) = False Then
                            'remove the tank
                            Meshes(Helper_GetMeshIndexFromID(801)).Enable(False)
                            'prevent collision
                            Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(30144))
                            Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(30145))
                            'update status
                            InternalScripts(6).bInternal_Bool(3) = True
                            'kill actors
                            AI_Actor_KillActorsByRadius(Meshes(Helper_GetMeshIndexFromID(30144)).GetPosition, 15)
                        ElseIf InternalScripts(6).bInternal_Bool(2) = True And InternalScripts(6).bInternal_Bool(4) = False Then
                            'remove the tank
                            Meshes(Helper_GetMeshIndexFromID(901)).Enable(False)
                            'prevent collision
                            Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(30245))
                            Call Script_SetBulletCollided(Helper_GetMeshIndexFromID(30246))
                            'update status
                            InternalScripts(6).bInternal_Bool(4) = True
                            'kill actors
                            AI_Actor_KillActorsByRadius(Meshes(Helper_GetMeshIndexFromID(30245)).GetPosition, 15)
                        End If

                        '  enable the current 
                        InternalScripts(6).sngInternal_Sng(1) = 3 'ticker
                        ' The ticker goes back to 3 so that a return to state 1 refreshes the
                        ' distances on its first frame, and the opacity restarts at 0.5.
                        InternalScripts(6).sngInternal_Sng(2) = 0.5 'opacity ticker

                        'state
                        If InternalScripts(6).bInternal_Bool(1) = True And InternalScripts(6).bInternal_Bool(2) = True Then
                            'completed
                            InternalScripts(6).Internal_State = 3
                        Else
                            ' With one target left, state 1 resumes and the timer is zeroed and
                            ' disabled until the next planting sets it to 30. For example,
                            ' planting 800 first gives states 1, 2, 1, and planting 900 afterwards
                            ' gives 2 and then 3.
                            InternalScripts(6).Internal_State = 1
                            'reset the timer
                            GameTimer.sngTimer = 0
                            GameTimer.bEnabled = False
                        End If


                    End If

                    'update game level
                    If InternalScripts(6).bInternal_Bool(3) = True Then
                        ' The proximity effect is repeated here so it keeps working while the
                        ' other charge counts down.
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30144)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If
                    If InternalScripts(6).bInternal_Bool(4) = True Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30245)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If

                ' Keeps the proximity effect going, and reaching the fixed point finishes the
                ' level.
                Case 3 '<--- both tanks completed

                    'update game level
                    If InternalScripts(6).bInternal_Bool(3) = True Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30144)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If
                    If InternalScripts(6).bInternal_Bool(4) = True Then
                        vPlayerTargetPos = Meshes(Helper_GetMeshIndexFromID(30245)).GetPosition
                        If AI_Actor_Func_Dist3D(vPos, vPlayerTargetPos) < 5 Then
                            Player.sngFireInterval += sngTick
                        End If
                    End If


                    'level completed
                    Dim vCenterPos As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(534.7!, -123.8!, 378.5!)
                    If AI_Actor_Func_Dist3D(vPos, vCenterPos) < 2 Then
                        ' Calls Script_Play_Level with the index of mesh 2315 and 0 while the
                        ' player is within 2 units.
                        Script_Play_Level(Helper_GetMeshIndexFromID(2315), 0)
                    End If

                Case 4 '<--- completed - do nothing

            End Select

        End With
    End Sub

    ''' <summary>
    ''' The body is empty, so both the init call and the per-frame calls return at once.
    ''' </summary>
    Private Sub Script_Update_Custom_07(ByVal bInit As Boolean) '<SUB> PLANE_TUTORIAL_LEVEL
    End Sub

    ''' <summary>
    ''' The body is empty, so any call returns at once.
    ''' </summary>
    Private Sub Script_Update_Custom_08(ByVal bInit As Boolean) '<SUB> PLANE_SCRIPT_C130DESTROY
    End Sub

    ''' <summary>
    ''' The body is empty, so any call returns at once.
    ''' </summary>
    Private Sub Script_Update_Custom_09(ByVal bInit As Boolean) '<SUB> PLANE_SCRIPT_FUELTRUCK
    End Sub

    ''' <summary>
    ''' The body is empty, so any call returns at once.
    ''' </summary>
    Private Sub Script_Update_Custom_10(ByVal bInit As Boolean) '<SUB> PLANE_SCRIPT_FIGHTERDESTROY
    End Sub

End Module
