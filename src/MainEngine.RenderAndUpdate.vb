' Holds the per-frame render and update passes of the main engine module, plus the vehicle
' path-following AI. Render_All draws the scene in a fixed order: atmosphere, landscapes, actors,
' meshes, vehicles, weapons, shadows, 2D and HUD. Update_All runs physics, actors, atmosphere, AI,
' player or vehicle control, scripts, sound, GUI and the end-game blackout, and it skips all of it
' while bPause is set. The render and update passes share module flags such as bPause,
' bEngineModePick and bEngineModeInVehicle. Vehicle AI keeps its path state in PathVehicle and
' each vehicle's AIPath, which SEARCH_Path fills and the SEARCH state consumes node by node.
Imports System.IO
Imports MTV3D65
Partial Module MainEngine

#Region "Globals"

#Region "Engine"
    ''' <summary>
    ''' When set, weapon rendering in Render_All and weapon updating in Update_All are both
    ''' suppressed.
    ''' </summary>
    Private bEngineModePick As Boolean
    ''' <summary>
    ''' Gate for Render_Landscapes; while False no landscape is drawn, in either the main pass or
    ''' the reflection pass.
    ''' </summary>
    Private bLandscapeRender As Boolean
    ''' <summary>
    ''' Request flag read by Update_Blackout, which clears it once the fade-out has started so the
    ''' fade is only triggered once.
    ''' </summary>
    Private bBlackOutEndGame As Boolean
    ''' <summary>
    ''' Together with Player.bDead, this makes Update_Blackout ramp sngBlackOutDeadAlpha up toward
    ''' 1.
    ''' </summary>
    Private bEndGame As Boolean
    ''' <summary>
    ''' Set from the moment the end-game fade starts until IsFadeFinished reports completion.
    ''' </summary>
    Private bBlackOutEndGameStarted As Boolean


    'AI
    Private AIObjVehicle As TVAI

    'Shaders

    'Paths
    Private PathVehicle() As TVPath

    ''' <summary>
    ''' Mesh indices drawn before Scene.RenderAllMeshes; entries that are zero or negative are
    ''' skipped, so slot 0 can never be listed here.
    ''' </summary>
    Private iMeshPrerender() As Integer

    ''' <summary>
    ''' Accumulated texture offsets for scrolling the water when the water shader is off; they grow
    ''' every frame and are never reset here.
    ''' </summary>
    Private WaterTransX As Single
    Private WaterTransY As Single

#End Region

#Region "Variables"
#End Region

#End Region

#Region "Types"



#End Region

#Region "Vars"

#End Region

#Region "Objects"

#End Region

#Region "Subs Both Engines"

    ''' <summary>
    ''' Order matters: shadows are finalized only after all shadow-casting geometry is drawn, and 2D
    ''' and HUD come last so they overlay the 3D scene.
    ''' </summary>
    Private Sub Render_All()
        Using Profiler.HookUp("Atmosphere")
            Render_Atmosphere()
        End Using

        Using Profiler.HookUp("Landscapes")
            Render_Landscapes()
        End Using

        Using Profiler.HookUp("Actors")
            Render_Actors(True)
        End Using

        Using Profiler.HookUp("Meshes")
            Render_Meshes()
        End Using

        Using Profiler.HookUp("Vehicles")
            Render_Vehicles()
        End Using

        ' Weapons are hidden while driving a vehicle or in pick mode.
        If EngineSettings.bRenderWeapons And _
        Not bEngineModeInVehicle And _
        Not bEngineModePick Then
            Render_Weapons()
        End If
        If EngineSettings.bShadows Then
            Using Profiler.HookUp("Shadows")
                Scene.FinalizeShadows()
            End Using
        End If


        Using Profiler.HookUp("2D")
            ' Render_2D gets False when full 2D is on, and True when only the FPS display is
            ' enabled; with both off nothing is drawn.
            If EngineSettings.bRender2D = True Then
                Render_2D(False)
            ElseIf EngineSettings.bRender2D = False And _
            EngineSettings.bFPS = True Then
                Render_2D(True)
            End If
        End Using


        If EngineSettings.bRenderHUD = True And _
        Not bEngineModeInVehicle Then
            Using Profiler.HookUp("2D")
                Render_HUD()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' With bForReflection True, only landscapes whose Landscape(a) settings entry has
    ''' bWaterReflection are drawn; Landscape holds the settings and Landscapes the render objects
    ''' at the same index.
    ''' </summary>
    Private Sub Render_Landscapes(Optional ByRef bForReflection As Boolean = False)
        If bLandscapeRender = False Then Exit Sub

        For a As Short = 0 To intNumLands - 1 Step 1
            If bForReflection = False Then
                Landscapes(a).Render()
            Else
                If Landscape(a).bWaterReflection = True Then
                    Landscapes(a).Render()
                End If
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Main pass: each prerender mesh is drawn explicitly, then disabled so RenderAllMeshes does
    ''' not draw it a second time, then re-enabled for the next frame. Skipping the re-enable loop
    ''' would leave those meshes invisible from the next frame on.
    ''' </summary>
    Private Sub Render_Meshes(Optional ByRef bForReflection As Boolean = False)
        If bForReflection = False Then
            For a As Short = 0 To UBound(iMeshPrerender) Step 1
                If Not iMeshPrerender(a) <= 0 Then
                    Meshes(iMeshPrerender(a)).Render()
                    Meshes(iMeshPrerender(a)).Enable(False)
                End If
            Next a

            Scene.RenderAllMeshes(True)

            For a As Short = 0 To UBound(iMeshPrerender) Step 1
                If Not iMeshPrerender(a) <= 0 Then
                    Meshes(iMeshPrerender(a)).Enable(True)
                End If
            Next

            For a As Short = 0 To intNumMiniMeshes - 1 Step 1
                MiniMeshes(a).Render()
            Next
        Else 'Water Reflection
            ' Reflection pass ignores the prerender list and filters every mesh and mini mesh by
            ' its bWaterReflection setting.
            For a As Short = 0 To intNumMeshes - 1 Step 1
                If Mesh(a).bWaterReflection = True Then
                    Meshes(a).Render()
                End If
            Next a

            For a As Short = 0 To intNumMiniMeshes - 1 Step 1
                If MiniMesh(a).bWaterReflection = True Then
                    MiniMeshes(a).Render()
                End If
            Next a
        End If
    End Sub

    ''' <summary>
    ''' A vehicle with an attachment draws its ChassisA object instead of ChassisS, and only the one
    ''' chosen is rendered; wheels 0 to intWheelCount-1 follow in both passes.
    ''' </summary>
    Private Sub Render_Vehicles(Optional ByRef bForReflection As Boolean = False)
        Dim w As Object
        For a As Short = 0 To intNumVehicles - 1 Step 1
            If bForReflection = False Then
                If Vehicles(a).bHasAttachment = False Then
                    Vehicles(a).Vehicle_ChassisS.Render()
                Else
                    Vehicles(a).Vehicle_ChassisA.Render()
                End If

                ' w is declared As Object, so it is converted with CInt before indexing.
                For w = 0 To Vehicles(a).intWheelCount - 1 Step 1
                    Vehicles(a).Vehicle_Wheels(CInt(w)).Render()
                Next

            Else 'For Reflection

                If Vehicles(a).bWaterReflection = True Then
                    If Vehicles(a).bHasAttachment = False Then
                        Vehicles(a).Vehicle_ChassisS.Render()
                    Else
                        Vehicles(a).Vehicle_ChassisA.Render()
                    End If

                    For w = 0 To Vehicles(a).intWheelCount - 1 Step 1
                        Vehicles(a).Vehicle_Wheels(CInt(w)).Render()
                    Next
                End If
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Actors render with animation updates only when bActorUpdate is True and the game is not
    ''' paused. The weapon attachment below tests bActorUpdate, not bCanUpdate, so it still runs
    ''' during pause.
    ''' </summary>
    Private Sub Render_Actors(Optional ByRef bActorUpdate As Boolean = True, Optional ByRef bForReflection As Boolean = False)
        Dim bCanUpdate As Boolean = bActorUpdate

        'Not active with other engines
        If bPause = True Then bCanUpdate = False

        For a As Short = 0 To intNumActors - 1 Step 1
            If Actor(a).bNoRenderActor = True Then Continue For
            ' AI-driven actors are turned +90 degrees about Y just for drawing and turned back
            ' right after, so the rotation seen by Update_Actors and the AI stays unchanged.
            If Actor(a).bUpdateAI = True Then
                Actors(a).RotateY(PI / 2, True)
                Actors(a).Render(bCanUpdate)
                Actors(a).RotateY(-PI / 2, True)
            Else
                Actors(a).Render(bCanUpdate)
            End If

            'Update for weapon attact, and then render
            If bActorUpdate = True And _
            Actor(a).bUpdateAI = True And _
            Not ActorWeapons(a) Is Nothing Then
                With ActorWeapons(a)
                    ' Reparents the weapon to the actor's iWeaponIndex sub-node with the
                    ' configured offset and rotation each frame, so the weapon follows the
                    ' animation; it is drawn only if the actor currently has it.
                    .SetParentEx(CONST_TV_NODETYPE.TV_NODETYPE_ACTOR, _
                     Actors(a).GetIndex, _
                     Actor(a).iWeaponIndex, _
                     Actor(a).Weapon.Offset.x, _
                     Actor(a).Weapon.Offset.y, _
                     Actor(a).Weapon.Offset.z, _
                     Actor(a).Weapon.Rotation.x, _
                     Actor(a).Weapon.Rotation.y, _
                     Actor(a).Weapon.Rotation.z, _
                     True)
                    If Actor(a).Weapon.bHasIt = True Then
                        .Render(True)
                    End If
                End With
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Input is read before the area checks run.
    ''' </summary>
    Private Sub Check_All()
        Check_Input()

        'Custom Function
        Check_Areas()
    End Sub

    ''' <summary>
    ''' Physics runs first so that Update_Actors copies the freshly simulated mesh positions;
    ''' Update_Blackout runs last and may end the main loop.
    ''' </summary>
    Private Sub Update_All()
        If bPause = False Then

            Using Profiler.HookUp("Physics")
                Update_Physics()
            End Using

            Update_Actors()
            Update_Atmosphere()

            Using Profiler.HookUp("AI")
                AI_Actor_Update()
                AI_Vehicle_Update()
            End Using

            If bEngineModeInVehicle = True Then
                Using Profiler.HookUp("Player")
                    Update_Vehicle()
                    Update_VehicleIdle()
                End Using
            End If


            If bEngineModePlayer = True Then
                Using Profiler.HookUp("Player")
                    Update_Player()
                    Update_PlayerCheck()
                    ' The player weapon updates only in normal play: not in viewer or pick mode,
                    ' and not once the player is dead.
                    If Not bEngineModeViewer And _
                    Not bEngineModePick Then
                        If Player.bDead = False Then
                            Weapon_Update()
                        End If
                    End If
                End Using
            End If

            Script_Update()
            Sprite_Update()

            Sound_UpdateSystem()

            GUI_Update()

            Update_Blackout()
        End If
    End Sub

#End Region

#Region "Vehicle AI"

    ''' <summary>
    ''' Refreshes each vehicle's cached position before running its state logic, so distance checks
    ''' inside the state handlers use this frame's physics position.
    ''' </summary>
    Private Sub AI_Vehicle_Update()
        For iVC As Integer = 0 To intNumVehicles - 1
            AI_Vehicle_Update_ValuesPriority(iVC)
            AI_Vehicle_Update_States_MAIN(iVC)
        Next iVC
    End Sub

    Private Sub AI_Vehicle_Update_ValuesPriority(ByRef iVC As Short)
        With Vehicles(iVC)
            ' vVPos is the chassis position read from the physics body; SEARCH_Path and the SEARCH
            ' state measure all their distances from it.
            .vVPos = Physics.GetBodyPosition(.lPhyChassis)
        End With
    End Sub

#Region "Vehicle Update Main States"

    ''' <summary>
    ''' Puts the vehicle into SEARCH/Search and starts a node path toward the player, a point or
    ''' another vehicle. Targets within 0.8 * iWorldScale in 2D are treated as reached, e.g. with
    ''' iWorldScale 10 anything closer than 8 units. In that case no path is searched: the player
    ''' case switches the action to Wait, while the point and mate cases just return.
    ''' </summary>
    Private Sub AI_Vehicle_SEARCH_Path(ByRef SearchType As ENUM_Search_Type, _
                                       ByRef iVC As Short, _
                                       ByRef vPathTarget As TV_3DVECTOR, _
                                       Optional ByRef intMateVehNo As Short = 0)

        With Vehicles(iVC)
            If .Vehicle_State <> ENUM_AI_Vehicle_State.AI_Vehicle_State_SEARCH Then
                AI_Vehicle_Func_ChangeState(iVC, ENUM_AI_Vehicle_State.AI_Vehicle_State_SEARCH)
            End If
            If .Vehicle_Action <> ENUM_AI_Vehicle_Action.AI_Vehicle_Action_SEARCH_Search Then
                AI_Vehicle_Func_ChangeAction(iVC, ENUM_AI_Vehicle_Action.AI_Vehicle_Action_SEARCH_Search)
            End If

            Select Case SearchType
                Case ENUM_Search_Type.ThePlayer
                    If AI_Func_Dist2D(.vVPos, vPos) > 0.8 * iWorldScale Then
                        .AIPath.vTargetPos = vPos
                    Else
                        AI_Vehicle_Func_ChangeAction(iVC, ENUM_AI_Vehicle_Action.AI_Vehicle_Action_SEARCH_Wait)
                        Exit Sub
                    End If

                Case ENUM_Search_Type.point
                    If AI_Func_Dist2D(.vVPos, vPathTarget) > 0.8 * iWorldScale Then
                        .AIPath.vTargetPos = vPathTarget
                    Else
                        Exit Sub
                    End If

                Case ENUM_Search_Type.Mate
                    If AI_Func_Dist2D(.vVPos, Vehicles(intMateVehNo).vVPos) > 0.8 * iWorldScale Then
                        .AIPath.vTargetPos = Vehicles(intMateVehNo).vVPos
                    Else
                        Exit Sub
                    End If
            End Select


            Dim lNodes As Integer 'Not true enemy type - all ai level same and include all
            ' lNodes is filled by FindNodePath; PathVehicle(iVC) is overwritten on every search,
            ' even when no path results.
            PathVehicle(iVC) = AIObjVehicle.FindNodePath(.vVPos, .AIPath.vTargetPos, lNodes)

            ' lNodes is 1 only when a node path was found.
            If lNodes = 1 Then
                .AIPath.bHasPath = True
                'Dont follow your self
                .AIPath.intActualNode = 2
                ' The acceleration sound starts only when a path was found; the SEARCH state keeps
                ' updating it and stops it on arrival.
                Sound_Play(.VehiclePreset.sAccSound, .vVPos)
            Else
                .AIPath.bHasPath = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Only SEARCH has per-frame behaviour here; ATTACK and IDLE dispatch to empty handlers, and
    ''' any other state is ignored.
    ''' </summary>
    Private Sub AI_Vehicle_Update_States_MAIN(ByRef iVC As Short)
        Select Case Vehicles(iVC).Vehicle_State
            Case ENUM_AI_Vehicle_State.AI_Vehicle_State_SEARCH
                AI_Vehicle_Update_States_SEARCH(iVC)

            Case ENUM_AI_Vehicle_State.AI_Vehicle_State_ATTACK
                AI_Vehicle_Update_States_ATTACK(iVC)

            Case ENUM_AI_Vehicle_State.AI_Vehicle_State_IDLE
                AI_Vehicle_Update_States_IDLE(iVC)

        End Select
    End Sub

#End Region

#Region "Vehicle Update Sub States"

    ''' <summary>
    ''' Follows PathVehicle(iVC) one node at a time. The vehicle first turns on the spot until
    ''' AI_Vehicle_Func_GetAngleSign returns neither 1 nor -1, then drives forward. It advances to
    ''' the next node within 2 * iWorldScale of the current one and clears the path within 3 *
    ''' iWorldScale of the final target.
    ''' </summary>
    Private Sub AI_Vehicle_Update_States_SEARCH(ByRef iVC As Short)
        With Vehicles(iVC)
            Select Case .Vehicle_Action
                Case ENUM_AI_Vehicle_Action.AI_Vehicle_Action_SEARCH_Search
                    If .AIPath.bHasPath = True Then
                        If .AIPath.intActualNode < PathVehicle(iVC).GetNodeCount Then
                            .AIPath.vNodePos = PathVehicle(iVC).GetNode(.AIPath.intActualNode)

                            Dim sAngle As Short = CShort(AI_Vehicle_Func_GetAngleSign(iVC, .AIPath.vNodePos))
                            Dim rotSign As Single

                            ' The angle sign is inverted to get the turn direction; any other
                            ' value, such as 0, leaves rotSign at 0 and falls through to driving.
                            If sAngle = 1 Then
                                rotSign = -1
                            ElseIf sAngle = -1 Then
                                rotSign = 1
                            End If

                            If rotSign = 1 Or rotSign = -1 Then
                                ' Linear velocity is zeroed while turning, so the vehicle pivots
                                ' in place; the yaw speed scales with frame time, e.g. sngTick 16
                                ' gives 1.6 about Y.
                                Physics.SetBodyLinearVelocity(.lPhyChassis, New TV_3DVECTOR(0, 0, 0), False)
                                Physics.SetBodyAngularVelocity(.lPhyChassis, New TV_3DVECTOR(0, rotSign * sngTick * 0.1, 0), False)
                            Else
                                'Move on
                                Dim vDriveVel As TV_3DVECTOR

                                Dim vmatChassis As TV_3DMATRIX
                                If .bHasAttachment = False Then
                                    vmatChassis = .Vehicle_ChassisS.GetMatrix()
                                Else
                                    vmatChassis = .Vehicle_ChassisA.GetMatrix()
                                End If
                                Dim vVel As TV_3DVECTOR = Physics.GetBodyLinearVelocity(.lPhyChassis, False)

                                ' Drive velocity is the chassis matrix third row (its local
                                ' forward axis) scaled by 0.6; adding the zero vector leaves it
                                ' unchanged.
                                vDriveVel = Math.VAdd(Math.VScale(New TV_3DVECTOR(vmatChassis.m31, vmatChassis.m32, vmatChassis.m33), 0.6), New TV_3DVECTOR(0, 0, 0))

                                ' Velocity is only applied when the forward vector has a
                                ' horizontal component, so a chassis facing straight up or down
                                ' gets no push.
                                If vDriveVel.x <> 0 Or vDriveVel.z <> 0 Then
                                    Physics.SetBodyLinearVelocity(.lPhyChassis, vDriveVel, False)
                                    Vehicle_RotateAttachment(iVC, 1, 1)
                                    Vehicle_RotateAttachment(iVC, 2, 1)
                                    Sound_Update(.VehiclePreset.sAccSound, .vVPos)
                                End If

                                ' Arrival uses the live physics position instead of vVPos and
                                ' resets the path, stops the body and silences the acceleration
                                ' sound. The later node check then sees bHasPath False and does
                                ' nothing.
                                If AI_Func_Dist2D(.AIPath.vTargetPos, Physics.GetBodyPosition(.lPhyChassis)) < 3 * iWorldScale Then
                                    'Reset
                                    PathVehicle(iVC) = Nothing
                                    Physics.SetBodyLinearVelocity(.lPhyChassis, New TV_3DVECTOR(0, 0, 0), False)
                                    .AIPath.intActualNode = 0
                                    .AIPath.bHasPath = False
                                    Sound_Stop(.VehiclePreset.sAccSound.lChannel)
                                End If

                                If .AIPath.bHasPath = True Then
                                    If AI_Func_Dist2D(.AIPath.vNodePos, .vVPos) < 2 * iWorldScale Then
                                        .AIPath.intActualNode = CShort(.AIPath.intActualNode + 1)
                                    End If
                                End If
                            End If
                        ' Running past the last node clears the path without stopping the body or
                        ' the sound, unlike the arrival check above.
                        ElseIf .AIPath.intActualNode >= PathVehicle(iVC).GetNodeCount Then
                            'Reset
                            PathVehicle(iVC) = Nothing
                            .AIPath.intActualNode = 0
                            .AIPath.bHasPath = False
                        End If
                    End If
                ' Wait does nothing per frame; the vehicle stays put until another SEARCH_Path
                ' call switches the action back to Search.
                Case ENUM_AI_Vehicle_Action.AI_Vehicle_Action_SEARCH_Wait
            End Select
        End With
    End Sub


    Private Sub AI_Vehicle_Update_States_ATTACK(ByRef iVC As Short)

    End Sub

    Private Sub AI_Vehicle_Update_States_IDLE(ByRef iVC As Short)


    End Sub

#End Region

#End Region

#Region "Part Updates"

    'OTHERS

    Private Sub Update_VehicleIdle()
    End Sub

    'RENDER-EFFECTS
    Private Sub Update_Blackout()
        ' A one-shot trigger: the request flag is cleared and the started flag set in the same
        ' step, so FadeOut(1500) is called only once.
        If bBlackOutEndGame = True And bBlackOutEndGameStarted = False Then
            GFXEffects.FadeOut(1500)
            bBlackOutEndGame = False
            bBlackOutEndGameStarted = True
        End If

        If bBlackOutEndGameStarted = True Then
            ' When the fade completes, the main loop is stopped through bDoLoop and the end-game
            ' loop flagged; clearing the started flag keeps this from running again.
            If GFXEffects.IsFadeFinished = True Then
                bDoLoop = False
                bEndGameLoop = True
                Engine.Clear()
                bBlackOutEndGameStarted = False
            End If
        End If

        If Player.bDead = True Or bEndGame = True Then
            If sngBlackOutDeadAlpha < 1.0F Then
                ' The death or end-game fade grows with frame time and is clamped at 1, e.g.
                ' sngTick 20 adds 0.01 per frame, reaching full after 100 frames.
                sngBlackOutDeadAlpha += sngTick * 0.0005
                If sngBlackOutDeadAlpha > 1.0F Then
                    sngBlackOutDeadAlpha = 1.0F
                End If
            End If
        End If
    End Sub

    'MESH
    Private Sub Update_Actors()

        ' For AI-driven actors the visible actor follows its ActorMeshes counterpart: the position
        ' is raised by 0.2 * iWorldScale plus sngAnimOffset, e.g. 2.5 with iWorldScale 10 and
        ' offset 0.5. The mesh rotation is then copied back from the actor.
        For a As Short = 0 To intNumActors - 1 Step 1
            If Actor(a).bUpdateAI = True Then
                Actors(a).SetPosition(ActorMeshes(a).GetPosition().x, _
                (ActorMeshes(a).GetPosition().y + iWorldScale * 0.2 + Actor(a).sngAnimOffset), ActorMeshes(a).GetPosition().z)

                ActorMeshes(a).SetRotationMatrix(Actors(a).GetRotationMatrix())
            End If
        Next a
    End Sub

    'RENDER-FX
    Private Sub Update_Atmosphere()
        ' The two fog blocks exclude each other: whichever is enabled is re-applied every frame
        ' and switches the other off. The Enabled flags set further down only take effect on the
        ' next call.
        If WaterFog.Enabled = True Then
            AtmosFog.Enabled = False
            Atmosphere.Fog_Enable(False)
            Atmosphere.Fog_SetType(WaterFog.Algo, WaterFog.type)
            Atmosphere.Fog_SetParameters(WaterFog.Start, WaterFog.End_Renamed, WaterFog.Density)
            Atmosphere.Fog_SetColor(WaterFog.Color.r, WaterFog.Color.g, WaterFog.Color.b)
            Atmosphere.Fog_Enable(True)
        End If

        If AtmosFog.Enabled = True Then
            WaterFog.Enabled = False
            Atmosphere.Fog_Enable(False)
            Atmosphere.Fog_SetType(AtmosFog.Algo, AtmosFog.type)
            Atmosphere.Fog_SetParameters(AtmosFog.Start, AtmosFog.End_Renamed, AtmosFog.Density)
            Atmosphere.Fog_SetColor(AtmosFog.Color.r, AtmosFog.Color.g, AtmosFog.Color.b)
            Atmosphere.Fog_Enable(True)
        End If

        If bLevelHasWater = True And bLevelHasWaterFog = True Then
            ' Underwater means the player position vPos is below intWaterLevel. The frame is then
            ' copied from the main buffer and redrawn as a fullscreen quad through the underwater
            ' shader, and time spent submerged accumulates in sngWaterInterval.
            If vPos.y < intWaterLevel Then
                WaterFog.Enabled = True

                If bLevelHasFog = True Then
                    AtmosFog.Enabled = False
                End If

                WaterRSUW.BltFromMainBuffer()

                Screen2D.Action_Begin2D()
                Screen2D.Draw_FullscreenQuadWithShader(WaterShaderUW, 0, 0, 1, 1, WaterRSUWID)
                Screen2D.Action_End2D()

                Player.sngWaterInterval += sngTick
                Player.bInWater = True
            Else
                ' Leaving the water resets the submerged timer and restores atmospheric fog only
                ' for levels that have it.
                Player.sngWaterInterval = 0
                Player.bInWater = False
                WaterFog.Enabled = False
                If bLevelHasFog = True Then
                    AtmosFog.Enabled = True
                End If
            End If
        Else
            WaterFog.Enabled = False
            If bLevelHasFog = True Then
                AtmosFog.Enabled = True
            End If
        End If

        ' Without the water shader, the water texture is scrolled instead: each offset grows by
        ' sngTick * 0.000004 per frame, e.g. 0.000064 at sngTick 16, with the texture tiled 3 by
        ' 3.
        If EngineSettings.bWaterShader = False And bLevelHasWater = True Then
            WaterMesh.SetTextureModEnable(True)
            WaterTransX += sngTick * 0.000004
            WaterTransY += sngTick * 0.000004
            WaterMesh.SetTextureModTranslationScale(WaterTransX, WaterTransY, 3, 3)
        End If
    End Sub

#End Region

End Module
