' Drives each AI actor's behaviour every frame through two layers: a generic state-transition pass
' and optional per-actor scripted sequences. AI_Actor_Update_StateTransition reads the actor's
' timers, visibility flags, distance and hit flag, then moves it between the DIE, ATTACK, SEARCH
' and IDLE states through AI_Actor_Func_ChangeState and AI_Actor_Func_ChangeAction.
' AI_Actor_Update_Internal_Script picks one of the numbered script routines. Each script runs once
' with bInitialize set, when the sector is set up, and then on every frame. The scripts move
' through stages kept in Actor_Internal_State, using the actor's sngInternal_Sng timers and
' bInternal_Bool flags.
#Region "Imports"
Imports MTV3D65

#End Region

Partial Module MainEngine
    ''' <summary>
    ''' Script 01 holds in its second stage while this is True, so the post-fade walk starts only
    ''' once the video has finished.
    ''' </summary>
    Public bVideoPlaying As Boolean

#Region "AI Actor"


#Region "AI Actor Update"
    ''' <summary>
    ''' Runs the checks in a fixed order, and each one may overwrite the state and action set by an
    ''' earlier one in the same call. Reordering the blocks therefore changes which transition wins.
    ''' The thresholds 600 and 1200 on sngNotFoundTimer split behaviour into attack, search and
    ''' give-up bands.
    ''' </summary>
    Private Sub AI_Actor_Update_StateTransition(ByRef intActorNo As Short)

        ' Index into the actor's alert-sound array, drawn by AI_Actor_Func_Rnd3(1, 6).
        Dim intRnd As Short

        ' FADE OUT
        If Actor(intActorNo).Params.Actor_Health = ENUM_Actor_Health.Dead Then
            ' Death takes precedence. The early exit stops every later block from replacing the
            ' DIE state or action.
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_DIE)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Normal)
            Exit Sub
        End If

        ' RELOAD:
        If Actor(intActorNo).Weapon.BarCounter >= Actor(intActorNo).Weapon.ReloadAfter _
        And (Actor(intActorNo).Actor_Action = ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim _
        Or Actor(intActorNo).Actor_Action = ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_shoot) Then

            ' Only interrupts an actor that is aiming or shooting, once the weapon's bar counter
            ' reaches its ReloadAfter limit.
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload)

        End If

        ' ATTACK:
        If Actor(intActorNo).sngNotFoundTimer < 600 _
        And Actor(intActorNo).bPlayerVisible = True _
        And Actor(intActorNo).Params.Actor_PlyrDist < ENUM_Player_Distance.Far _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_ATTACK Then


            ' Clears any movement in progress and restarts cruising from point 0, so the actor
            ' does not resume an old path after the attack.
            Actor(intActorNo).bNewPosStarted = False
            Actor(intActorNo).intCruisePointNum = 0
            ' bAlertSound latches, so the alert voice plays only on the first switch into ATTACK,
            ' not on every re-entry.
            If Actor(intActorNo).AIPreset.bAlertSound = False Then
                Actor(intActorNo).AIPreset.bAlertSound = True
                intRnd = AI_Actor_Func_Rnd3(1, 6)
                If EngineSettings.bSoundEnable And Not Actor(intActorNo).AIPreset.sAlertSound Is Nothing Then
                    Sound_Play(Actor(intActorNo).AIPreset.sAlertSound(intRnd), Actor(intActorNo).vAPos)
                End If
            End If
            ' This block needs Actor_PlyrDist below Far and the SEARCH block needs it at or above
            ' Far, so the two never both fire in one call.
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_ATTACK)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim)

        End If

        ' SEARCH:
        If Actor(intActorNo).sngNotFoundTimer < 1200 _
        And Actor(intActorNo).Params.Actor_PlyrDist >= ENUM_Player_Distance.Far _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH _
        And Actor(intActorNo).Actor_Action <> ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload Then


            ' Starts a path search toward the player position vPos while the player is at Far
            ' distance or beyond and the timer is still under 1200.
            AI_Actor_SEARCH_Path(ENUM_Search_Type.ThePlayer, intActorNo, vPos, 0)

        End If

        ' LOSE SEARCH:
        If Actor(intActorNo).sngNotFoundTimer > 1200 _
        And Actor(intActorNo).bPlayerVisible = False _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH _
        And Actor(intActorNo).Actor_Action <> ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload Then

            ' A timer of exactly 1200 satisfies neither this block nor the SEARCH block above, so
            ' nothing changes on that value.
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_IDLE)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Alert)

        End If

        ' ATTACK CHANGE TO IDLE IF TOO FAR AWAY
        If Actor(intActorNo).sngNotFoundTimer > 600 _
        And Actor(intActorNo).bPlayerInFov = False _
        And AI_Func_Dist2DActor(intActorNo) < 200 _
        And Actor(intActorNo).bPlayerVisible = True Then

            ' Resetting the timer to 0 is what keeps the next block, which needs a timer above
            ' 600, from overriding this ATTACK with IDLE on the same call.
            Actor(intActorNo).sngNotFoundTimer = 0
            Actor(intActorNo).bNewPosStarted = False
            Actor(intActorNo).intCruisePointNum = 0
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_ATTACK)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim)

        End If

        ' Once the timer passes 600 and the player is outside the field of view, a non-searching
        ' actor drops to an unobserving idle.
        If Actor(intActorNo).sngNotFoundTimer > 600 _
        And Actor(intActorNo).bPlayerInFov = False _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH Then
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_IDLE)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Unobserving)

        End If

        ' SEARCH REVIEWED
        If Actor(intActorNo).sngNotFoundTimer < 600 _
        And Actor(intActorNo).bPlayerVisible = False _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH _
        And Actor(intActorNo).Actor_Action <> ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload Then

            ' Covers the player who was seen recently (timer under 600) but is no longer visible:
            ' the actor searches toward the last known player position.
            AI_Actor_SEARCH_Path(ENUM_Search_Type.ThePlayer, intActorNo, vPos, 0)

        End If

        ' HIT
        If Actor(intActorNo).AIDoing.bHit = True _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH _
        And Actor(intActorNo).Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_ATTACK Then
            ' A hit on an actor that is neither searching nor attacking forces it straight into
            ' ATTACK and resets its timer and cruise point.
            Actor(intActorNo).sngNotFoundTimer = 0
            Actor(intActorNo).bNewPosStarted = False
            Actor(intActorNo).intCruisePointNum = 0
            AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_ATTACK)
            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim)

            ' Only a living actor calls for help from nearby mates.
            If Actor(intActorNo).AIDoing.bDead = False Then
                AI_Actor_ATTACK_FindMates(intActorNo)
            End If
            Actor(intActorNo).AIDoing.bHit = False
        End If

        ' Handles a hit on an actor already searching or attacking: only the timer and cruise
        ' point are reset. Together with the block above, this guarantees bHit is cleared by the
        ' end of every call.
        If Actor(intActorNo).AIDoing.bHit = True Then
            Actor(intActorNo).sngNotFoundTimer = 0
            Actor(intActorNo).intCruisePointNum = 0
            Actor(intActorNo).AIDoing.bHit = False
        End If

    End Sub
    ''' <summary>
    ''' Does nothing unless bInternalAIScript is set. It forwards bInitialize unchanged to the
    ''' chosen script, and any iInternalAIScript value outside 1 to 10 runs nothing.
    ''' </summary>
    Private Sub AI_Actor_Update_Internal_Script(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)

        If Not Actor(intActorNo).bInternalAIScript Then Exit Sub
        Select Case Actor(intActorNo).iInternalAIScript
            Case 1
                AI_Actor_Execute_Internal_Script_01(intActorNo, bInitialize)
            Case 2
                AI_Actor_Execute_Internal_Script_02(intActorNo, bInitialize)
            Case 3
                AI_Actor_Execute_Internal_Script_03(intActorNo, bInitialize)
            Case 4
                AI_Actor_Execute_Internal_Script_04(intActorNo, bInitialize)
            Case 5
                AI_Actor_Execute_Internal_Script_05(intActorNo, bInitialize)
            Case 6
                AI_Actor_Execute_Internal_Script_06(intActorNo, bInitialize)
            Case 7
                AI_Actor_Execute_Internal_Script_07(intActorNo, bInitialize)
            Case 8
                AI_Actor_Execute_Internal_Script_08(intActorNo, bInitialize)
            Case 9
                AI_Actor_Execute_Internal_Script_09(intActorNo, bInitialize)
            Case 10
                AI_Actor_Execute_Internal_Script_10(intActorNo, bInitialize)
        End Select
    End Sub

    ''' <summary>
    ''' Scripted sequence: the actor faces the player, waits until actors "302" and "301" are dead
    ''' and the player is close, fades out, removes mesh "3999", plays a video, and teleports actor
    ''' "300" and the player. It then walks a private node path, follows with a second path, and
    ''' plays a death and pain sound when killed.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_01(ByRef intActorNo As Short, _
            Optional ByVal bInitialize As Boolean = False)
        If bInitialize Then ' Init sector: this part will be executed just once (when the Sector is initializing)'

            ' The actor gets its own TVAI node system and TVPath instead of a shared one. Stages 2
            ' and 3 search paths on this graph.
            Actor(intActorNo).bHasOwnNodes = True
            Actor(intActorNo).AIObjOwn = New TVAI

            Path(intActorNo) = New TVPath
            ' Adds the 19 hand-placed waypoints. The first node (-13.98, -5.12, 9.89) and the last
            ' node (-19.13, -5.12, 10.42) are the path targets used in stages 2 and 3.
            Actor(intActorNo).AIObjOwn.SetNodeSystemParameters(2, 2)
            Actor(intActorNo).AIObjOwn.AddNode(-13.98, -5.12, 9.89)
            Actor(intActorNo).AIObjOwn.AddNode(-13.06, -5.12, 9.47)
            Actor(intActorNo).AIObjOwn.AddNode(-12.39, -5.12, 9.02)
            Actor(intActorNo).AIObjOwn.AddNode(-11.21, -5.12, 8.53)
            Actor(intActorNo).AIObjOwn.AddNode(-10.5, -5.12, 8.37)
            Actor(intActorNo).AIObjOwn.AddNode(-9.74, -5.12, 8.38)
            Actor(intActorNo).AIObjOwn.AddNode(-9.14, -5.12, 8.44)
            Actor(intActorNo).AIObjOwn.AddNode(-8.2, -5.12, 8.65)
            Actor(intActorNo).AIObjOwn.AddNode(-7.28, -4.64, 8.15)
            Actor(intActorNo).AIObjOwn.AddNode(-6.8, -4.64, 7.68)
            Actor(intActorNo).AIObjOwn.AddNode(-6.43, -4.64, 7.17)
            Actor(intActorNo).AIObjOwn.AddNode(-15.08, -5.12, 10.28)
            Actor(intActorNo).AIObjOwn.AddNode(-16.89, -5.12, 10.08)
            Actor(intActorNo).AIObjOwn.AddNode(-15.48, -4.9, 10.3)
            Actor(intActorNo).AIObjOwn.AddNode(-17.77, -5.12, 10.4)
            Actor(intActorNo).AIObjOwn.AddNode(-19.53, -5.12, 9.91)
            Actor(intActorNo).AIObjOwn.AddNode(-18.81, -5.12, 10.09)
            Actor(intActorNo).AIObjOwn.AddNode(-16.13, -5.12, 10.27)
            Actor(intActorNo).AIObjOwn.AddNode(-19.13, -5.12, 10.42)
            Actor(intActorNo).AIObjOwn.CreateNodeGraph(False)
        Else ' script part: this part will be executed continuously when the Sector is loaded'
            ' Facing logic runs every frame, regardless of stage, while the living actor sees the
            ' player in its field of view.
            If Actor(intActorNo).bPlayerVisible And Actor(intActorNo).bPlayerInFov Then
                If Not Actor(intActorNo).AIDoing.bDead Then
                    Dim sngAngle As Single = AI_Actor_Func_GetAngle(intActorNo)
                    ' Within 10 degrees the actor snaps to face vPos and idles. Beyond that it
                    ' turns gradually.
                    If sngAngle <= 10 Then
                        AI_Actor_Func_TurnTo(vPos, intActorNo)
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "look_idle")
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                        Actor(intActorNo).bNewPosStarted = False
                    ElseIf sngAngle > 10 Then
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "walk2handed")
                        Dim vRot As TV_3DVECTOR = Actors(intActorNo).GetRotation
                        Dim sngRotateStep As Single
                        ' The turn per frame is capped at sngTick * 0.4 degrees. For example, with
                        ' sngTick 16 the cap is 6.4, so a 30 degree gap closes by 6.4 this frame,
                        ' while a 5 degree remainder under that cap is taken in one step.
                        If sngAngle <= sngTick * 0.4 Then
                            sngRotateStep = sngAngle
                        Else
                            sngRotateStep = sngTick * 0.4
                        End If
                        ' A sign of 1 lowers the Y rotation and -1 raises it. Any other sign
                        ' leaves the rotation unchanged.
                        If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                        ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                        End If
                    End If
                End If

            End If
            ' Each stage advances by storing the next number in Actor_Internal_State. Stage 6 is
            ' terminal and does nothing.
            Select Case Actor(intActorNo).Actor_Internal_State
                Case 1
                    ' bInternal_Bool(0) latches the fade so it starts only once. Both other actors
                    ' must be at zero health or below, and the player within distance 3.
                    If Not Actor(intActorNo).bInternal_Bool(0) _
                    And Actor(Script_Get_ActorID("302")).intActorHealth <= 0 _
                    And Actor(Script_Get_ActorID("301")).intActorHealth <= 0 _
                    AndAlso Actor(intActorNo).intDistance < 3 Then
                        GFXEffects.FadeOut()
                        Actor(intActorNo).bInternal_Bool(0) = True
                    End If
                    If Actor(intActorNo).bInternal_Bool(0) Then
                        ' The timer grows by 0.05 * sngTick per frame. With sngTick 16 that is 0.8
                        ' per frame, so passing 70 takes about 88 frames, which gives the fade-out
                        ' time to finish before the scene changes.
                        Actor(intActorNo).sngInternal_Sng(0) += 0.05 * sngTick
                        If Actor(intActorNo).sngInternal_Sng(0) > 70 Then
                            ' The mesh index is looked up again for the physics body, so both the
                            ' visual mesh and its collision body for "3999" are removed.
                            Meshes(Helper_GetMeshIndexFromID("3999")).Destroy()

                            Physics.DestroyBody(lPhyMeshes(Helper_GetMeshIndexFromID("3999")))
                            Cutscene_PlayVideo("videos\mitchfred.wmv", False)

                            ' Physics body, mesh and cached vAPos are all set to the same point so
                            ' the three views of actor "300" agree after the teleport.
                            Physics.SetBodyPosition(lPhyActors(Script_Get_ActorID("300")), -5.3, -4.14, 7.59)
                            Actors(Script_Get_ActorID("300")).SetPosition(-5.3, -4.14, 7.59)
                            Actor(Script_Get_ActorID("300")).vAPos = TV3D65TVGlobals_definst.Vector3(-5.3, -4.14, 7.59)

                            ' The player is moved by updating both vPos and the physics body of
                            ' the player's current dummy.
                            vPos = TV3D65TVGlobals_definst.Vector3(-6.08, -4.14, 8.26)
                            Physics.SetBodyPosition(lPhyPlayer(Player.intCPDummy), -6.08, -4.14, 8.26)
                            Actor(intActorNo).Actor_Internal_State = 2
                            GFXEffects.FadeIn()
                        End If
                    End If
                Case 2
                    ' After the video ends, a second timer must pass 150, at 0.05 * sngTick per
                    ' frame, before the path search begins.
                    If Not bVideoPlaying Then
                        Actor(intActorNo).sngInternal_Sng(1) += 0.05 * sngTick
                        If Actor(intActorNo).sngInternal_Sng(1) > 150 Then
                            Dim bHasPath As Boolean
                            ' Searches the private graph from the actor's current position to the
                            ' first waypoint.
                            Path(intActorNo) = Actor(intActorNo).AIObjOwn.FindNodePath(Actor(intActorNo).vAPos, TV3D65TVGlobals_definst.Vector3(-13.98, -5.12, 9.89), bHasPath)
                            If bHasPath Then
                                Actor(intActorNo).AIPath.bHasPath = True
                                Actor(intActorNo).AIPath.intActualNode = 0
                                Actor(intActorNo).sngSearchPathElapsed = 0
                                Actor(intActorNo).Actor_Internal_State = 3

                                Actor(intActorNo).sInternal_Sound(0) = Sound_Create("sounds\voices\shortest way.mp3", 50, 50, False, False, 128, True)
                                Sound_Play(Actor(intActorNo).sInternal_Sound(0), Actor(intActorNo).vAPos)
                            Else
                                ' With no path the stage stays at 2. Because the timer is already
                                ' above 150, the search is retried on every following frame.
                                Actor(intActorNo).AIPath.bHasPath = False
                            End If
                        End If
                    End If
                Case 3
                    ' Walks the stage-2 path for as long as AIPath.bHasPath stays True.
                    If Actor(intActorNo).AIPath.bHasPath = True Then
                        AI_Actor_SEARCH_Move(intActorNo, ENUM_Actor_Speed.Walk)
                    End If
                    ' The next leg starts only after bHasPath has gone False and the player is
                    ' within 1.7.
                    If Not Actor(intActorNo).AIPath.bHasPath And Actor(intActorNo).intDistance < 1.7 Then
                        Dim bHasPath As Boolean
                        ' The path starts from actor "300"'s current position and ends at the last
                        ' waypoint. Stage 4 then moves along it at sneak speed.
                        Path(intActorNo) = Actor(intActorNo).AIObjOwn.FindNodePath(Actors(Script_Get_ActorID("300")).GetPosition, TV3D65TVGlobals_definst.Vector3(-19.13, -5.12, 10.42), bHasPath)
                        If bHasPath Then
                            Actor(intActorNo).AIPath.bHasPath = True
                            Actor(intActorNo).Actor_Internal_State = 4
                        End If
                    End If
                Case 4
                    If Actor(intActorNo).AIPath.bHasPath = True Then
                        AI_Actor_SEARCH_Move(intActorNo, ENUM_Actor_Speed.Sneak)
                    End If
                    ' On death a non-looping animation, AI_Actor_Func_Rnd3(9, 10), is played and
                    ' the flags are set, which stops the facing logic above.
                    If Actor(intActorNo).intActorHealth <= 0 Then
                        Actors(intActorNo).SetAnimationLoop(False)
                        AI_Actor_Func_SetAnimation(intActorNo, AI_Actor_Func_Rnd3(9, 10))
                        Actor(intActorNo).AIDoing.bAnimationPlaying = True
                        Actor(intActorNo).AIDoing.bDead = True

                        ' Removing the physics body keeps the corpse from colliding. Stage 5 then
                        ' counts toward the pain sound.
                        Physics.DestroyBody(lPhyActors(intActorNo))

                        Actor(intActorNo).Actor_Internal_State = 5
                    End If
                Case 5
                    ' The pain sound waits until this timer passes 20, at 0.05 * sngTick per
                    ' frame. Moving to stage 6 makes it play only once.
                    Actor(intActorNo).sngInternal_Sng(2) += 0.05 * sngTick
                    If Actor(intActorNo).sngInternal_Sng(2) > 20 Then
                        Actor(intActorNo).sInternal_Sound(1) = Sound_Create("sounds\pain_fred.wav", 50, 50, False, False, 128, True)
                        Sound_Play(Actor(intActorNo).sInternal_Sound(1), Actor(intActorNo).vAPos)
                        Actor(intActorNo).Actor_Internal_State = 6
                    End If
                Case 6
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Scripted sequence: the actor keeps facing actor "300" instead of the player. Once the player
    ''' and actor "300" are both close, and actor "300" reaches a fixed spot near this actor, it
    ''' shoots and kills it and then turns its own script off.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_02(ByRef intActorNo As Short, _
            Optional ByVal bInitialize As Boolean = False)
        If bInitialize Then ' Init sector: this part will be executed just once (when the Sector is initializing)'
        Else ' script part: this part will be executed continuously when the Sector is loaded'
            Dim bNearTarget As Boolean
            ' Read once per frame and used both for facing and for the distance checks below.
            Dim vActor300Pos As TV_3DVECTOR = Actors(Script_Get_ActorID("300")).GetPosition
            If Actor(intActorNo).bPlayerVisible And Actor(intActorNo).bPlayerInFov And Not Actor(intActorNo).AIDoing.bDead Then
                Dim sngAngle As Single = AI_Actor_Func_GetAngle_ByPos(intActorNo, vActor300Pos)
                If sngAngle <= 10 Then
                    AI_Actor_Func_TurnTo(vActor300Pos, intActorNo)
                    AI_Actor_Func_SetAnimation_ByName(intActorNo, "look_idle")
                    AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                    Actor(intActorNo).bNewPosStarted = False
                ElseIf sngAngle > 10 Then
                    AI_Actor_Func_SetAnimation_ByName(intActorNo, "walk2handed")
                    Dim vRot As TV_3DVECTOR = Actors(intActorNo).GetRotation
                    Dim sngRotateStep As Single
                    If sngAngle <= sngTick * 0.4 Then
                        sngRotateStep = sngAngle
                    Else
                        sngRotateStep = sngTick * 0.4
                    End If
                    If AI_Actor_Func_GetAngleSign_ByPos(intActorNo, vActor300Pos) = 1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                    ElseIf AI_Actor_Func_GetAngleSign_ByPos(intActorNo, vActor300Pos) = -1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                    End If
                End If
            End If

            Select Case Actor(intActorNo).Actor_Internal_State
                Case 1
                    ' Both the player distance and the 2D distance to actor "300" must be under 5
                    ' to arm the shot.
                    If Actor(intActorNo).intDistance < 5 And AI_Func_Dist2D(Actors(intActorNo).GetPosition, Actors(Script_Get_ActorID("300")).GetPosition) < 5 Then
                        Actor(intActorNo).Actor_Internal_State = 2
                    End If
                Case 2
                    Dim vTarget As TV_3DVECTOR = TV3D65TVGlobals_definst.Vector3(-16.44, -5.12, 9.88)
                    ' bNearTarget is a local, so it is recomputed from False on every frame. Actor
                    ' "300" must be within 1.4 of the fixed spot.
                    If AI_Func_Dist2D(vActor300Pos, vTarget) < 1.4 Then
                        bNearTarget = True
                    End If
                    If AI_Func_Dist2D(vActor300Pos, Actors(intActorNo).GetPosition) < 3 And bNearTarget Then
                        AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Shoot)
                        Sound_Play(Actor(intActorNo).AIPreset.sAlertSound(1), Actor(intActorNo).vAPos)
                        Sound_Play(Actor(intActorNo).Weapon.sShoot, Actors(intActorNo).GetPosition)
                        ' Sets the target's health directly instead of going through the weapon.
                        Actor(Script_Get_ActorID("300")).intActorHealth = 0
                        ' Clearing the flag makes AI_Actor_Update_Internal_Script return at once
                        ' from now on, so the shot happens only once.
                        Actor(intActorNo).bInternalAIScript = False
                    End If

                ' Stage 3 is never reached by this script and does nothing.
                Case 3

            End Select


        End If
    End Sub
    ''' <summary>
    ''' Scripted sequence: the actor faces the player within range 10 and plays a first voice line
    ''' on sight. When the line finishes, it waits and plays a second line while turning toward a
    ''' fixed point.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_03(ByRef intActorNo As Short, _
                Optional ByVal bInitialize As Boolean = False)
        If bInitialize Then ' Init sector: this part will be executed just once (when the Sector is initializing)'
        Else ' script part: this part will be executed continuously when the Sector is loaded'
            If Actor(intActorNo).bPlayerVisible = True _
            And Actor(intActorNo).intDistance < 10 Then
                Dim sngAngle As Single
                ' In stage 2 the angle is measured to the fixed point (57, -16.7, 25.45) instead
                ' of to the player, and a one-handed aim animation replaces the idle one.
                If Actor(intActorNo).Actor_Internal_State = 2 Then
                    sngAngle = AI_Actor_Func_GetAngle_ByPos(intActorNo, TV3D65TVGlobals_definst.Vector3(57, -16.7, 25.45))
                Else
                    sngAngle = AI_Actor_Func_GetAngle(intActorNo)
                End If
                If sngAngle <= 10 Then
                    AI_Actor_Func_TurnTo(vPos, intActorNo)
                    If Actor(intActorNo).Actor_Internal_State = 2 Then
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "ref_aim_onehanded")
                    Else
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "look_idle")
                    End If
                    AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                    Actor(intActorNo).bNewPosStarted = False

                ElseIf sngAngle > 10 Then
                    AI_Actor_Func_SetAnimation_ByName(intActorNo, "walk2handed")
                    Dim vRot As TV_3DVECTOR = Actors(intActorNo).GetRotation
                    Dim sngRotateStep As Single
                    If sngAngle <= sngTick * 0.4 Then
                        sngRotateStep = sngAngle
                    Else
                        sngRotateStep = sngTick * 0.4
                    End If
                    If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                    ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                    End If
                End If
            End If

            Select Case Actor(intActorNo).Actor_Internal_State
                Case 1
                    ' bInternal_Bool(0) guarantees the first voice line is created and played only
                    ' once.
                    If Actor(intActorNo).bPlayerInFov And Actor(intActorNo).bPlayerVisible And Actor(intActorNo).intDistance < 10 _
                    And Not Actor(intActorNo).bInternal_Bool(0) Then
                        Actor(intActorNo).sInternal_Sound(0) = Sound_Create("sounds\voices\priest1.mp3", 50, 50, False, False, 128, True)
                        Sound_Play(Actor(intActorNo).sInternal_Sound(0), Actor(intActorNo).vAPos)
                        Actor(intActorNo).bInternal_Bool(0) = True
                    End If
                    ' Moves to stage 2 only after the line has been started and is no longer
                    ' playing.
                    If Not Sound_IsPlaying(Actor(intActorNo).sInternal_Sound(0)) And Actor(intActorNo).bInternal_Bool(0) Then
                        Actor(intActorNo).Actor_Internal_State = 2
                    End If
                Case 2
                    ' bInternal_Bool(1) makes the second line play once, after the timer passes 50
                    ' at 0.05 * sngTick per frame.
                    If Not Actor(intActorNo).bInternal_Bool(1) Then
                        Actor(intActorNo).sngInternal_Sng(0) += 0.05 * sngTick
                        If Actor(intActorNo).sngInternal_Sng(0) > 50 Then
                            Actor(intActorNo).sInternal_Sound(1) = Sound_Create("sounds\voices\priest2.mp3", 50, 50, False, False, 128, True)
                            Sound_Play(Actor(intActorNo).sInternal_Sound(1), Actor(intActorNo).vAPos)
                            Actor(intActorNo).bInternal_Bool(1) = True
                        End If
                    End If
                    ' Runs every frame in stage 2 after the facing logic above, so this turn
                    ' toward the fixed point is the last one applied in the frame.
                    AI_Actor_Func_TurnTo(TV3D65TVGlobals_definst.Vector3(57, -16.7, 25.45), intActorNo)
                ' No stage sets 3, so this case does nothing.
                Case 3

            End Select


        End If
    End Sub
#End Region

#End Region

End Module
